/*
 * Supplies stock quotes for one ticker symbol through the IDataProvider3 members. GetDataUrl and
 * GetDataKey both take the first key: one builds a query on the yahoo.finance.quotes table of the
 * Yahoo query service, the other the matching file name. GetDataFromFile parses such a file
 * through XmlHelper.GetXmlValues using the column type table, lets ProviderHelper.CheckFileValues
 * decide what an empty result means, and then derives extra entries in AddKnownValues. GetSynonyms
 * exposes alternative column names so callers can look values up under other spellings. The class
 * keeps no instance state; both tables are static and read-only in use.
 */
using System;
using System.Collections.Generic;

using Microsoft.VisualBasic.CompilerServices;


namespace RenlaLix
{
    /// <summary>
    /// Yahoo Finance Quotes reads stock information from Yahoo Finance.
    /// </summary>
    public class YahooFinanceQuotes : IDataProvider3
    {
        /// <summary>
        /// Type name for each column, passed to XmlHelper.GetXmlValues; the comparer ignores case,
        /// so a lookup for "ChangeInPercent" also finds the "ChangeinPercent" entry.
        /// </summary>
        private static Dictionary<string, string> ColumnTypes = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            {"DividendPayDate", "DateTime"},
            {"ExDividendDate", "DateTime"},
            {"MarketCapitalization", "String"},
            {"Name", "String"},
            {"StockExchange", "String"},
            {"Symbol", "String"},
            {"Commission", "String"},
            {"DaysRange", "String"},
            {"DaysRangeRealtime", "String"},
            {"EBITDA", "String"},
            {"MarketCapRealtime", "String"},
            {"Notes", "String"},
            {"YearRange", "String"},
            {"Volume", "Integer"},
            {"AverageDailyVolume", "Integer"},
            {"Ask", "Double"},
            {"AskRealtime", "Double"},
            {"Bid", "Double"},
            {"BidRealtime", "Double"},
            {"BookValue", "Double"},
            {"Change", "Double"},
            {"ChangeFromFiftydayMovingAverage", "Double"},
            {"ChangeFromTwoHundreddayMovingAverage", "Double"},
            {"ChangeFromYearHigh", "Double"},
            {"ChangeFromYearLow", "Double"},
            {"ChangeRealtime", "Double"},
            {"DaysHigh", "Double"},
            {"DaysLow", "Double"},
            {"DividendYield", "Percent"},
            {"DividendShare", "Double"},
            {"EarningsShare", "Double"},
            {"EPSEstimateCurrentYear", "Double"},
            {"EPSEstimateNextQuarter", "Double"},
            {"EPSEstimateNextYear", "Double"},
            {"FiftydayMovingAverage", "Double"},
            {"LastTradePriceOnly", "Double"},
            {"OneyrTargetPrice", "Double"},
            {"Open", "Double"},
            {"PEGRatio", "Double"},
            {"PERatio", "Double"},
            {"PERatioRealtime", "Double"},
            {"PreviousClose", "Double"},
            {"PriceBook", "Double"},
            {"PriceEPSEstimateCurrentYear", "Double"},
            {"PriceEPSEstimateNextYear", "Double"},
            {"PriceSales", "Double"},
            {"ShortRatio", "Double"},
            {"TwoHundreddayMovingAverage", "Double"},
            {"YearHigh", "Double"},
            {"YearLow", "Double"},
            {"ChangeinPercent", "Percent"},
            {"PercebtChangeFromYearHigh", "Percent"},
            {"PercentChange", "Percent"},
            {"PercentChangeFromFiftydayMovingAverage", "Percent"},
            {"PercentChangeFromTwoHundreddayMovingAverage", "Percent"},
            {"PercentChangeFromYearLow", "Percent"},
            {"LastTradeDate", "DateTime"},
            {"TradeDate", "DateTime"},
            {"LastTradeTime", "TimeSpan"},
        };

        /// <summary>
        /// Each row is {column name, alternative name}; one column can have several alternatives,
        /// such as "PE", "P/E" and "TrailingPE" for PERatio.
        /// </summary>
        private static string[,] ColumnSynonyms = new string [,]
        {
        	{"LastTradeDateTime", "Last Trade DateTime"},
            {"LastTradeDate", "Last Trade Date"},
            {"LastTradeTime", "Last Trade Time"},
            {"LastTradePriceOnly", "Last"},
            {"DaysHigh", "High"},
            {"DaysLow", "Low"},
            {"DaysRange", "Days Range"},
            {"ChangeInPercent", "Change In Percent"},
            {"ChangeInPercent", "PercentChange"},
            {"ChangeInPercent", "Percent Change"},
            {"PreviousClose", "Previous Close"},
            {"PreviousClose", "Prev Close"},
            {"PreviousClose", "PrevClose"},
            {"YearHigh", "52-Week High"},
            {"YearLow", "52-Week Low"},
            {"YearRange", "52-Week Range"},
            {"YearHigh", "52WeekHigh"},
            {"YearLow", "52WeekLow"},
            {"YearRange", "52WeekRange"},
            {"ChangeFromYearHigh", "Change from 52-Week High"},
            {"ChangeFromYearLow", "Change from 52-Week Low"},
            {"ChangeFromYearHigh", "ChangeFrom52WeekHigh"},
            {"ChangeFromYearLow", "ChangeFrom52WeekLow"},
            {"PercentChangeFromYearHigh", "% Change from 52-Week High"},
            {"PercentChangeFromYearLow", "% Change from 52-Week Low"},
            {"PercentChangeFromYearHigh", "%ChangeFrom52WeekHigh"},
            {"PercentChangeFromYearLow", "%ChangeFrom52WeekLow"},
            {"PercentChangeFromYearHigh", "PercentChangeFrom52WeekHigh"},
            {"PercentChangeFromYearLow", "PercentChangeFrom52WeekLow"},
            {"FiftydayMovingAverage", "50-Day Moving Average"},
            {"TwoHundredDayMovingAverage", "200-Day Moving Average"},
            {"FiftydayMovingAverage", "50DayMovingAverage"},
            {"TwoHundredDayMovingAverage", "200DayMovingAverage"},
            {"FiftydayMovingAverage", "MA50"},
            {"TwoHundredDayMovingAverage", "MA200"},
            {"ChangeFromFiftyDayMovingAverage", "Change from 50-Day Moving Average"},
            {"ChangeFromFiftyDayMovingAverage", "ChangeFrom50DayMovingAverage"},
            {"ChangeFromFiftyDayMovingAverage", "ChangeFromMA50"},
            {"ChangeFromTwoHundredDayMovingAverage", "Change from 200-Day Moving Average"},
            {"ChangeFromTwoHundredDayMovingAverage", "ChangeFrom200DayMovingAverage"},
            {"ChangeFromTwoHundredDayMovingAverage", "ChangeFromMA200"},
            {"PercentChangeFromFiftyDayMovingAverage", "% Change from 50-Day Moving Average"},
            {"PercentChangeFromFiftyDayMovingAverage", "%ChangeFrom50DayMovingAverage"},
            {"PercentChangeFromFiftyDayMovingAverage", "PercentChangeFrom50DayMovingAverage"},
            {"PercentChangeFromFiftyDayMovingAverage", "PercentChangeFromMA50"},
            {"PercentChangeFromTwoHundredDayMovingAverage", "% Change from 200-Day Moving Average"},
            {"PercentChangeFromTwoHundredDayMovingAverage", "%ChangeFrom200DayMovingAverage"},
            {"PercentChangeFromTwoHundredDayMovingAverage", "PercentChangeFrom200DayMovingAverage"},
            {"PercentChangeFromTwoHundredDayMovingAverage", "PercentChangeFromMA200"},
            {"AverageDailyVolume", "Average Daily Volume"},
            {"AverageDailyVolume", "Avg Vol (3 month)"},
            {"MarketCapitalization", "Market Cap"},
            {"MarketCapitalization", "MarketCap"},
            {"EarningsShare", "EPS"},
            {"EarningsShare", "Diluted EPS"},
            {"EarningsShare", "DilutedEPS"},
            {"PERatio", "PE"},
            {"PERatio", "P/E"},
            {"PERatio", "PE Ratio"},
            {"PERatio", "Trailing P/E"},
            {"PERatio", "TrailingPE"},
            {"PEGRatio", "PEG Ratio"},
            {"PEGRatio", "PEG"},
            {"PriceSales", "Price/Sales"},
            {"PriceSales", "P/S"},
            {"PriceSales", "PS"},
            {"PriceBook", "Price/Book"},
            {"BookValue", "Book Value"},
            {"BookValue", "Book Value Per Share"},
            {"BookValue", "BookValuePerShare"},
            {"OneyrTargetPrice", "OneYearTargetPrice"},
            {"OneyrTargetPrice", "One Year Target Price"},
            {"EPSEstimateCurrentYear", "EPS Estimate Current Year"},
            {"EPSEstimateNextQuarter", "EPS Estimate Next Quarter"},
            {"EPSEstimateNextYear", "EPS Estimate Next Year"},
            {"EPSEstimateCurrentYear", "EPSEstCurrentYear"},
            {"EPSEstimateNextQuarter", "EPSEstNextQuarter"},
            {"EPSEstimateNextYear", "EPSEstNextYear"},
            {"PriceEPSEstimateCurrentYear", "P/E Estimate Current Year"},
            {"PriceEPSEstimateNextYear", "P/E Estimate Next Year"},
            {"PriceEPSEstimateCurrentYear", "PEEstimateCurrentYear"},
            {"PriceEPSEstimateNextYear", "PEEstimateNextYear"},
            {"PriceEPSEstimateCurrentYear", "PriceEPSEstCurrentYear"},
            {"PriceEPSEstimateNextYear", "PriceEPSEstNextYear"},
            {"ShortRatio", "Short Ratio"},
            {"DividendPayDate", "Dividend Pay Date"},
            {"DividendPayDate", "Dividend Date"},
            {"DividendPayDate", "DividendPayDate2"},
            {"ExDividendDate", "Ex-Dividend Date"},
            {"ExDividendDate", "ExDividendDate2"},
            {"DividendShare", "Forward Annual Dividend Rate"},
            {"DividendYield", "Forward Annual Dividend Yield"},
            {"Name", "CompanyName"},
            {"Name", "Company Name"},
            {"StockExchange", "Stock Exchange"},
        };

        /// <summary>
        /// Nothing needs setting up; the constructor and Initialize leave all behaviour to the
        /// static tables.
        /// </summary>
        public YahooFinanceQuotes()
        {
        }

        public void Initialize(IDictionary<string, object> settings)
        {
        }

        /// <summary>
        /// Fills the caller's dictionary with alternative name → column name, so "MA50" maps to
        /// "FiftydayMovingAverage"; existing entries with the same key are overwritten, and if an
        /// alternative were listed twice the later row would win.
        /// </summary>
        public void GetSynonyms(IDictionary<string, string> synonyms)
        {
            for (int i = 0; i <= ColumnSynonyms.GetLength(0) - 1; i += 1)
                synonyms[ColumnSynonyms[i, 1]] = ColumnSynonyms[i, 0];
        }

        /// <summary>
        /// Only the first key is used: "MSFT" gives "MSFT.xml"; null is returned when there is no
        /// usable first key.
        /// </summary>
        public string GetDataKey(IList<string> keys)
        {
            if (keys == null || keys.Count == 0 || string.IsNullOrEmpty(keys[0]))
                return null;

            return keys[0] + ".xml";
        }

        public string GetDataUrl(IList<string> keys)
        {
            if (keys == null || keys.Count == 0 || string.IsNullOrEmpty(keys[0]))
                return null;

            // Query text that selects every column from the quotes table for the one symbol placed
            // in the {0} slot inside a double-quoted literal.
            var urlFormat = "http://query.yahooapis.com/v1/public/yql?q=select%20*%20from%20yahoo.finance.quotes%20where%20symbol%20in%20%28%22{0}%22%29&diagnostics=false&env=store%3A%2F%2Fdatatables.org%2Falltableswithkeys";
            // Double quotes are removed first so the symbol cannot end the quoted literal early,
            // then the symbol is escaped for the URL; invariant culture keeps the formatting
            // independent of locale.
            return string.Format(System.Globalization.CultureInfo.InvariantCulture, urlFormat, Uri.EscapeDataString(keys[0].Replace("\"", "")));
        }

        /// <summary>
        /// Returns -1 for missing or bad arguments, including more than one key; otherwise -10 or 0
        /// as passed back from CheckFileValues, or 0 after the values were read and extended.
        /// </summary>
        public int GetDataFromFile(IList<string> keys, IDictionary<string, object> values, string fileName)
        {
            if (keys == null || keys.Count == 0 || keys.Count > 1 || values == null || string.IsNullOrEmpty(fileName))
                return -1;

            // Fills values from the file, with each column typed according to ColumnTypes.
            XmlHelper.GetXmlValues(fileName, values, ColumnTypes);

            // When parsing yielded nothing, the file is deleted the first time and kept with a
            // marker value the next time; any result other than 1 is returned unchanged.
            var r = ProviderHelper.CheckFileValues(fileName, values);
            if (r != 1)
                return r;

            // Runs only after values were found, so the derived entries are built from parsed
            // data.
            AddKnownValues(values);
            return 0;
        }

        /// <summary>
        /// Adds LastTradeDateTime, moves the PercebtChangeFromYearHigh value to
        /// PercentChangeFromYearHigh, and removes dividend date keys whose value is null.
        /// </summary>
        private static void AddKnownValues(IDictionary<string, object> values)
        {
            object dt = null, tm = null;

            // The combined time is built only when both keys exist and the date parsed as a
            // DateTime; otherwise LastTradeDateTime is not set.
            if (values.TryGetValue("LastTradeDate", out dt) && values.TryGetValue("LastTradeTime", out tm) && dt is DateTime)
            {
                // A time parsed as a DateTime contributes only its time of day, and a TimeSpan is
                // added as is, so a midnight date plus 14:30 gives that date at 14:30.
                if (tm is DateTime)
                    values["LastTradeDateTime"] = Conversions.ToDate(dt).Add(Conversions.ToDate(tm).TimeOfDay);
                else if (values["LastTradeTime"] is TimeSpan)
                    values["LastTradeDateTime"] = Conversions.ToDate(dt).Add(tm == null ? default(TimeSpan) : (TimeSpan)tm);
            }

            object tmp = null;
            // The value is moved to PercentChangeFromYearHigh, the name the synonym table uses,
            // and the old key is removed so only one copy remains.
            if (values.TryGetValue("PercebtChangeFromYearHigh", out tmp))
            {
                values.Remove("PercebtChangeFromYearHigh");
                values["PercentChangeFromYearHigh"] = tmp;
            }

            // A date column with no value is dropped, so the key is absent rather than present
            // with null.
            if (values.TryGetValue("ExDividendDate", out tmp) && tmp == null)
                values.Remove("ExDividendDate");

            if (values.TryGetValue("DividendPayDate", out tmp) && tmp == null)
                values.Remove("DividendPayDate");
        }
    }
}
