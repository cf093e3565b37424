// Stand-in for the market-data web services that clssIxleRa (/service1/), dllJsonAPI and
// clssExportData (/v1/) call, which can't be had here. It serves the sample data of its data folder
// over HttpListener on 127.0.0.1, in the wire formats that those clients read. Sign-in is a plain
// stand-in: any non-empty account and password get a token, which the family calls check.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Xml.Serialization;
using Api = clssLightningJsonAPI.clssLightningJsonAPI;

namespace MarketData
{
    public class Server
    {
        const string Unknown = "-1500000";
        static readonly string[] ErrorCodes =
        {
            "-1500000|Unknown symbol or family", "-1550000|The price array is shorter than the market calendar",
            "-4000000|Bad request", "-4100000|The service answered with an error", "-4130000|Request too large",
            "-5000000|Sign-in failed", "-5100000|Account number and password are required",
            "-5500000|Not signed in", "-5600000|Not available for this account", "-6000000|Timeout",
            "-7000000|Unknown method",
        };

        readonly HttpListener listener = new HttpListener();
        readonly HashSet<string> tokens = new HashSet<string>();
        readonly Data data;

        public Server(string dataFolder) { data = new Data(dataFolder); }

        public void Start(int port)
        {
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            new Thread(() =>
            {
                while (listener.IsListening)
                {
                    var context = listener.GetContext();
                    ThreadPool.QueueUserWorkItem(_ => Handle(context));
                }
            }) { IsBackground = true }.Start();
        }

        void Handle(HttpListenerContext context)
        {
            var reply = context.Response;
            try
            {
                string body = new StreamReader(context.Request.InputStream, Encoding.UTF8).ReadToEnd();
                string path = Regex.Replace(context.Request.RawUrl.Split('?')[0], "/+", "/");
                byte[] answer = path.StartsWith("/v1/", StringComparison.OrdinalIgnoreCase)
                    ? Lookup(path.Substring(4), context.Request.QueryString, body)
                    : Service(path.Substring(path.IndexOf("/service1/", StringComparison.OrdinalIgnoreCase) + 10), body);
                if (answer == null) reply.StatusCode = 400;
                else { reply.ContentLength64 = answer.Length; reply.OutputStream.Write(answer, 0, answer.Length); }
            }
            catch (Exception) { reply.StatusCode = 400; }
            reply.Close();
        }

        /// <summary>/service1/METHOD/ARG1,ARG2,…, or a POST body, as clssIxleRa sends them.</summary>
        byte[] Service(string path, string body)
        {
            int slash = path.IndexOf('/');
            string method = (slash < 0 ? path : path.Substring(0, slash)).ToLower();
            string[] args = slash < 0 ? new string[0] : path.Substring(slash + 1).Split(',').Select(Uri.UnescapeDataString).ToArray();
            // The family calls check their token: an unknown one is not signed in.
            if (method == "family" || method == "families") lock (tokens) if (!tokens.Contains(args[0])) return Xml("-5500000");
            switch (method)
            {
                case "geterrorcodes": return Xml(ErrorCodes);
                case "dbopen":
                    if (args[0] == "" || args[1] == "") return Xml("-5100000");
                    string token = Guid.NewGuid().ToString("N");
                    lock (tokens) tokens.Add(token);
                    return Xml(token);
                case "publicchecktoken": lock (tokens) return Xml(tokens.Contains(args[0]) ? "TRUE" : "FALSE");
                case "getdatearrayjulian":
                    return Json(new[] { 0 }.Concat(data.Days.Skip(1).Select(d => (int)d.ToOADate())).ToArray());
                case "getdatearraydte":
                    return Json(new[] { DateTime.Today.AddYears(1) }.Concat(data.Days.Skip(1))
                        .Select(d => d.Month * 10000 + d.Day * 100 + d.Year % 100).ToArray());
                case "geturlcodes": return Xml(new[] { "&,%26", "#,%23" });
                case "maxnumdays": return Xml(data.Days.Count - 1);
                case "getfuturedates": return Xml(Calendar.MarketDays(new DateTime(DateTime.Today.Year + 1, 12, 31)).ToArray());
                case "divadjpriceszip3": return Xml(Zip(Tickers(body).Select(Row).ToArray()));
                case "strdivadjprices": return Json(args.Skip(1).Take(args.Length - 2).Select(Row).ToArray());
                case "symname3":
                    return Xml(Tickers(body).Select(t => t + "|" + (data.Known(t) ? data.Security(t)[1] : Unknown)).ToArray());
                case "startmarketday3":
                    return Xml(Tickers(body).Select(t => data.Known(t) ? data.StartMarketDay(t) : -1500000).ToArray());
                case "sharesoutstanding3":
                    return Xml(Tickers(body).Select(t => data.Known(t) ? Number(data.Security(t)[2]) : -1500000f).ToArray());
                case "yield1y":
                    int endDay = data.MarketDay(DateTime.FromOADate(double.Parse(Tag(body, "enddate"), CultureInfo.InvariantCulture)));
                    return Xml(Tag(body, "symPrices").Split('|').Select(t => data.Known(t) ? data.Yield1Y(t, endDay) : -1500000f).ToArray());
                case "relindex":
                    return Xml(Tag(body, "symPrices").Split('|').Select(t => data.Known(t) ? data.Security(t)[3] : Unknown).ToArray());
                case "getallavailabletickers": return Xml(string.Join("|", data.Tickers));
                case "family":
                    var family = data.Family(args[2]);
                    return Xml(family == null ? Unknown : family[3]);
                case "families":
                    return Xml(string.Join("|", data.Families.Where(f => f[2].Equals(args[2], StringComparison.OrdinalIgnoreCase)).Select(f => f[0])));
                case "bulkfamilies":
                    return Xml(Zip(Tickers(body).Select(t => string.Join("|", data.Families
                        .Where(f => f[3].Split('|').Contains(t.Trim(), StringComparer.OrdinalIgnoreCase)).Select(f => f[0]))).ToArray()));
                default: return null;
            }
        }

        /// <summary>/v1/…: the family lookup of dllJsonAPI and the price export of clssExportData.</summary>
        byte[] Lookup(string path, System.Collections.Specialized.NameValueCollection query, string body)
        {
            string lower = path.ToLower();
            if (lower == "xml/divadjprices")
            {
                var list = new Api.FTDataList { datalist = new List<Api.FTData>() };
                foreach (string t in Newtonsoft.Json.JsonConvert.DeserializeObject<string[]>(body).Where(data.Known))
                    list.datalist.Add(new Api.FTData { ticker = t, name = data.Security(t)[1], prices = data.DivAdjPrices(t) });
                return Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(list));
            }
            if (lower == "family/level/0")
                return Json(new Api.FTSieve { seieveitems = data.Families.Where(f => f[2].ToUpper() == "USER")
                    .Select(f => new Api.seievetree { name = f[0], level = f[1], count = f[3].Split('|').Length.ToString() }).ToList() });
            if (lower == "family/")
                return Json(new Api.SearchItemResponse { lstSeachItems = data.Families
                    .Where(f => f[2].ToUpper() == "FT" && f[0].ToUpper().Contains((query["s"] ?? "").ToUpper()))
                    .Select(f => new Api.searchitem { strname = f[0], strticker = f[0] }).ToList() });
            if (lower.StartsWith("family/"))
            {
                var family = data.Family(Uri.UnescapeDataString(path.Substring(7)));
                return Json(family == null ? new Api.FTFamily { err = new Api.Err { message = "Invalid Family" } }
                    : new Api.FTFamily { name = family[0], key = family[1], count = family[3].Split('|').Length.ToString(), tickers = family[3].Replace('|', ',') });
            }
            return null;
        }

        string Row(string ticker)
        {
            return data.Known(ticker) ? string.Join("|", data.DivAdjPrices(ticker).Select(p => p.ToString("R", CultureInfo.InvariantCulture))) : Unknown;
        }

        static float Number(string text) { return float.Parse(text, CultureInfo.InvariantCulture); }

        static string[] Tickers(string body)
        {
            return (string[])new XmlSerializer(typeof(string[])).Deserialize(new StringReader(body));
        }

        static string Tag(string body, string name)
        {
            return Regex.Match(body, "<" + name + ">(.*?)</" + name + ">").Groups[1].Value;
        }

        static byte[] Zip(string[] rows)
        {
            var memory = new MemoryStream();
            using (var zip = new ZipArchive(memory, ZipArchiveMode.Create, true))
            using (var entry = zip.CreateEntry("data.xml").Open())
                new XmlSerializer(typeof(string[])).Serialize(entry, rows);
            return memory.ToArray();
        }

        static byte[] Xml<T>(T value)
        {
            var memory = new MemoryStream();
            new DataContractSerializer(typeof(T)).WriteObject(memory, value);
            return memory.ToArray();
        }

        static byte[] Json<T>(T value)
        {
            var memory = new MemoryStream();
            new DataContractJsonSerializer(typeof(T)).WriteObject(memory, value);
            return memory.ToArray();
        }
    }
}
