/*
 * Wraps HTTP GET calls to the JSON API. Family resolves a family name through up to three requests
 * and returns the family record, and makecalljson performs each request and deserializes the body
 * into the type of a sample object. Set the public token and appid before calling, because Family
 * sends them as headers on each request.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Net;
using System.Net.Security;
using System.Security;
using System.Runtime.Serialization.Json;

namespace clssLightningJsonAPI
{
    public class dllJsonAPI
    {
        public string token;
        public string appid;
        /// <summary>
        /// Read once when the class is first used. Paths are appended directly, so the value needs
        /// a trailing slash: a base ending in v1/ gives v1/family/X.
        /// </summary>
        static readonly string @base = Environment.GetEnvironmentVariable("JSONAPI_BASE") ?? @"https://api.example/v1/";
        public dllJsonAPI()
        {
            token = "";
            appid = "";
        }








        /// <summary>
        /// First searches tickers for an exact match of the name, trimmed and case-insensitive, so
        /// " abc" matches "ABC". If nothing matches, it looks through the user-defined level-0
        /// sieve entries by name and swaps in that entry's level as the identifier. It then fetches
        /// family/{name}, or returns an FTFamily whose err says Invalid Family. If any step throws,
        /// it returns null.
        /// </summary>
        public clssLightningJsonAPI.FTFamily Family(string strFamilyName)
        {
            clssLightningJsonAPI.FTFamily aFTFamily = null;
            clssLightningJsonAPI.FTFamily family = new clssLightningJsonAPI.FTFamily();
            bool IsFound = false;
            try
            {
                string rqst_str = null;
                clssLightningJsonAPI.SearchItemResponse sir = new clssLightningJsonAPI.SearchItemResponse();
                List<string> headers = new List<string>();
                headers.Add("appid:" + appid);
                headers.Add("token:" + token);
                rqst_str = @base + "Family/?s=" + Uri.EscapeDataString(strFamilyName);
                // The sir instance passed in only supplies the target type; the returned object
                // replaces it.
                sir = (clssLightningJsonAPI.SearchItemResponse)(makecalljson(ref rqst_str, sir, headers));
                foreach (clssLightningJsonAPI.searchitem aitem in sir.lstSeachItems)
                {
                    if (aitem.strticker.Trim().ToUpper() == strFamilyName.Trim().ToUpper())
                    {
                        IsFound = true;
                        break;
                    }
                }
                if (!IsFound)
                {
                    rqst_str = @base + "family/level/0?name=user%20defined";
                    clssLightningJsonAPI.FTSieve fts = new clssLightningJsonAPI.FTSieve();
                    fts = (clssLightningJsonAPI.FTSieve)(makecalljson(ref rqst_str, fts, headers));
                    foreach (clssLightningJsonAPI.seievetree item in fts.seieveitems)
                    {
                        if (item.name.Trim().ToUpper() == strFamilyName.Trim().ToUpper())
                        {
                            IsFound = true;
                            strFamilyName = item.level;
                            break;
                        }
                    }
                }
                if (IsFound)
                {
                    // When the ticker search matched, the caller's name is sent as given, without
                    // trimming.
                    rqst_str = @base + "family/" + Uri.EscapeDataString(strFamilyName);
                    family = (clssLightningJsonAPI.FTFamily)(makecalljson(ref rqst_str, family, headers));
                }
                else
                {
                    family.err = new clssLightningJsonAPI.Err { message = "Invalid Family" };
                }
                aFTFamily = family;
            }
            catch (Exception ex)
            {
            }
            return aFTFamily;
        }






        #region Serialize/Deserialize

        /// <summary>
        /// _type is used only for its runtime type, and its contents are ignored. The request and
        /// headers are built outside the try, so a malformed URL or header throws to the caller.
        /// Any failure while getting or reading the response, including an HTTP error status,
        /// returns null.
        /// </summary>
        private object makecalljson(ref string rqst_str, object _type , List<string> headers = null)
        {
            object aFT = null;

            HttpWebRequest req = (HttpWebRequest)WebRequest.Create(rqst_str); 
            if ((headers != null))
            {
                // Each entry is a "name:value" string, which WebHeaderCollection.Add splits at the
                // colon.
                for (var i = 0; i <= headers.Count - 1; i++)
                    req.Headers.Add(headers[i]);
            }
            
            try
            {
                using (var response = (HttpWebResponse)req.GetResponse())
                using (var responseStream = response.GetResponseStream())
                {
                    var deserializer = new DataContractJsonSerializer(_type.GetType());
                    aFT = deserializer.ReadObject(responseStream);
                }
            }
            catch (Exception ex)
            {
                
            }
            return aFT;

        }
        #endregion
    }
}
