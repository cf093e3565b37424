/*
 * Runs the built DorvoNia.exe as a child mono process against a MarketData.Server started inside
 * the test process, then checks what the program prints or the CSV and log files it writes. The
 * server is started once, on first use of Port, and every test shares it. Each test instance
 * writes into its own temporary folder, so Run must come before Lines reads a file from it. The
 * tests cover argument handling, the long and wide export formats, the statistics columns and
 * error reporting.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using Xunit;

namespace DorvoNia.Tests
{
    /// <summary>
    /// Runs the built DorvoNia.exe under mono against the market-data stand-in on the tests' own data:
    /// family "ALL - ETF" (FT) holds AAA and BBB, "My Picks" (USER, key U1) AAA and " VMMXX". AAA closes
    /// 100 on 2019-12-31 (98 after the dividend of 2 on 2020-03-02, when it closes 104) and 110 from
    /// 2020-06-30; BBB 50 from 2020-01-02 and 60 from 2020-12-31.
    /// </summary>
    public class DorvoNiaTests
    {
        /// <summary>
        /// Lazy starts the server only once, even when several tests call Run at the same time.
        /// Binding a listener to port 0 makes the system pick a free loopback port, which is read
        /// back and released before the server takes it.
        /// </summary>
        static readonly Lazy<int> Port = new Lazy<int>(() =>
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            new MarketData.Server(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")).Start(port);
            return port;
        });

        /// <summary>
        /// xUnit creates a new instance for each test, so each test gets its own folder and files
        /// such as out.csv don't collide between tests. Run creates the folder when it is first
        /// needed.
        /// </summary>
        readonly string folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));

        // Runs the program with its standard input closed and the three settings pointing at the stand-in.
        string Run(params string[] args)
        {
            Directory.CreateDirectory(folder);
            var exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DorvoNia.exe");
            // Each argument is wrapped in double quotes so that a value with spaces, such as "ALL
            // - ETF", reaches the program as one argument.
            var psi = new ProcessStartInfo("mono", "\"" + exe + "\" " + string.Join(" ", args.Select(a => "\"" + a + "\"")))
            { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardInput = true, WorkingDirectory = folder };
            string root = "http://127.0.0.1:" + Port.Value;
            // The two /service1/ and /v1/ roots match the two branches of Server.Handle: /v1/
            // paths go to Lookup, and everything else goes to Service.
            psi.EnvironmentVariables["IXLERA_BASE"] = root + "/service1/";
            psi.EnvironmentVariables["JSONAPI_BASE"] = root + "/v1/";
            psi.EnvironmentVariables["EXPORT_BASE"] = root + "/v1/xml/divadjprices";
            using (var p = Process.Start(psi))
            {
                p.StandardInput.Close();
                // Standard output is read to the end before WaitForExit, so a child that fills the
                // pipe can't block while the test waits for it to exit.
                var output = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                return output;
            }
        }

        string[] Lines(string file) { return File.ReadAllLines(Path.Combine(folder, file)); }

        /// <summary>
        /// RunAs puts the mode first and these settings after it. The program rejects a first
        /// argument that is not a mode, as the last test shows.
        /// </summary>
        static readonly string[] Account = { "-a", "demo", "-p", "demo", "-k", "demo", "-o", "out.csv", "-l", "out.log" };

        string RunAs(string mode, params string[] more) { return Run(new[] { mode }.Concat(Account).Concat(more).ToArray()); }

        [Fact]
        public void NoArgumentsPrintsBannerAndUsage()
        {
            var output = Run();
            Assert.Contains("Data Export v", output);
            Assert.Contains("-EXPORT", output);
            Assert.Contains("-STATS", output);
        }

        [Fact]
        public void ExportLongFormatForFtAndUserFamilies()
        {
            // AAA shows 98 in January because DivAdjPrices scales the closes before the ex-date of
            // 2 March 2020 by 1 - 2/100: 100 × 0.98 = 98.
            RunAs("-EXPORT", "-f", "ALL - ETF", "-s", "2020-01-02", "-e", "2020-01-06");
            var lines = Lines("out.csv");
            Assert.Equal("Ticker,Date,Close", lines[0]);
            // 2, 3 and 6 January 2020 are market days.
            Assert.Equal(new[] { "AAA,98", "AAA,98", "AAA,98", "BBB,50", "BBB,50", "BBB,50" },
                lines.Skip(1).Select(l => l.Split(',')[0] + "," + l.Split(',')[2]));
            // lines[3] is AAA's third row. Its date is compared with the default text form of the
            // DateTime in the current culture.
            Assert.StartsWith("AAA," + new DateTime(2020, 1, 6), lines[3]);

            // The lowercase mode and family name check that both are matched without regard to
            // case. The server's Family lookup compares names with OrdinalIgnoreCase.
            Run("-export", "-a", "demo", "-p", "demo", "-k", "demo", "-o", "user.csv", "-f", "my picks", "-s", "2020-12-31", "-e", "2020-12-31");
            // The family lists " VMMXX" with a space, which stays in the ticker column.
            Assert.Equal(new[] { "AAA,110", " VMMXX,1.02" }, Lines("user.csv").Skip(1).Select(l => l.Split(',')[0] + "," + l.Split(',')[2]));
        }

        [Fact]
        public void ExportWideFormatRunsToTheLastMarketDay()
        {
            // "-x 2" asks for the wide layout: one column per ticker and one row per market day.
            // There is no "-e", so the rows run to the last market day.
            RunAs("-EXPORT", "-x", "2", "-f", "ALL - ETF", "-s", "2020-01-02");
            var lines = Lines("out.csv");
            Assert.Equal("Ticker,AAA,BBB", lines[0]);
            Assert.Equal("Name,Alpha Fund,Beta Fund", lines[1]);
            Assert.Equal(new DateTime(2020, 1, 2) + ",98,50", lines[2]);
            // The last row shows AAA at 110 (from 30 June 2020) and BBB at 60 (from 31 December
            // 2020), both carried forward to today.
            Assert.EndsWith(",110,60", lines.Last());
            // The two header lines are not counted. The row count is checked against the same
            // calendar that the server uses.
            Assert.Equal(MarketData.Calendar.MarketDays(DateTime.Today).Count(d => d >= new DateTime(2020, 1, 2)), lines.Length - 2);
        }

        /// <summary>
        /// Empty fields are dropped, including the one after the trailing comma that ends each
        /// stats line.
        /// </summary>
        static double[] Numbers(string line, int skip) { return line.Split(',').Skip(skip).Where(v => v != "").Select(v => double.Parse(v, CultureInfo.InvariantCulture)).ToArray(); }

        /// <summary>
        /// This is the population standard deviation, since both steps use Average and so divide by
        /// n, scaled by the square root of 21.25.
        /// </summary>
        static double Sd(params double[] ratios)
        {
            double mean = ratios.Average();
            return Math.Sqrt(ratios.Select(r => (r - mean) * (r - mean)).Average()) * Math.Sqrt(21.25);
        }

        [Fact]
        public void StatsWriteAHeaderAndARowPerTicker()
        {
            RunAs("-STATS", "-f", "ALL - ETF", "-s", "2020-01-02", "-e", "2020-12-31",
                "-N", "-ST", "-SD", "-YTD", "-CUST", "2020010120201231", "-MAX", "-ANN", "-UI");
            var lines = Lines("out.csv");
            Assert.Equal("Ticker,Name,Start Date,SD,YTD,Cust,Max Draw,Ann,UI,", lines[0]);
            Assert.StartsWith("AAA,Alpha Fund," + new DateTime(2019, 12, 31) + ",", lines[1]);
            Assert.StartsWith("BBB,Beta Fund," + new DateTime(2020, 1, 2) + ",", lines[2]);
            // 2020 has 252 market days after 2 January; YTD and -CUST start on 31 December 2019.
            var ones = Enumerable.Repeat(1.0, 250);
            // AAA's daily ratios are all 1 except 104/98 on the ex-date and 110/104 on 30 June.
            // YTD, Cust and Ann are 12/98 ≈ 0.1224 (98 rising to 110), and Max Draw and UI are 0
            // because the price never falls.
            var expected = new[] { Sd(ones.Concat(new[] { 104 / 98.0, 110 / 104.0 }).ToArray()), 12 / 98.0, 12 / 98.0, 0, 12 / 98.0, 0 };
            Assert.Equal(expected, Numbers(lines[1], 3), new Tolerance());
            // BBB has no close on 31 December 2019, so YTD and Cust are expected to be -9999. Ann
            // is 60/50 - 1 = 0.2.
            expected = new[] { Sd(ones.Concat(new[] { 1.0, 1.2 }).ToArray()), -9999, -9999, 0, 0.2, 0 };
            Assert.Equal(expected, Numbers(lines[2], 3), new Tolerance());

            // This second run overwrites out.csv with only the Beta, Corr and Sharpe columns.
            RunAs("-STATS", "-f", "ALL - ETF", "-s", "2020-01-02", "-e", "2020-12-31",
                "-BASIS", "AAA", "-CORRLENGTH", "5", "-BETA", "-CORR", "-SHARPE");
            lines = Lines("out.csv");
            Assert.Equal("Ticker,Beta,Corr,Sharpe,", lines[0]);
            // AAA is measured against itself as the basis, so both beta and correlation are
            // expected to be 1.
            Assert.Equal(new[] { 1.0, 1.0, 0.0 }, Numbers(lines[1], 1), new Tolerance());
            Assert.Equal(3, Numbers(lines[2], 1).Length);
        }

        class Tolerance : System.Collections.Generic.IEqualityComparer<double>
        {
            /// <summary>
            /// The tolerance is relative (1e-4 of |x|) when |x| is above 1 and absolute (1e-4)
            /// below that.
            /// </summary>
            public bool Equals(double x, double y) { return Math.Abs(x - y) < 1e-4 * Math.Max(1, Math.Abs(x)); }
            /// <summary>
            /// The hash is constant so that values within the tolerance, which would hash
            /// differently, still reach Equals.
            /// </summary>
            public int GetHashCode(double x) { return 0; }
        }

        [Fact]
        public void MistakesAreReportedAndLogged()
        {
            // A bad mode is reported on standard output. The later mistakes are checked in out.log
            // instead.
            Assert.Contains("First paramter must be \"-STATS\" or \"-EXPORT\"", Run("-PRINT", "-a", "demo"));
            // "-a" is left out here so that its empty-parameter error is written to the log.
            Run("-EXPORT", "-p", "demo", "-k", "demo", "-f", "ALL - ETF", "-o", "out.csv", "-l", "out.log");
            Assert.Contains("!!!!ERROR: Parameter Error- account parameter (-a) cannot be empty", File.ReadAllText(Path.Combine(folder, "out.log")));
            RunAs("-EXPORT", "-f", "No Such Family");
            Assert.Contains("Invalid familiy name: No Such Family", File.ReadAllText(Path.Combine(folder, "out.log")));
            // "-BETA" is given without "-CORRLENGTH", which the program must report.
            RunAs("-STATS", "-f", "ALL - ETF", "-BASIS", "AAA", "-BETA");
            Assert.Contains("Correlation length parameter must be specified via -corrlength", File.ReadAllText(Path.Combine(folder, "out.log")));
        }
    }
}
