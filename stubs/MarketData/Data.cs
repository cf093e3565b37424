// Stand-in for the market-data web services (see Server.cs): the data it serves, read from
// securities.csv, prices.csv and families.csv in its data folder.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

namespace MarketData
{
    public class Data
    {
        public readonly List<DateTime> Days = Calendar.MarketDays(DateTime.Today);
        readonly Dictionary<string, string[]> securities = new Dictionary<string, string[]>();
        readonly Dictionary<string, List<string[]>> prices = new Dictionary<string, List<string[]>>();
        public readonly List<string[]> Families;

        public Data(string folder)
        {
            foreach (var row in Read(folder, "securities.csv")) securities[row[0].ToUpper()] = row;
            foreach (var row in Read(folder, "prices.csv"))
            {
                if (!prices.ContainsKey(row[0].ToUpper())) prices[row[0].ToUpper()] = new List<string[]>();
                prices[row[0].ToUpper()].Add(row);
            }
            foreach (var rows in prices.Values) rows.Sort((a, b) => Date(a).CompareTo(Date(b)));
            Families = Read(folder, "families.csv");
        }

        static DateTime Date(string[] row) { return DateTime.Parse(row[1], CultureInfo.InvariantCulture); }

        static List<string[]> Read(string folder, string file)
        {
            return File.ReadAllLines(Path.Combine(folder, file)).Skip(1).Where(l => l.Trim() != "")
                .Select(l => l.Split(',').Select(v => v.Trim()).ToArray()).ToList();
        }

        public IEnumerable<string> Tickers { get { return securities.Keys; } }
        public bool Known(string ticker) { return securities.ContainsKey(ticker.Trim().ToUpper()); }
        public string[] Security(string ticker) { return securities[ticker.Trim().ToUpper()]; }

        /// <summary>The index of the last market day on or before the date.</summary>
        public int MarketDay(DateTime date)
        {
            int i = Days.BinarySearch(date.Date);
            return i >= 0 ? i : ~i - 1;
        }

        static float Number(string text)
        {
            return text == "" ? 0 : float.Parse(text, CultureInfo.InvariantCulture);
        }

        /// <summary>Closes as quoted, a value a market day, the last one carried forward; dividends on their ex-dates.
        /// Each row takes effect on the first market day on or after its date.</summary>
        public float[] Closes(string ticker, float[] dividends = null)
        {
            List<string[]> rows;
            if (!prices.TryGetValue(ticker.Trim().ToUpper(), out rows)) rows = new List<string[]>();
            var closes = new float[Days.Count];
            int r = 0;
            for (int d = 1; d < Days.Count; d++)
            {
                closes[d] = closes[d - 1];
                for (; r < rows.Count && Date(rows[r]) <= Days[d]; r++)
                {
                    closes[d] = Number(rows[r][2]);
                    if (dividends != null && rows[r].Length > 3) dividends[d] += Number(rows[r][3]);
                }
            }
            return closes;
        }

        /// <summary>Each close before an ex-dividend date is multiplied by 1 - dividend / the close of the day before.</summary>
        public float[] DivAdjPrices(string ticker)
        {
            var dividends = new float[Days.Count];
            var closes = Closes(ticker, dividends);
            var adjusted = new float[Days.Count];
            double factor = 1;
            for (int d = Days.Count - 1; d >= 1; d--)
            {
                adjusted[d] = (float)(closes[d] * factor);
                if (dividends[d] > 0 && closes[d - 1] > 0) factor *= 1 - dividends[d] / closes[d - 1];
            }
            return adjusted;
        }

        public int StartMarketDay(string ticker)
        {
            var closes = Closes(ticker);
            for (int d = 1; d < closes.Length; d++) if (closes[d] > 0) return d;
            return -1500000;
        }

        /// <summary>Dividends with ex-dates in the year up to the end day, over the close on the end day.</summary>
        public float Yield1Y(string ticker, int endDay)
        {
            var dividends = new float[Days.Count];
            var closes = Closes(ticker, dividends);
            var yearBefore = Days[endDay].AddYears(-1);
            float sum = 0;
            for (int d = endDay; d >= 1 && Days[d] > yearBefore; d--) sum += dividends[d];
            return closes[endDay] == 0 ? 0 : sum / closes[endDay];
        }

        public string[] Family(string nameOrKey)
        {
            return Families.FirstOrDefault(f => string.Equals(f[0], nameOrKey.Trim(), StringComparison.OrdinalIgnoreCase)
                || string.Equals(f[1], nameOrKey.Trim(), StringComparison.OrdinalIgnoreCase));
        }
    }
}
