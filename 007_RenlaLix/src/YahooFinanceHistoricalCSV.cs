using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Security;
using System.Threading;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace RenlaLix
{
    public class YahooFinanceHistoricalCSV : IDataProvider3
    {
        #region Class data

        static HashSet<string> DeletedDataFiles = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        #region Public fields for column synonyms

        //Pairs of name (first string in pair) and synonyms (following strings).
        private static string[,] ColumnSynonyms =
        {
            { "AverageVolume", "Average Volume" },
            { "AverageVolume", "AvgVolume" },
            { "AverageVolume", "Avg Volume" },
            { "AverageVolume", "AvgVol" },
            { "AverageVolume", "Avg Vol" },

            { "PrevOpen", "Previous Open" },
            { "PrevOpen", "PreviousOpen" },
            { "PrevOpen", "Prev Open" },

            { "PrevHigh", "Previous High" },
            { "PrevHigh", "PreviousHigh" },
            { "PrevHigh", "Prev High" },

            { "PrevLow", "Previous Low" },
            { "PrevLow", "PreviousLow" },
            { "PrevLow", "Prev Low" },

            { "PrevClose", "Previous Close" },
            { "PrevClose", "PreviousClose" },
            { "PrevClose", "Prev Close" },

            { "PrevVolume", "Previous Volume" },
            { "PrevVolume", "PreviousVolume" },
            { "PrevVolume", "Prev Volume" },

            { "PrevDate", "Previous Date" },
            { "PrevDate", "PreviousDate" },
            { "PrevDate", "Prev Date" },

            { "PrevAdjClose", "Previous Adj Close" },
            { "PrevAdjClose", "Previous AdjClose" },
            { "PrevAdjClose", "PreviousAdjClose" },
            { "PrevAdjClose", "Prev Adj Close" },
            { "PrevAdjClose", "Prev AdjClose" },

            { "ChangeInPercent", "Change in Percent" },
            { "ChangeInPercent", "PercentChange" },
            { "ChangeInPercent", "Percent Change" },
            { "ChangeInPercent", "ChangePercent" },
            { "ChangeInPercent", "Change Percent" },
            { "ChangeInPercent", "% Change" },

            { "AdjClose", "Adj Close" },

            { "AdjChange", "Adj Change" },

            { "AdjChangeInPercent", "Adj Change in Percent" },
            { "AdjChangeInPercent", "AdjChange in Percent" },
            { "AdjChangeInPercent", "PercentAdjChange" },
            { "AdjChangeInPercent", "Percent Adj Change" },
            { "AdjChangeInPercent", "Percent AdjChange" },
            { "AdjChangeInPercent", "AdjChangePercent" },
            { "AdjChangeInPercent", "Adj Change Percent" },
            { "AdjChangeInPercent", "AdjChange Percent" },
            { "AdjChangeInPercent", "% Adj Change" },
            { "AdjChangeInPercent", "% AdjChange" }
        };

        #endregion

        #region DataLastDate property

        private static DateTime _DataLastDate;
        private static DateTime DataLastDate
        {
            get { return _DataLastDate; }
            set {_DataLastDate = value; }
        }

        #endregion

        #region DataFirstDate property

        private static DateTime _DataFirstDate;
        private static DateTime DataFirstDate
        {
            get { return _DataFirstDate; }
            set {_DataFirstDate = value; }
        }

        #endregion

        #region GetLastTradeDate method

        private static DateTime GetLastTradeDate(DateTime dt)
        {
            switch (dt.DayOfWeek)
            {
                case DayOfWeek.Sunday:
                    return dt.AddDays(-2);

                case DayOfWeek.Monday:
                    return dt.AddDays(-3);

                default:
                    return dt.AddDays(-1);
            }
        }

        #endregion

        #region GetTradeDate method

        private static DateTime GetTradeDate(IList<string> keys)
        {
            var dt = DateTime.MinValue;

            double value = 0;

            //If no trade date is supplied, the RTD function must have been
            //called by the PROCESS function, requesting the twofer.

            if (keys.Count == 1 || String.IsNullOrEmpty(keys[1]) || 
                String.Compare(keys[1], "0", StringComparison.Ordinal) == 0)
            {
                dt = GetLastTradeDate(DateAndTime.Now);
            }
            else if (!DateTime.TryParseExact(keys[1], "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, out dt))
            {
                //The trade date is not in date format. Check if it is a number
                //of days.

                if (Double.TryParse(keys[1], NumberStyles.Float,
                                    CultureInfo.InvariantCulture, out value))
                {
                    if (value < 10000)
                    { 
                        //If less than 10,000, assume that it is a count of trading days
                        //and convert it to calendar days (5 trading days per week).

                        value = value / 5 * 7;
                        if (value <= 365)
                        { 
                            //Fetch at least 1 full year of data.

                            dt = DateAndTime.Now.AddDays(-365);
                        }
                        else if (value < 730)
                        { 
                            //Between a year and 2 years, offset 366 days.

                            dt = DateAndTime.Now.AddDays(-366);
                        }
                        else
                        {
                            //Fetch one day more than the calendar days asked for.
                            
                            dt = DateAndTime.Now.AddDays(0 - value - 1);
                        }
                    }
                    else
                    {
                        dt = DateTime.FromOADate(value);
                        keys[1] = dt.ToString("yyyy-MM-dd",
                                              CultureInfo.InvariantCulture);
                    }
                }
                else
                {
                    dt = GetLastTradeDate(DateAndTime.Now.AddDays(-1));
                    keys[1] = dt.ToString("yyyy-MM-dd",
                                          CultureInfo.InvariantCulture);
                }
            }

            return dt;
        }

        #endregion

        #endregion

        #region Initializations

        static YahooFinanceHistoricalCSV()
        {
            DataLastDate = GetLastTradeDate(DateAndTime.Now.AddDays(-1));
            DataFirstDate = GetLastTradeDate(DateAndTime.Now.AddDays(-7));
        }

        #endregion

        #region IDataProvider3: GetSynonyms, GetDataKey, GetDataUrl, GetDataFromFile, Initialize methods

        ////FirstDates is the intended date of the first day for which there is no data (the day afterthe last
        ////day for which there is data). It is used to find the blank spaces in the middle of the data,
        ////caused by lag in updating the database on the Yahoo site.

        private static Dictionary<string, DateTime> FirstDates =
                new Dictionary<string, DateTime>(StringComparer.OrdinalIgnoreCase);

        #region GetSynonyms method

        public void GetSynonyms(IDictionary<string, string> synonyms)
        {
            if (synonyms != null)
            {
                //Go through the 2 dimensional array adding mapping of canonical (rows) names with
                //their synonyms (columns).

                for (int i = 0; i <= ColumnSynonyms.GetLength(0) - 1; i++)
                {
                    synonyms[ColumnSynonyms[i, 1]] = ColumnSynonyms[i, 0];
                }
            }
        }

        #endregion

        #region GetDataKey method

        public string GetDataKey(IList<string> keys)
        {
            string dataKey;

            if (keys == null || keys.Count == 0 || String.IsNullOrEmpty(keys[0]))
            {
                dataKey = null;
            }
            else if (keys.Count > 1 && String.Equals(keys[1], "TradingDay"))
            {
                dataKey = keys[0] + "-TradingDays.csv";
            }
            else
            {
                DateTime dt = GetTradeDate(keys);

                //Use latest date in requests for the data server to fetch.

                if (DateTime.Compare(DataLastDate, dt) < 0 && keys.Count > 1)
                {
                    DataLastDate = dt;
                }

                //Extend data fetch back at least five days from the oldest date in
                //any of the requests.

                if (DateTime.Compare(DataFirstDate, dt.AddDays(-5)) > 0)
                {
                    DataFirstDate = dt.AddDays(-5);
                }

                dataKey = keys[0] + ".csv";
            }

            return dataKey;
        }

        #endregion

        #region GetDataUrl method

        //First, GetDataKey is called by RTD. If there is no file, GetDataUrl is called.
        //One call is made for each ticker. If there are two date queries for each ticker, the
        //first call to GetDataUrl is for the latest date, and DataLastDate is the latest date.

        public string GetDataUrl(IList<string> keys)
        {
            string dataUrl;

            if (keys == null || keys.Count == 0 || String.IsNullOrEmpty(keys[0]))
            {
                dataUrl = null;
            }
            else
            {
                if (keys.Count > 1 && String.Equals(keys[1], "TradingDay"))
                {
                    dataUrl = "http://ichart.finance.yahoo.com/table.csv?s=" + keys[0] + "&ignore=.csv";
                }
                else
                {
                    //Fetch data from the earliest date among the queries for all
                    //historical tickers to the latest date among the queries
                    //(typically the last trading day).

                    dataUrl = "http://ichart.finance.yahoo.com/table.csv?s=" + keys[0] +
                              "&d=" + (DataLastDate.Month - 1).ToString("D", CultureInfo.InvariantCulture) +
                              "&e=" + DataLastDate.Day.ToString("D", CultureInfo.InvariantCulture) +
                              "&f=" + DataLastDate.Year.ToString("D", CultureInfo.InvariantCulture) +
                              "&g=d&a=" + (DataFirstDate.Month - 1).ToString("D", CultureInfo.InvariantCulture) +
                              "&b=" + DataFirstDate.Day.ToString("D", CultureInfo.InvariantCulture) +
                              "&c=" + DataFirstDate.Year.ToString("D", CultureInfo.InvariantCulture) + "&ignore=.csv";

                    //Indicate that the intent date of the first day for which there is no data
                    //is the earliest date among the queries.

                    FirstDates[keys[0]] = DataFirstDate;
                }
            }

            return dataUrl;
        }

        #endregion

        #region GetDataFromFile method

        public int GetDataFromFile(IList<string> keys, IDictionary<string, object> values, string fileName)
        {
            int result;

            if (keys == null || keys.Count == 0 || values == null || String.IsNullOrEmpty(fileName))
            {
                result = -1;
            }
            else
            {
                string text = GetFileText(fileName);
                string dateString;

                if (String.IsNullOrEmpty(text))
                {
                    result = -10;
                }
                else if (keys.Count > 1 && String.Equals(keys[1], "TradingDay", StringComparison.OrdinalIgnoreCase))
                {
                    //Get the trading dates in a Date history query result.
                    result = GetTradingDates(text, values);
                }
                else if (keys.Count == 2 && String.Compare(keys[1], "0", StringComparison.Ordinal) > 0 && keys[1].Length < 5)
                {
                    //Get a set of cumulative average volumes ending at a period of trading
                    //days in the past.
                    result = GetAggregates(text, keys, values);
                }
                else
                {
                    //Fetch and add a batch of predetermined statistics for one or two
                    //dates.
                    values["Symbol"] = keys[0];

                    if (keys.Count == 1 || String.IsNullOrEmpty(keys[1]) ||
                        String.Compare(keys[1], "0", StringComparison.Ordinal) == 0)
                    {
                        //There is no requested date, use the last trading date.
                        dateString = GetLastDateFromCSV(text);
                        if (String.IsNullOrEmpty(dateString))
                        {
                            return -1;
                        }
                    }
                    else
                    {
                        dateString = keys[1];
                    }

                    //Get the last two lines for the requested date, if available.

                    string line1 = null, line2 = null;
                    GetDataLines(text, dateString, out line1, out line2);

                    if (String.IsNullOrEmpty(line1))
                    {
                        string firstDate = GetFirstDateFromCSV(text);
                        string lastDate = GetLastDateFromCSV(text);

                        //Remove the file unless first and last trading dates were successfully
                        //fetched, then return a fault.

                        if (String.IsNullOrEmpty(firstDate))
                        {
                            if (!DeletedDataFiles.Contains(fileName))
                            {
                                try
                                {
                                    DeletedDataFiles.Add(fileName);
                                    File.Delete(fileName);
                                }
                                catch
                                {
                                }

                                result = -10;
                            }
                            else
                            {
                                result = -1;
                            }
                        }
                        else if (String.Compare(keys[1], firstDate, StringComparison.Ordinal) < 0)
                        {
                            DateTime intendedFirstDate;
                            if (FirstDates.TryGetValue(keys[0], out intendedFirstDate) && 
                                String.Compare(keys[1], intendedFirstDate.ToString("yyyy-MM-dd",
                                                CultureInfo.InvariantCulture), StringComparison.Ordinal) > 0)
                            {
                                //All dates prior to the first date in the file are considered
                                //non-trading days.

                                values["Date"] = GetDateTime(keys[1]);
                                result = 0;
                            }
                            else
                            {
                                result = -10;
                            }
                        }
                        else if (String.Compare(keys[1], lastDate, StringComparison.Ordinal) <= 0)
                        {
                            //Not found within the file, but obviously a holiday date
                            //within the file. The date may be in the future (such as
                            //the coming Thanksgiving), or a non-trading day in the
                            //past.

                            values["rtd_StaticValues"] = 1;
                            result = 0;
                        }
                        else if (String.Compare(keys[1], DataLastDate.ToString("yyyy-MM-dd",
                                    CultureInfo.InvariantCulture), StringComparison.Ordinal) > 0)
                        {
                            values["rtd_StaticValues"] = 1;
                            result = 0;
                        }
                        else
                        {
                            //The date may be in the file, but there is no data for the 
                            //date - Yahoo database needs to be updated.
                            result = -10;
                        }
                    }
                    else
                    {
                        DeletedDataFiles.Remove(fileName);
                        AddKnownValues(values, line1, line2);
                        result = values.Count >= 5 ? 0 : -1;
                    }
                }
            }

            return result;
        }

        #endregion

        #region Initialize method

        public void Initialize(IDictionary<string, object> settings)
        {
        }

        #endregion

        #endregion

        #region Private methods

        #region AddKnownValues method

        private static void AddKnownValues(IDictionary<string, object> values, string line1, string line2)
        {
            //Most recent data line.

            string[] data = line1.Split(',');
            if (data.Length >= 7)
            {
                //Figure out Date, Open, High, Low, Close, Volume,
                //and AdjClose.

                values["Date"] = GetDateTime(data[0]);
                values["Open"] = GetDouble(data[1]);
                values["High"] = GetDouble(data[2]);
                values["Low"] = GetDouble(data[3]);
                object close = GetDouble(data[4]);
                values["Close"] = close;
                values["Volume"] = GetDouble(data[5]);
                object adjClose = GetDouble(data[6]);
                values["AdjClose"] = adjClose;

                if (!String.IsNullOrEmpty(line2))
                {
                    //Previous data line.

                    data = line2.Split(',');
                    if (data.Length >= 7)
                    {
                        //Fetch data from the previous trading day, but only if there are actual data.
                        //Figure out PrevDate, PrevOpen, PrevHigh, PrevLow, PrevClose, PrevVolume,
                        //PrevAdjClose, Change, ChangeInPercent, AdjChange, and
                        //AdjChangeInPercent.

                        values["PrevDate"] = GetDateTime(data[0]);
                        values["PrevOpen"] = GetDouble(data[1]);
                        values["PrevHigh"] = GetDouble(data[2]);
                        values["PrevLow"] = GetDouble(data[3]);
                        object prevClose = GetDouble(data[4]);
                        values["PrevClose"] = prevClose;
                        values["PrevVolume"] = GetDouble(data[5]);
                        object prevAdjClose = GetDouble(data[6]);
                        values["PrevAdjClose"] = prevAdjClose;

                        //Calculate change and change in percent.

                        if (close != null && close is double && prevClose != null && prevClose is double && Conversions.ToDouble(prevClose) != 0)
                        {
                            values["Change"] = Conversions.ToDouble(close) - Conversions.ToDouble(prevClose);
                            values["ChangeInPercent"] = Conversions.ToDouble(close) / Conversions.ToDouble(prevClose) - 1;
                        }

                        //Calculate adjusted change and adjusted change in percent.

                        if (adjClose != null && adjClose is double && prevAdjClose != null && prevAdjClose is double && Conversions.ToDouble(prevAdjClose) != 0)
                        {
                            values["AdjChange"] = Conversions.ToDouble(adjClose) - Conversions.ToDouble(prevAdjClose);
                            values["AdjChangeInPercent"] = Conversions.ToDouble(adjClose) / Conversions.ToDouble(prevAdjClose) - 1;
                        }
                    }
                }
            }
        }

        #endregion

        #region GetFileText local function

        //Reads the whole text of the file, trying up to three times. Returns null
        //if the file cannot be read.

        private static string GetFileText(string fileName)
        {
            if (String.IsNullOrEmpty(fileName))
            {
                return null;
            }

            for (int i = 0; i <= 2; i++)
            {
                try
                {
                    return File.ReadAllText(fileName);
                }
                catch (FileNotFoundException ex)
                {
                    ProjectData.SetProjectError(ex);
                    ProjectData.ClearProjectError();
                }
                catch (DirectoryNotFoundException ex)
                {
                    ProjectData.SetProjectError(ex);
                    ProjectData.ClearProjectError();
                }
                catch (NotSupportedException ex)
                {
                    ProjectData.SetProjectError(ex);
                    ProjectData.ClearProjectError();
                }
                catch (UnauthorizedAccessException ex)
                {
                    ProjectData.SetProjectError(ex);
                    ProjectData.ClearProjectError();
                }
                catch (SecurityException ex)
                {
                    ProjectData.SetProjectError(ex);
                    ProjectData.ClearProjectError();
                }
                catch (IOException ex)
                {
                    // File content cannot be read for some reason, assume that the file
                    // probably was being written by another process. Wait one tenth of a
                    // second, try again (up to three times), and mostly likely the completed
                    // file will be read on a subsequent try.

                    ProjectData.SetProjectError(ex);
                    Thread.Sleep(100);
                    ProjectData.ClearProjectError();
                }
            }

            return null;
        }

        #endregion

        #region GetAggregates local function

        private static int GetAggregates(string text, IList<string> keys, IDictionary<string, object> values)
        {
            int count;

            //If the count of days is not an integer, return an error.

            if (!Int32.TryParse(keys[1], NumberStyles.Integer, CultureInfo.InvariantCulture, out count))
            {
                return -1;
            }

            int last = text.Length - 11; // 10 character date and delimiting characters
            int start = text.IndexOf('\n');

            int days = 0;
            long totVolume = 0;
            int lineStart = start;

            while (start >= 0 && start < last)
            {
                lineStart = start;
                totVolume += GetVolume(text, start);
                days++;

                if (days == count)
                {
                    break;
                }

                start = text.IndexOf('\n', start + 1);
            }

            if (days == 0)
            {
                return -1;
            }

            DateTime lastDate = Conversions.ToDate(GetDateTime(text.Substring(lineStart + 1, 10)));

            values["Date"] = lastDate;
            values["Day"] = days;

            if (days < count)
            {
                //If the file holds fewer days than requested and its oldest date is before
                //the intended first date, there is no more data to get.

                DateTime intendedFirstDate;
                if (FirstDates.TryGetValue(keys[0], out intendedFirstDate) && DateTime.Compare(lastDate, intendedFirstDate) < 0)
                {
                    return 0;
                }

                return -10;
            }

            values["AverageVolume"] = (double)totVolume / days;
            return 0;
        }

        #endregion

        #region GetVolume local function

        private static long GetVolume(string text, int start)
        {
            //Find the 5th comma in a line, starting at the 'start' character position.

            int pos1 = start;

            for (int i = 0; i <= 4; i++)
            {
                pos1 = text.IndexOf(',', pos1 + 1);
            }

            //Find the 6th comma in the line.

            int pos2 = text.IndexOf(',', pos1 + 1);

            //If the two commas are in the same position, there was no volume - return zero.

            if (pos2 == pos1 + 1)
            {
                return 0;
            }

            //Parse and return the volume field.

            long value;
            if (Int64.TryParse(text.Substring(pos1 + 1, pos2 - pos1 - 1), NumberStyles.Integer, CultureInfo.InvariantCulture, out value))
            {
                return value;
            }

            //Volume field was not an integer - that should not happen. Return -1.

            return -1;
        }

        #endregion

        #region GetTradingDates local function

        private static int GetTradingDates(string text, IDictionary<string, object> values)
        {
            int last = text.Length - 11;
            int start = text.IndexOf('\n');

            int days = 0;

            while (start >= 0 && start < last)
            {
                days++;

                values[days.ToString("D", CultureInfo.InvariantCulture)] = GetDateTime(text.Substring(start + 1, 10));

                start = text.IndexOf('\n', start + 1);
            }

            return values.Count == 0 ? -1 : 0;
        }

        #endregion

        #region GetFirstDateFromCSV local function

        private static string GetFirstDateFromCSV(string text)
        {
            int pos = text.LastIndexOf('\n');
            if (pos < 0)
            {
                return null;
            }

            //There must be another \n ahead of the final \n in the text string,
            //or this is the file with only column headings. Subtract one from position
            //as start index for the search.

            pos = text.LastIndexOf('\n', pos - 1);
            if (pos < 0)
            {
                return null;
            }

            //Find the first comma in the string. Start two characters ahead of
            //the \n that starts the line.

            int pos1 = text.IndexOf(',', pos + 2);
            if (pos1 < 0)
            {
                return null;
            }

            //Extract the string between the \n that starts the line and the comma.

            return text.Substring(pos + 1, pos1 - pos - 1);
        }

        #endregion

        #region GetLastDateFromCSV local function

        //Finds the first \n and the first comma after it, then returns the text between them. 
        //Note that the last characters in the Comma Separated Variables is \n. Hence,
        //there is no need to search for the last \n in text before doing the first.

        private static string GetLastDateFromCSV(string text)
        {

            int pos = text.IndexOf('\n');
            if (pos < 0 || pos + 2 > text.Length)
            {
                return null;
            }

            //Start two characters ahead of the \n that starts the line.

            int pos1 = text.IndexOf(',', pos + 2);
            if (pos1 < 0)
            {
                return null;
            }

            return text.Substring(pos + 1, pos1 - pos - 1);
        }

        #endregion

        #region GetDataLines local function

        private static void GetDataLines(string text, string dateString, out string line1, out string line2)
        {
            line1 = null;
            line2 = null;

            int pos = text.IndexOf("\n" + dateString + ",", StringComparison.Ordinal);
            if (pos >= 0)
            {
                int pos1 = text.IndexOf('\n', pos + 1);
                if (pos1 < 0)
                {
                    pos1 = text.Length + 1;
                }

                line1 = text.Substring(pos + 1, pos1 - pos - 1);

                //Take a look at the next line, and if its beginning is within the bounds
                //of the text string, fetch the string.

                if (pos1 + 1 < text.Length)
                {
                    int pos2 = text.IndexOf('\n', pos1 + 1);
                    if (pos2 < 0)
                    {
                        pos2 = text.Length + 1;
                    }

                    line2 = text.Substring(pos1 + 1, pos2 - pos1 - 1);
                }
            }
        }

        #endregion

        #region GetDouble local function

        private static object GetDouble(string value)
        {
            double d;
            if (Double.TryParse(value, NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, out d))
            {
                return d;
            }

            return null;
        }

        #endregion

        #region GetInteger local function

        private static object GetInteger(string value)
        {
            int i;

            if (Int32.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out i))
            {
                return i;
            }

            return null;
        }

        #endregion

        #region GetDateTime local function

        private static object GetDateTime(string value)
        {
            DateTime dt;

            if (DateTime.TryParseExact(value, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, out dt))
            {
                return dt;
            }
            
            return null;
        }

        #endregion

        #endregion
    }
}
