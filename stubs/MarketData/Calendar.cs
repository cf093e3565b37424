// Stand-in for the market-data web services (see Server.cs): the market calendar, New York Stock
// Exchange trading days from 31 August 1988 (index 0) and 1 September 1988 (index 1) on.
using System;
using System.Collections.Generic;
using System.Linq;

namespace MarketData
{
    public static class Calendar
    {
        static readonly DateTime[] SpecialClosings =
        {
            new DateTime(1994, 4, 27), new DateTime(2001, 9, 11), new DateTime(2001, 9, 12),
            new DateTime(2001, 9, 13), new DateTime(2001, 9, 14), new DateTime(2004, 6, 11),
            new DateTime(2007, 1, 2), new DateTime(2012, 10, 29), new DateTime(2012, 10, 30),
            new DateTime(2018, 12, 5), new DateTime(2025, 1, 9),
        };

        /// <summary>Index 0 is 31 August 1988; then every trading day through the given date.</summary>
        public static List<DateTime> MarketDays(DateTime through)
        {
            var days = new List<DateTime> { new DateTime(1988, 8, 31) };
            for (var d = new DateTime(1988, 9, 1); d <= through; d = d.AddDays(1))
                if (IsOpen(d)) days.Add(d);
            return days;
        }

        public static bool IsOpen(DateTime d)
        {
            if (d.DayOfWeek == DayOfWeek.Saturday || d.DayOfWeek == DayOfWeek.Sunday) return false;
            if (SpecialClosings.Contains(d)) return false;
            int y = d.Year;
            var newYear = new DateTime(y, 1, 1);
            var holidays = new List<DateTime>
            {
                newYear.DayOfWeek == DayOfWeek.Sunday ? newYear.AddDays(1) : newYear,
                Nth(y, 2, DayOfWeek.Monday, 3), Easter(y).AddDays(-2), Nth(y, 6, DayOfWeek.Monday, 1).AddDays(-7),
                Observed(new DateTime(y, 7, 4)), Nth(y, 9, DayOfWeek.Monday, 1),
                Nth(y, 11, DayOfWeek.Thursday, 4), Observed(new DateTime(y, 12, 25)),
            };
            if (y >= 1998) holidays.Add(Nth(y, 1, DayOfWeek.Monday, 3));
            if (y >= 2022) holidays.Add(Observed(new DateTime(y, 6, 19)));
            return !holidays.Contains(d);
        }

        // The n-th given weekday of a month; the Monday before June's first is May's last.
        static DateTime Nth(int year, int month, DayOfWeek day, int n)
        {
            var d = new DateTime(year, month, 1);
            while (d.DayOfWeek != day) d = d.AddDays(1);
            return d.AddDays(7 * (n - 1));
        }

        static DateTime Observed(DateTime d)
        {
            if (d.DayOfWeek == DayOfWeek.Saturday) return d.AddDays(-1);
            if (d.DayOfWeek == DayOfWeek.Sunday) return d.AddDays(1);
            return d;
        }

        // Easter Sunday in the Gregorian calendar (the anonymous Gregorian algorithm).
        static DateTime Easter(int y)
        {
            int a = y % 19, b = y / 100, c = y % 100, d = b / 4, e = b % 4, f = (b + 8) / 25;
            int g = (b - f + 1) / 3, h = (19 * a + b - d - g + 15) % 30, i = c / 4, k = c % 4;
            int l = (32 + 2 * e + 2 * i - h - k) % 7, m = (a + 11 * h + 22 * l) / 451;
            int month = (h + l - 7 * m + 114) / 31, day = (h + l - 7 * m + 114) % 31 + 1;
            return new DateTime(y, month, day);
        }
    }
}
