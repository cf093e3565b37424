/*
 * Runs a console export tool: it reads command-line flags into shared static fields, signs in
 * through a `clssIxleRa` instance, and resolves a family name to a comma-separated ticker list. It
 * then has `clssExportData` write either a data export or a stats export to the output path.
 * `SetupVariables` must run before sign-in and date conversion, because those steps read the
 * fields it fills. `dolog` echoes every message to the console and buffers it once a log path is
 * known; `Main`'s `finally` block writes that buffer to the log file.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace DorvoNia
{
    /// <summary>
    /// The attribute marks a Visual Basic-style module, so every member is static and reached
    /// through the type name.
    /// </summary>
    [StandardModule]
    internal sealed class Module1
    {
        /// <summary>
        /// These four fields stay null unless their flag is given, and `SetupVariables` rejects
        /// them when they are null or empty.
        /// </summary>
        private static string account = null;
        private static string pass = null;
        private static string family = null;
        private static string start = null;
        /// <summary>
        /// Holds the end date as text; "-1" means no end date was given and is replaced with the
        /// `MaxNumDays` result in `Main`.
        /// </summary>
        private static string dteend = null;
        private static string output = null;
        /// <summary>
        /// These fields hold the market-day indexes from `Date2MarketDay` for the start and end
        /// dates; -1 means they are not computed yet.
        /// </summary>
        private static int intstart = -1;
        private static int intend = -1;
        private static StringBuilder sb = new StringBuilder();
        private static List<string> ticker = new List<string>();
        /// <summary>
        /// Only the `-EXPORT` path passes this format number on; `-x` overrides the default of 1.
        /// </summary>
        private static int fileformat = 1;
        private static ixleRa.clssIxleRa ft = new ixleRa.clssIxleRa();
        /// <summary>
        /// An empty value turns off log buffering in `dolog` and the log-file write in `Main`'s
        /// `finally` block.
        /// </summary>
        private static string loglocation = "";
        private static StringBuilder sblog = new StringBuilder();
        /// <summary>
        /// Starts as empty rather than null, but `SetupVariables` still throws without `-k`,
        /// because `CompareString` treats null and "" as equal.
        /// </summary>
        private static string exportkey = "";

        [STAThread]
        public static void Main(string[] arg)
        {
            try
            {
                // Forces TLS 1.2 on outgoing connections before any sign-in or download call is
                // made.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
                string version = "NA";
                if (System.Deployment.Application.ApplicationDeployment.IsNetworkDeployed)
                { version = System.Deployment.Application.ApplicationDeployment.CurrentDeployment.CurrentVersion.ToString(); }
                else
                { version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(); }

                // `loglocation` is still empty at this point, so this banner reaches the console
                // only and never the log file.
                dolog("TorsaRia Data Export v" + version);
                // The `-help` match is case-sensitive and works only as the sole argument; "-HELP"
                // falls through to the next check and throws.
                if ((arg.Count() == 0 || arg.Count() == 1 && Operators.CompareString(arg[0], "-help", false) == 0))
                {
                    Module1.help();
                    return;
                }
                else if (!(Operators.CompareString(arg[0].Trim().ToUpper(), "-STATS", false) == 0 | Operators.CompareString(arg[0].Trim().ToUpper(), "-EXPORT", false) == 0))
                {
                    // The message is caught below, so it is printed as an error instead of ending
                    // the process with an unhandled exception.
                    throw new Exception("First paramter must be \"-STATS\" or \"-EXPORT\"");
                }
                Module1.SetupVariables(arg);
                Module1.dolog("Begining Download");
                Module1.dolog("Sign in to FT Lightning");
                // Sign-in must come first, because the JSON API client below copies `GlobalAppID`
                // and `token` from `ft`.
                Module1.ft.DBOpen(Module1.account, Module1.pass, "YOUR_APP_ID");
                Module1.dolog("Get FT and Custom Families");
                clssLightningJsonAPI.dllJsonAPI dllJsonAPI = new clssLightningJsonAPI.dllJsonAPI()
                {
                    appid = Module1.ft.GlobalAppID,
                    token = Module1.ft.token
                };
                // Both dates go through the same `Date2MarketDay` conversion. When no end date was
                // given, `MaxNumDays` is turned to text first and then converted like a typed
                // date.
                Module1.intstart = Module1.ft.Date2MarketDay(Module1.start);
                if (Operators.CompareString(Module1.dteend, "-1", false) == 0)
                {
                    Module1.dteend = Conversions.ToString(Module1.ft.MaxNumDays());
                }
                Module1.intend = Module1.ft.Date2MarketDay(Module1.dteend);
                Module1.dolog("Download family data");
                clssLightningJsonAPI.clssLightningJsonAPI.FTFamily ftFamily = dllJsonAPI.Family(Module1.family);
                // A non-null `err` on the family result is treated as an unknown family name.
                if (ftFamily.err == null)
                {
                    // The split does no trimming and keeps empty pieces. For example, "A,B,C"
                    // gives three tickers, and "A,,B" also gives three, one of them empty.
                    Module1.ticker = ftFamily.tickers.Split(new char[] { ',' }).ToList<string>();
                    Module1.dolog("Download prices");
                    Module1.dolog("Download name data");
                    clssExport.clssExportData exportData = new clssExport.clssExportData()
                    {
                        ft = Module1.ft,
                        exportkey = Module1.exportkey
                    };
                    // Routes the exporter's log events through `dolog`, so its messages get the
                    // same timestamp and buffering.
                    exportData.evt_log += new clssExport.clssExportData.evt_logEventHandler(Module1.dolog);
                    if (Operators.CompareString(arg[0].Trim().ToUpper(), "-EXPORT", false) == 0)
                    {
                        exportData.BuildDataExport(ticker, intstart, intend, fileformat, output);
                    }
                    else if (Operators.CompareString(arg[0].Trim().ToUpper(), "-STATS", false) == 0)
                    {
                        // The full raw argument array is passed on with the tickers, and the
                        // returned builder replaces `sb` before it is written out.
                        sb = exportData.BuildStatsExport(ticker.ToArray(), arg, intstart, intend);
                        Module1.dolog("Write data to file");
                        // `StreamWriter` overwrites any existing file at the output path.
                        using (StreamWriter streamWriter = new StreamWriter(Module1.output))
                        {
                            streamWriter.Write(Module1.sb.ToString());
                        }
                    }
                }
                else
                {
                    throw new Exception("Invalid familiy name: " + Module1.family);
                }
            }
            catch (Exception e)
            {
                ProjectData.SetProjectError(e);
                Module1.dolog("!!!!ERROR: " + e.Message);
                // Waits for console input so the error stays visible before the process exits; the
                // log is written only after this returns.
                Console.Read();
                ProjectData.ClearProjectError();
            }
            finally
            {
                // This runs on success, on error, and after an early `help` return. Because the
                // log path is set in `SetupVariables`, messages logged before parsing finished are
                // never in the file.
                if (Operators.CompareString(Module1.loglocation, "", false) != 0)
                {
                    using (StreamWriter logWriter = new StreamWriter(Module1.loglocation))
                    {
                        logWriter.WriteLine(Module1.sblog.ToString());
                    }
                }
            }
        }

        /// <summary>
        /// Scans every argument with a case-insensitive flag match and takes the next argument as
        /// the flag's value. Unknown arguments, including the mode word, are ignored, and a
        /// repeated flag keeps its last value.
        /// </summary>
        private static void SetupVariables(string[] args)
        {
            try
            {
                for (int i = 0; i <= args.Count() - 1; i++)
                {
                    string upper = args[i].ToUpper();
                    if (Operators.CompareString(upper, "-a".ToUpper(), false) == 0)
                    {
                        // When a flag is the last argument, `args[i + 1]` throws. The catch below
                        // then rewraps it as a parameter error.
                        Module1.account = args[i + 1];
                    }
                    else if (Operators.CompareString(upper, "-p".ToUpper(), false) == 0)
                    {
                        Module1.pass = args[i + 1];
                    }
                    else if (Operators.CompareString(upper, "-f".ToUpper(), false) == 0)
                    {
                        Module1.family = args[i + 1];
                    }
                    else if (Operators.CompareString(upper, "-s".ToUpper(), false) == 0)
                    {
                        Module1.start = args[i + 1];
                    }
                    else if (Operators.CompareString(upper, "-e".ToUpper(), false) == 0)
                    {
                        Module1.dteend = args[i + 1];
                    }
                    else if (Operators.CompareString(upper, "-o".ToUpper(), false) == 0)
                    {
                        Module1.output = args[i + 1];
                    }
                    else if (Operators.CompareString(upper, "-x".ToUpper(), false) == 0)
                    {
                        // A non-numeric `-x` value makes `ToInteger` throw, which is reported
                        // through the same parameter-error wrapping.
                        Module1.fileformat = Conversions.ToInteger(args[i + 1]);
                    }
                    else if (Operators.CompareString(upper, "-l".ToUpper(), false) == 0)
                    {
                        Module1.loglocation = args[i + 1];
                    }
                    else if (Operators.CompareString(upper, "-k".ToUpper(), false) == 0)
                    {
                        Module1.exportkey = args[i + 1];
                    }
                }
                // `CompareString` treats null as an empty string, so a flag given with an empty
                // value fails these checks just like a missing flag.
                if (Operators.CompareString(Module1.account, null, false) == 0)
                {
                    throw new Exception("account parameter (-a) cannot be empty");
                }
                if (Operators.CompareString(Module1.pass, null, false) == 0)
                {
                    throw new Exception("password parameter (-p) cannot be empty");
                }
                if (Operators.CompareString(Module1.family, null, false) == 0)
                {
                    throw new Exception("family parameter (-f) cannot be empty");
                }
                if (Operators.CompareString(Module1.start, null, false) == 0)
                {
                    // Fills in a fixed default start date for `Date2MarketDay` when `-s` is
                    // absent.
                    Module1.start = "9/1/88";
                }
                if (Operators.CompareString(Module1.dteend, null, false) == 0)
                {
                    // Stores "-1" as the marker that `Main` replaces with the `MaxNumDays` value.
                    Module1.dteend = Conversions.ToString(-1);
                }
                if (Operators.CompareString(Module1.output, null, false) == 0)
                {
                    throw new Exception("output file parameter (-o) cannot be empty");
                }
                if (Operators.CompareString(Module1.exportkey, null, false) == 0)
                {
                    throw new Exception("export key parameter (-k) cannot be empty");
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                // Prefixes the original message so `Main` logs it as "Parameter Error- ...".
                throw new Exception(string.Concat("Parameter Error- ", ex.Message));
            }
        }

        /// <summary>
        /// Prints the usage text and waits for console input. `Main` then returns without touching
        /// the server.
        /// </summary>
        private static void help()
        {
            StringBuilder stringBuilder = new StringBuilder();
            stringBuilder.AppendLine("--------------------------------------");
            stringBuilder.AppendLine("-------TorsaRia Data Export -------");
            stringBuilder.AppendLine("--------------------------------------");
            stringBuilder.AppendLine("This program exports dividend adjusted data or derived statistics for a FT Cloud Family");
            stringBuilder.AppendLine("Enter \"-EXPORT\" or \"-STATS\" as the first parameter");
            stringBuilder.AppendLine("Then use the following parameter lists to specify the data to export");
            stringBuilder.AppendLine("");
            stringBuilder.AppendLine("-a for account");
            stringBuilder.AppendLine("-p for password");
            stringBuilder.AppendLine("-k for export key");
            stringBuilder.AppendLine("-f for family name");
            stringBuilder.AppendLine("-o for output file");
            stringBuilder.AppendLine("-s for start date (optional)");
            stringBuilder.AppendLine("-e for end date (optional)");
            stringBuilder.AppendLine("-x for file format (optional)");
            stringBuilder.AppendLine("-l for log location (optional)");
            stringBuilder.AppendLine("");
            stringBuilder.AppendLine("");
            stringBuilder.AppendLine("Example:");
            stringBuilder.AppendLine("");
            stringBuilder.AppendLine("[install path]\\dorvonia.exe -export -a [account] -p [password] -o \"c:\\temp\\export.csv\" -f \"ALL - ETF\" -s 2000-01-01 -l \"c:\\temp\\export.log\"");
            stringBuilder.AppendLine("");
            stringBuilder.AppendLine("Visit https://portal.example, sign in, and then click \"Exports\" to learn more.");
            stringBuilder.AppendLine("*Requires valid FT Cloud+ subscription");
            Console.WriteLine(stringBuilder.ToString());
            Console.Read();
        }

        /// <summary>
        /// Uses the current culture's `DateTime` text for the timestamp and always writes to the
        /// console. It buffers the line only after `loglocation` has been set, so lines logged
        /// before parsing are not kept.
        /// </summary>
        public static void dolog(string str)
        {
            str = Conversions.ToString(DateTime.Now) + " - " + str;
            Console.WriteLine(str);
            if (Operators.CompareString(Module1.loglocation, "", false) != 0)
            {
                Module1.sblog.AppendLine(str);
            }
        }
    }
}
