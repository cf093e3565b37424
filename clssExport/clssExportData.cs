/*
 * Builds CSV exports of dividend-adjusted price data and per-ticker statistics, using a clssIxleRa
 * instance for prices, dates, names and statistics. BuildStatsExport turns command-line style
 * options into a header row and one row per ticker. BuildDataExport first fills a concurrent
 * cache: loadcache splits the tickers into chunks with getDICEArray, and cacheDivAdjPrices POSTs
 * each chunk through makePOSTjson in parallel. It then writes either a wide file with one row per
 * market day and one column per ticker, or a long Ticker,Date,Close file read from that cache.
 * initIxleRa passes account credentials to the instance's DBOpen.
 */
using System;
using System.Text;
using System.Linq;
using System.Collections.Generic;
using System.Net;
using System.Threading.Tasks;
using System.IO;
using System.Collections.Concurrent;
using ixleRa;
using clssLightningJsonAPI;
using Newtonsoft.Json;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace clssExport
{
    public class clssExportData
    {
        /// <summary>
        /// Every export method calls this instance. The HTTP requests also read its token and
        /// GlobalAppID.
        /// </summary>
        public clssIxleRa ft = new clssIxleRa();
        /// <summary>
        /// Starts empty and is sent unchanged as the x-api-key header on every chunk request.
        /// </summary>
        public string exportkey = "";
        /// <summary>
        /// Filled by cacheDivAdjPrices from parallel loop iterations, which is why it is
        /// concurrent. It is keyed by the ticker string the service returns, and only the long
        /// format of BuildDataExport reads it.
        /// </summary>
        ConcurrentDictionary<string, clssLightningJsonAPI.clssLightningJsonAPI.FTData> cache_divadj = new ConcurrentDictionary<string, clssLightningJsonAPI.clssLightningJsonAPI.FTData>();
        /// <summary>
        /// Endpoint for every chunk POST. The EXPORT_BASE environment variable overrides the
        /// built-in default.
        /// </summary>
        string _base = Environment.GetEnvironmentVariable("EXPORT_BASE") ?? "https://export.marketdata.example/v1/xml/divadjprices";

        // events
        public event evt_logEventHandler evt_log;
        /// <summary>
        /// Progress text goes out through evt_log. Inside loadcache it is raised from Parallel.For
        /// worker threads, so a handler can run on several threads at once.
        /// </summary>
        public delegate void evt_logEventHandler(string str);

        public object initIxleRa(string account, string password, string appid)
        {
            return ft.DBOpen(account, password, appid);
        }


        /// <summary>
        /// Makes two passes over args. The first writes the header and reads option values, and the
        /// second writes one row per ticker, so columns follow the order of args. -BASIS and
        /// -CORRLENGTH add no column. Because values are read before any row, -basis may come after
        /// -beta.
        /// </summary>
        public StringBuilder BuildStatsExport(string[] ticker, string[] args, int intstart, int intend)
        {
            StringBuilder sb;
            try
            {
                string benchmark = null;
                object r_benchmark = null;
                int intCorrLength = -1;

                string cust_date_start = null;
                string cust_date_end = null;
                int iCustDate1 = 0;
                int iCustDate2 = 0;

                sb = new StringBuilder();
                sb.Append("Ticker,");

                for (int ii = 0; ii <= args.Count() - 1; ii++)
                {
                    // Only the text before the first space is matched, case-insensitively. An
                    // option's value comes from the next array element, which also passes through
                    // the switch but normally matches no case.
                    string arg = args[ii].Split(' ').First().ToUpper();
                    switch (arg)
                    {
                        case "-N":
                            sb.Append("Name,");
                            break;
                        case "-ST":
                            sb.Append("Start Date,");
                            break;
                        case "-SD":
                            sb.Append("SD,");
                            break;
                        case "-BETA":
                            sb.Append("Beta,");
                            break;
                        case "-CORR":
                            sb.Append("Corr,");
                            break;
                        case "-SHARPE":
                            sb.Append("Sharpe,");
                            break;
                        case "-YTD":
                            sb.Append("YTD,");
                            break;
                        case "-CUST":
                            sb.Append("Cust,");
                            // The value is read as two packed yyyymmdd dates. For
                            // "2020010120201231", the first 8 characters "20200101" become
                            // "01/01/2020", and the last 8, "20201231", become "12/31/2020".
                            cust_date_start = args[ii + 1];

                            cust_date_start = Strings.Left(cust_date_start, 8);
                            cust_date_end = Strings.Right(args[ii + 1], 8);

                            cust_date_start = Strings.Right(Strings.Left(cust_date_start, 6), 2) + @"/" + Strings.Right(cust_date_start, 2) + @"/" + Strings.Left(cust_date_start, 4);
                            cust_date_end = Strings.Right(Strings.Left(cust_date_end, 6), 2) + @"/" + Strings.Right(cust_date_end, 2) + @"/" + Strings.Left(cust_date_end, 4);

                            // These market-day numbers bound the -CUST return column for every
                            // ticker.
                            iCustDate1 = ft.Date2MarketDay(cust_date_start);
                            iCustDate2 = ft.Date2MarketDay(cust_date_end);
                            break;
                        case "-MAX":
                            sb.Append("Max Draw,");
                            break;
                        case "-ANN":
                            sb.Append("Ann,");
                            break;
                        case "-UI":
                            sb.Append("UI,");
                            break;
                        case "-BASIS":
                            benchmark = args[ii + 1];
                            // The benchmark's prices are loaded once here and reused for every
                            // ticker's Beta, Correlation and Sharpe values.
                            r_benchmark = ft.DivAdjPrices(benchmark);
                            break;
                        case "-CORRLENGTH":
                            // Conversions.ToInteger throws on text that is not numeric, and the
                            // catch below reports it as a parameter error.
                            intCorrLength = Conversions.ToInteger(args[ii + 1]);
                            break;
                    }
                }

                sb.AppendLine();

                // The year-to-date start is the market day of "1/1/" plus the year of the intend
                // date.
                int intytdstart = ft.Date2MarketDay("1/1/" + ft.MarketDay2Date(intend).Year);
                object r = null;

                for (int i = 0; i <= ticker.Count() - 1; i++)
                {
                    sb.Append(ticker[i] + ",");

                    // Each ticker's prices are fetched once and then passed by ref to every
                    // statistic in its row.
                    r = ft.DivAdjPrices(ticker[i]);

                    for (int ii = 0; ii <= args.Count() - 1; ii++)
                    {
                        string arg = args[ii].Split(' ').First().ToUpper();
                        switch (arg)
                        {
                            case "-N":
                                sb.Append(ft.SymName(ticker[i]) + ",");
                                break;
                            case "-ST":
                                sb.Append(ft.MarketDay2Date(ft.StartMarketDay(ticker[i])) + ",");
                                break;
                            case "-SD":
                                sb.Append(ft.SD(ref r, intstart, intend) + ",");
                                break;
                            case "-BETA":
                                // These checks run only when a column needs them. A missing
                                // -corrlength or -basis therefore fails at the first ticker that
                                // has such a column, and the rows built so far are discarded with
                                // the exception.
                                if (intCorrLength == -1)
                                    throw new Exception("Correlation length parameter must be specified via -corrlength");
                                    if (benchmark == null)
                                    throw new Exception("Basis parameter must be specified via -basis");
                                sb.Append(ft.Beta(ref r, ref r_benchmark, intCorrLength, intstart, intend) + ",");
                                break;
                            case "-CORR":
                                if (intCorrLength == -1)
                                    throw new Exception("Correlation length parameter must be specified via -corrlength");
                                if (benchmark == null)
                                    throw new Exception("Basis parameter must be specified via -basis");
                                sb.Append(ft.Correlation(ref r, ref r_benchmark, intCorrLength, intstart, intend) + ",");
                                break;
                            case "-SHARPE":
                                if (benchmark == null)
                                    throw new Exception("Basis parameter must be specified via -basis");
                                sb.Append(ft.SharpeRatio(ref r, ref r_benchmark, intstart, intend) + ",");
                                break;
                            case "-YTD":
                                sb.Append(ft.PercentReturn(ref r, intytdstart, intend) + ",");
                                break;
                            case "-CUST":
                                sb.Append(ft.PercentReturn(ref r, iCustDate1, iCustDate2) + ",");
                                break;
                            case "-MAX":
                                sb.Append(ft.MaxDrawDown(ref r, intstart, intend, "ND") + ",");
                                break;
                            case "-ANN":
                                sb.Append(ft.AnnReturn(ref r, intstart, intend) + ",");
                                break;
                            case "-UI":
                                sb.Append(ft.UlcerIndex(ref r, intstart, intend) + ",");
                                break;
                        }
                    }
                    // Data rows end with a trailing comma, just as the header does.
                    sb.AppendLine();
                }

            }
            catch (Exception ex)
            {
                // Every failure comes out as a plain Exception with the "Parameter Error- "
                // prefix. This includes an option given as the last element with no value after it
                // (IndexOutOfRangeException).
                throw new Exception("Parameter Error- " + ex.Message);
            }

            return sb;
        }

        /// <summary>
        /// The cache is loaded for both formats. A fileformat of 2 selects the wide layout, and any
        /// other value selects the long layout.
        /// </summary>
        public void BuildDataExport(List<string> ticker, int intstart, int intend, int fileformat, string output)
        {
            evt_log?.Invoke("Building data file");

            loadcache(ticker);

            evt_log?.Invoke("Begin writing data for " + ticker.Count + " tickers");

            if (fileformat == 2)
            {
                var sb = new StringBuilder();
                sb.Append("Ticker,");
                for (int i = 0; i <= ticker.Count - 1; i++)
                {
                    sb.Append(ticker[i]);
                    if (i != ticker.Count - 1)
                        sb.Append(",");
                }

                sb.AppendLine();

                sb.Append("Name,");
                for (int i = 0; i <= ticker.Count - 1; i++)
                {
                    sb.Append(ft.SymName(ticker[i]));
                    if (i != ticker.Count - 1)
                        sb.Append(",");
                }

                // The wide layout takes its prices from one ft.DivAdjPrices call for all tickers,
                // indexed as r[ticker][market day], rather than from the cache.
                float[][] r = ft.DivAdjPrices(ticker.ToArray());

                // The wide format runs from intstart to intend, a row a market day.
                for (int dd = intstart; dd <= intend; dd++)
                {
                    sb.AppendLine();
                    sb.Append(ft.MarketDay2Date(dd) + ",");

                    for (int i = 0; i <= ticker.Count - 1; i++)
                    {
                        sb.Append(r[i][dd]);
                        if (i != ticker.Count - 1)
                            sb.Append(",");
                    }

                    // A progress message goes out on every day number divisible by 100. It shows
                    // dd + 1 against ft.MaxNumDays(), not against the requested range.
                    if (dd % 100 == 0)
                        evt_log?.Invoke("Writing day " + (dd + 1) + " of " + ft.MaxNumDays());
                }

                // The whole wide file is built in memory and written once, replacing any existing
                // file.
                using (StreamWriter outfile = new StreamWriter(output))
                {
                    outfile.Write(sb.ToString());
                }
            }
            else
            {
                StringBuilder sb = new StringBuilder();
                sb.AppendLine("Ticker,Date,Close");

                // This first write creates or truncates the file and leaves only the header. Each
                // ticker's rows are then appended, so only one ticker's text is held in memory at
                // a time.
                using (StreamWriter outfile = new StreamWriter(output))
                {
                    outfile.Write(sb.ToString());
                }

                for (int i = 0; i <= ticker.Count - 1; i++)
                {
                    sb = new StringBuilder();
                    // The cache is keyed by the symbol as getDICEArray sent it, trimmed and without
                    // ampersands. The indexer throws KeyNotFoundException if the service returned no
                    // entry for this ticker.
                    float[] r = cache_divadj[ticker[i].Trim().Replace("&", "")].prices;

                    // The range is inclusive at both ends. ft.JDate[dd] gives the date text for
                    // market day dd.
                    for (int dd = intstart; dd <= intend; dd++)
                    {
                        sb.AppendLine(ticker[i] + "," + ft.JDate[dd] + "," + r[dd]);
                    }

                    if (i % 100 == 0)
                        evt_log?.Invoke("Writing ticker " + (i + 1) + " of " + ticker.Count);

                    // Opening with append set to true adds this ticker's rows after what was
                    // already written.
                    using (StreamWriter outfile = new StreamWriter(output, true))
                    {
                        outfile.Write(sb.ToString());
                    }
                }
            }
        }
        private void loadcache(List<string> ticker)
        {
            // Chunks are built with a diceNumber of 100, and each chunk becomes one POST request.
            List<List<string>> chunks = getDICEArray(ticker, 100);

            var opts = new ParallelOptions();
            // At most 10 chunk requests run at the same time.
            opts.MaxDegreeOfParallelism = 10;


            var cnt = chunks.Count;
            int tracker = 0;
            // Chunks run independently and finish in any order. The tracker counter is shared
            // across threads, so the numbers in the messages are not guaranteed to be in sequence.
            Parallel.For(0, chunks.Count, opts, (i, loopstate) =>
            {

                {
                    tracker += 1;
                    evt_log?.Invoke("Downloading data chunk " + tracker + " of " + cnt);
                    cacheDivAdjPrices(chunks[i].ToArray());
                }
            });

            tracker = 0;
            Parallel.For(0, chunks.Count, opts, (i, loopstate) =>
            {
                {
                    tracker += 1;
                    evt_log?.Invoke("Downloading Name chunk " + tracker + " of " + cnt);
                    chunks[i].ToArray();
                }
            });


        }


        void cacheDivAdjPrices(string[] arrDiv)
        {
            List<string> header = new List<string>();
            // Each header is given as a "name:value" string, the form
            // WebHeaderCollection.Add(string) parses.
            header.Add("token:" + ft.token);
            header.Add("appid:" + ft.GlobalAppID);
            header.Add("Accepted-Encoding: gzip");
            header.Add("x-api-key:" + this.exportkey);


            clssLightningJsonAPI.clssLightningJsonAPI.FTDataList dl = new clssLightningJsonAPI.clssLightningJsonAPI.FTDataList();
            // dl serves only as a type template. makePOSTjson deserializes the response into a new
            // FTDataList.
            dl = (clssLightningJsonAPI.clssLightningJsonAPI.FTDataList)makePOSTjson(_base, header, arrDiv, dl, null);

            for (int i = 0; i <= dl.datalist.Count - 1; i++)
            {
                // TryAdd keeps the first entry when a ticker appears twice across chunks or within
                // one response.
                cache_divadj.TryAdd(dl.datalist[i].ticker, dl.datalist[i]);
            }
        }




        /// <summary>
        /// Each symbol is trimmed and has its ampersands removed. This is the same transformation
        /// BuildDataExport applies when it looks symbols up in the cache. Chunks keep the input
        /// order.
        /// </summary>
        public List<List<string>> getDICEArray(List<string> str, int diceNumber = 150)
        {
            List<List<string>> chunks = new List<List<string>>();
            List<string> chunk = null;



            int i = 0;
            while (i <= str.Count - 1)
            {
                chunk = new List<string>();
                int upper = i + diceNumber;
                for (int ii = i; ii <= upper; ii++)
                {
                    chunk.Add(str[ii].Trim().Replace("&", ""));
                    i++;
                    // The inner loop stops once every symbol is taken, so the last chunk can be
                    // short. An empty input gives an empty list, so no request is made.
                    if (i == str.Count)
                        break;
                }
                chunks.Add(chunk);
            }

            return chunks;
        }



        /// <summary>
        /// The postbody is sent as JSON in the request body. The response is deserialized into the
        /// runtime type of resultobject, which must not be null. The content type is set only when
        /// one is given.
        /// </summary>
        public object makePOSTjson(string _base, List<string> header, object postbody, object resultobject, string contenttype)
        {
            object result;

            var request = (HttpWebRequest)WebRequest.Create(_base);
            request.Method = "POST";


            if (contenttype != null)
                request.ContentType = contenttype;

            if (header != null)
                for (int i = 0; i <= header.Count - 1; i++)
                    request.Headers.Add(header[i]);

            // GZip decompression lets a gzip-encoded response be read as plain JSON text.
            request.AutomaticDecompression = DecompressionMethods.GZip;

            //Begin- add the body
            var strjson = Newtonsoft.Json.JsonConvert.SerializeObject(postbody);

            // The body is UTF-8 JSON. For a string array this is a JSON array of symbols, and it
            // is written to the request stream before GetResponse is called.
            byte[] bytes = Encoding.UTF8.GetBytes(strjson);
            using (var requestStream = request.GetRequestStream())
                requestStream.Write(bytes, 0, bytes.Length);
            //End

            try
            {
                using (var stream = ((HttpWebResponse)request.GetResponse()).GetResponseStream())
                {
                    var responsebody = new StreamReader(stream).ReadToEnd();
                    JsonTextReader reader = new JsonTextReader(new StringReader(responsebody));
                    result = new JsonSerializer().Deserialize(reader, resultobject.GetType());
                }
            }
            catch (Exception ex)
            {
                // Errors while getting or parsing the response are rethrown as a plain Exception
                // carrying only the message. Errors while writing the body happen before the try
                // block and propagate unchanged.
                throw new Exception(ex.Message);
            }

            return result;
        }


    }
}
