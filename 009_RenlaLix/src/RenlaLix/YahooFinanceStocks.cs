/*
 * Provider for one stock symbol: it builds the cache file name and query URL from the symbol and
 * reads profile fields, trading start and end dates and employee count from the XML file into
 * typed values.
 */
namespace RenlaLix
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using Microsoft.VisualBasic.CompilerServices;

    public class YahooFinanceStocks : IDataProvider3
    {
        /// <summary>
        /// Only these elements are kept; FullTimeEmployees arrives as a long and start and end as
        /// dates parsed from yyyy-MM-dd.
        /// </summary>
        private static Dictionary<string, string> ColumnTypes = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase) { 
            { "CompanyName", "String" }, { "Sector", "String" }, { "Industry", "String" }, { "start", "DateTimeSQL" }, { "end", "DateTimeSQL" }, { "FullTimeEmployees", "Integer" }
         };
        private static string[,] ColumnSynonyms = new string[,] { { "CompanyName", "Company Name" }, { "start", "Trade Start" }, { "end", "Trade End" }, { "start", "TradeStart" }, { "end", "TradeEnd" } };

        /// <summary>
        /// Writes alias-to-column entries, reversing table order, so "Trade Start" and "TradeStart"
        /// both map to "start".
        /// </summary>
        public void GetSynonyms(IDictionary<string, string> synonyms)
        {
            if (synonyms != null)
            {
                int upperBound = ColumnSynonyms.GetLength(0) - 1;
                for (int i = 0; i <= upperBound; i++)
                {
                    synonyms[ColumnSynonyms[i, 1]] = ColumnSynonyms[i, 0];
                }
            }
        }

        public string GetDataKey(IList<string> keys)
        {
            if ((keys == null) || ((keys.Count == 0) || string.IsNullOrEmpty(keys[0])))
            {
                return null;
            }
            // Only the first key is used: "MSFT" gives "MSFT.xml".
            return (keys[0] + ".xml");
        }

        public int GetDataFromFile(IList<string> keys, IDictionary<string, object> values, string fileName)
        {
            // Needs exactly one key; bad arguments give -1.
            if (((keys == null) || ((keys.Count == 0) || (keys.Count > 1))) || ((values == null) || string.IsNullOrEmpty(fileName)))
            {
                return -1;
            }
            XmlHelper.GetXmlValues(fileName, values, ColumnTypes);
            int result = ProviderHelper.CheckFileValues(fileName, values);
            if (result != 1)
            {
                return result;
            }
            // Symbol is set only after the empty check, so it cannot make an empty read look
            // filled.
            values["Symbol"] = keys[0];
            return 0;
        }

        public string GetDataUrl(IList<string> keys)
        {
            if ((keys == null) || ((keys.Count == 0) || string.IsNullOrEmpty(keys[0])))
            {
                return null;
            }
            string format = "http://query.yahooapis.com/v1/public/yql?q=select%20*%20from%20yahoo.finance.stocks%20where%20symbol%20in%20(%22{0}%22)&env=store%3A%2F%2Fdatatables.org%2Falltableswithkeys";
            // Any keys after the first are ignored.
            return string.Format(CultureInfo.InvariantCulture, format, keys[0]);
        }

        public void Initialize(IDictionary<string, object> settings)
        {
        }
    }
}
