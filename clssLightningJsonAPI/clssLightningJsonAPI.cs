/*
 * Declares the data shapes of a JSON web API as classes nested in clssLightningJsonAPI: login
 * details, ticker searches, price series, statistics, families of tickers, sieve queries, static
 * model portfolios and fund records. Most response shapes carry an Err field, so one object can
 * hold either data or a failure code and message. dllJsonAPI reads responses into these classes
 * with DataContractJsonSerializer, which matches JSON keys to member names exactly, so renaming a
 * field silently stops it from being filled. Classes marked [DataContract] expose only their
 * [DataMember] members, while unmarked classes expose their public fields.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization.Json;
using System.Web;
using System.Runtime.Serialization;


namespace clssLightningJsonAPI
{
    /// <summary>
    /// Acts only as a container; dllJsonAPI refers to the nested classes as
    /// clssLightningJsonAPI.TypeName.
    /// </summary>
    public class clssLightningJsonAPI
    {
        public clssLightningJsonAPI()
        {
        }
        /// <summary>
        /// Groups an account number and password with token and appid strings of the kind
        /// dllJsonAPI sends as request headers; expiration stays as text and is not interpreted
        /// here.
        /// </summary>
        public class UserInfo
        {
            public string accountnumber;
            public string pass;
            public string token;
            public string appid;
            public string expiration;
            public Err err;
        }

        public class SearchItemResponse
        {
            /// <summary>
            /// The JSON key must be spelled lstSeachItems to bind; Family in dllJsonAPI walks this
            /// list and compares each strticker with the requested name.
            /// </summary>
            public List<searchitem> lstSeachItems = new List<searchitem>();
            public Err err;
        }
        /// <summary>
        /// A name/ticker pair; FTFamily reuses it for its xtickers list.
        /// </summary>
        public class searchitem
        {
            public string strname;
            public string strticker;
        }

        /// <summary>
        /// Only members carrying [DataMember] are serialized. ticker and err are always written,
        /// with null written as null. The rest are dropped from output when they hold their
        /// default, so a yield1y of 0.0 or an aux of 0 produces no key at all.
        /// </summary>
        [DataContract()]
        public class FTData
        {
            [DataMember(EmitDefaultValue = true)]
            public string ticker;
            [DataMember(EmitDefaultValue = false)]
            public string name;
            [DataMember(EmitDefaultValue = false)]
            public int intstartmarketday;
            [DataMember(EmitDefaultValue = false)]
            public string strstartmarketday;
            [DataMember(EmitDefaultValue = false)]
            public FTDate startdate;
            [DataMember(EmitDefaultValue = false)]
            public float yield1y;
            /// <summary>
            /// Price series as single-precision floats; a null array is left out of the output.
            /// </summary>
            [DataMember(EmitDefaultValue = false)]
            public float[] prices;
            [DataMember(EmitDefaultValue = false)]
            public int aux;
            [DataMember(EmitDefaultValue = true)]
            public Err err;
        }
        public class FTDataList
        {
            public List<FTData> datalist;
            public Err err;
        }
        /// <summary>
        /// Carries its payload as a raw byte array beside the usual Err.
        /// </summary>
        public class FTDataListZip
        {
            public byte[] data;
            public Err err;
        }

        /// <summary>
        /// The nested result objects are created with the instance, so code filling a new FTStats
        /// can set a field such as risk.sd without a null check; dtestart and dteend start out
        /// null.
        /// </summary>
        public class FTStats
        {
            public string ticker;
            public FTDate dtestart;
            public FTDate dteend;
            public FTChartData chartprices = new FTChartData();
            public FTRisk risk = new FTRisk();
            public FTDescribe describe = new FTDescribe();
            public FTReturns returns = new FTReturns();
            public FTMaxDraw max = new FTMaxDraw();
            public int aux;
            public Err err;
        }
        public class FTStatsList
        {
            public List<FTStats> statslist;
            public Err err;
        }


        /// <summary>
        /// Figures such as marketcap and the 52-week high and low are kept as strings, so any
        /// number formatting is fixed by whoever fills them; startdate is preallocated.
        /// </summary>
        public class FTDescribe
        {
            public string name;
            public string sharesout;
            public string marketcap;
            public string high_52;
            public string low_52;
            public string yield;
            public FTDate startdate = new FTDate();
        }

        public class FTRisk
        {
            public string sd;
            public string ui;
            public string upi;
            public string rsi;
            public string sharpe;
            public string alpha;
            public string ftalpha;
            public string corr;
            public string beta;
        }

        /// <summary>
        /// annualized and total share the FTReturn shape; years stays null until an array is
        /// assigned.
        /// </summary>
        public class FTReturns
        {
            public FTReturn annualized = new FTReturn();
            public FTReturn total = new FTReturn();
            public FTYearReturns[] years;
        }
        /// <summary>
        /// One text value per horizon, from oneday through ten, plus ytd.
        /// </summary>
        public class FTReturn
        {
            public string period;
            public string oneday;
            public string fiveday;
            public string onemonth;
            public string threemonths;
            public string sixmonths;
            public string ninemonths;
            public string one;
            public string three;
            public string five;
            public string ten;
            public string ytd;
        }
        public class FTYearReturns
        {
            public string year;
            public string returns;
        }

        /// <summary>
        /// p_log is numeric, while the percent and dividend-adjusted series are strings; dates
        /// points to an FTDates object.
        /// </summary>
        public class FTChartData
        {
            public float[] p_log;
            public string[] p_percents;
            public string[] p_percents2;
            public string[] p_divadj;
            public FTDates dates;
        }

        public class FTMaxDraw
        {
            public string maxdrawdown;
            public string maxdrawlength;
            public string recoverylength;
            public string peakdate;
            public string valleydate;
        }



        /// <summary>
        /// name and count are always written, and every other member is omitted when null. tickers
        /// is a single string, whereas xtickers is a list of searchitem. IsRequired = false
        /// restates the default, so a missing key leaves the member at its default instead of
        /// failing.
        /// </summary>
        [DataContract()]
        public class FTFamily
        {
            [DataMember(EmitDefaultValue = true)]
            public string name;
            [DataMember(EmitDefaultValue = true, IsRequired = false)]
            public string count;
            [DataMember(EmitDefaultValue = false)]
            public string tickers;
            [DataMember(EmitDefaultValue = false, IsRequired = false)]
            public List<searchitem> xtickers;
            [DataMember(EmitDefaultValue = false, IsRequired = false)]
            public Err err;
            [DataMember(EmitDefaultValue = false, IsRequired = false)]
            public string key;
            [DataMember(EmitDefaultValue = false, IsRequired = false)]
            public string description;
            [DataMember(EmitDefaultValue = false, IsRequired = false)]
            public string dtecreated;
        }
        /// <summary>
        /// Family in dllJsonAPI reads the family/level/0 reply into this class and scans
        /// seieveitems by name.
        /// </summary>
        public class FTSieve
        {
            [DataMember(EmitDefaultValue = false)]
            public List<seievetree> seieveitems;
            [DataMember(EmitDefaultValue = false)]
            public Err err;
        }
        /// <summary>
        /// Family matches name case-insensitively, then uses level, not name, as the identifier in
        /// its follow-up family request.
        /// </summary>
        public class seievetree
        {
            public string name;
            public string level;
            public string count;
        }
        public class FTSieveResult
        {
            public List<sievetable> sievetable;
            public string total;
            public string ticker;
            [DataMember(EmitDefaultValue = false)]
            public Err err;
        }
        public class sievetable
        {
            public string operation;
            public string level;
            public string family;
            public string count;
        }

        /// <summary>
        /// A batch entry pairing type and id with AWSFamily fields; awsbatchdelete has the same
        /// type and id without fields.
        /// </summary>
        public class awsbatch
        {
            public string type;
            public string id;
            public AWSFamily fields = new AWSFamily();
        }
        public class awsbatchdelete
        {
            public string type;
            public string id;
        }
        public class AWSFamily
        {
            public string ticker;
            public string tickeroriginal;
            public string ixname;
            public string nfundsname;
            public string chartsname;
            public string idc2;
            public string idc3;
            public string idc4;
            public string intdb;
        }


        /// <summary>
        /// maxnumdays is kept both as an int and as the string strmaxnumdays.
        /// </summary>
        public class FTDates
        {
            public FTDate[] dtes;
            public int maxnumdays;
            public string strmaxnumdays;
            public Err err;
        }

        /// <summary>
        /// A date in up to three string forms; each one is written only when it is non-null.
        /// </summary>
        [DataContract()]
        public class FTDate
        {
            [DataMember(EmitDefaultValue = false)]
            public string marketdate = null;
            [DataMember(EmitDefaultValue = false)]
            public string juliandate = null;
            /// <summary>
            /// The backing field has no [DataMember], so it is not serialized under its own name;
            /// its value travels through the strdate property.
            /// </summary>
            string _strdate;
            [DataMember(EmitDefaultValue = false)]
            public string strdate
            {
                get { return _strdate; }
                set { _strdate = value; }
            }
        }

        /// <summary>
        /// One preallocated FTDate per horizon, so each one can be filled directly, for example by
        /// setting oneyear.strdate, without creating it first.
        /// </summary>
        public class FTLinkDates
        {
            public FTDate ytd = new FTDate();
            public FTDate oneday = new FTDate();
            public FTDate fivedays = new FTDate();
            public FTDate onemonth = new FTDate();
            public FTDate threemonths = new FTDate();
            public FTDate sixmonths = new FTDate();
            public FTDate oneyear = new FTDate();
            public FTDate threeyears = new FTDate();
            public FTDate fiveyears = new FTDate();
            public FTDate sevenyears = new FTDate();
            public FTDate tenyears = new FTDate();
            public FTDate max = new FTDate();
            public Err err;
        }

        /// <summary>
        /// Error payload shared by most responses. Family sets only message for its not-found case,
        /// so such an Err has code 0 and link null.
        /// </summary>
        public class Err
        {
            public int code;
            public string message;
            public string link;
        }


        public class RootObject3
        {
            public Fund fund;
            /// <summary>
            /// The @ prefix lets the C# keyword params serve as the field name; the JSON key is
            /// plain params.
            /// </summary>
            public Params @params;
        }

        public class RootObject4
        {
            public int fundId;
            public string id;
        }
        public class Fees
        {
            public double expenseRatio;
        }

        public class Fund
        {
            public int fundId;
            public string cusip;
            public string name;
            public string fundClass;
            /// <summary>
            /// DataContractJsonSerializer reads and writes DateTime in its own
            /// \/Date(milliseconds)\/ form by default, so an ISO date string here does not
            /// deserialize.
            /// </summary>
            public System.DateTime dataAsOfDate;
            public FundDetails FundDetails;
            public Fees Fees;
            public string tableName;
        }
        public class Params
        {
            public string id;
        }
        public class FundDetails
        {
            public int fundFamilyId;
            public string ticker;
            public string productType;
            public string fundPhone;
            public string fundUrl;
            public string investmentObjective;
            public string initialPurchaseMin;
            public double equityStyleBox;
            public double msRating;
            public string msCategory;
        }
        /// <summary>
        /// Has no members, so it serializes as an empty JSON object.
        /// </summary>
        public class Filters
        {
        }
        /// <summary>
        /// A new Paging asks for page 0 with a limit of 150 unless the caller changes these values.
        /// </summary>
        public class Paging
        {
            public int page = 0;
            public int limit = 150;
        }

        /// <summary>
        /// Request shape combining a keyword with filters and paging; both sub-objects start null.
        /// </summary>
        public class secSearchRequest
        {
            public string keyword;
            public Filters filters;
            public Paging paging;
        }
        public class secSeachResult
        {
            public string id;
            public string name;
            public string ticker;
            /// <summary>
            /// expenseRatio is text here, while Fees.expenseRatio is a double.
            /// </summary>
            public string expenseRatio;
            public string category;
            public string fundClass;
            public List<string> load;
            public string fundType;
            public string faID;
        }

        /// <summary>
        /// Describes a static model as a list of FTPosition holdings, plus start, rebalanceperiod
        /// and marginrate as text, and name, dtecreated and an integer key. basis is another
        /// FTStaticModelParameters, so a model can nest one more of its own kind.
        /// </summary>
        public class FTStaticModelParameters
        {
            public List<FTPosition> model;
            public string start;
            public string rebalanceperiod;
            public string marginrate;

            public string name;
            public string dtecreated;
            public int key;
            public FTStaticModelParameters basis;
            public Err err;
        }
        public class FTStaticModelParametersList
        {
            public List<FTStaticModelParameters> modellist;
            public Err err;
        }
        public class FTPortfolio
        {
            public FTDate dte;
            public string totalvalue;
            public List<FTPosition> positionlist;
        }
        /// <summary>
        /// value and weight are strings; customprices is a double series, unlike FTData.prices,
        /// which holds floats.
        /// </summary>
        public class FTPosition
        {
            public string ticker;
            public string value;
            public string weight;
            public string name;
            public double[] customprices;
        }
        /// <summary>
        /// Unlike FTData, this class omits err when it is null, so a successful result carries no
        /// err key.
        /// </summary>
        [DataContract()]
        public class FTModelResults
        {
            [DataMember(EmitDefaultValue = false)]
            public FTStats stats;
            [DataMember(EmitDefaultValue = false)]
            public FTPortfolio[] modeldetails;
            [DataMember(EmitDefaultValue = false)]
            public Err err;
        }
        public class FTModelResultsList
        {
            public List<FTModelResults> resultlist;
            public Err err;
        }

        /// <summary>
        /// Minimal reply holding one result string and an Err.
        /// </summary>
        public class SimpleResult
        {
            public string result;
            public Err err;
        }
    }
}
