/*
 * Parses historical price CSV text into a caller-supplied dictionary, and builds the cache file
 * name and download URL for a symbol. Rows start with a d-MMM-yy date followed by open, high, low,
 * close and volume, and are read newest first: the first row after the header gives the latest
 * date, and the row after a date's row is treated as the prior one. GetDataKey rewrites keys[1] in
 * place, so the date or count that GetDataFromFile later reads can differ from what the caller
 * passed. GetDataFromFile reads the file with retries, then branches on keys[1]: a trading-day
 * listing, a volume average over N rows, or one date's row plus the row after it. A file that
 * yields no usable row is deleted once, and the static set of such names is shared by every
 * instance.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Security;
using System.Threading;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace RenlaLix {
    public class GoogleFinanceHistoricalCSV : IDataProvider3 {

        /// <summary>
        /// Names of files deleted after no usable row was found, compared case-insensitively. A
        /// second failure on a listed name returns -1 instead of deleting again, and a successful
        /// row lookup removes the name.
        /// </summary>
        private static HashSet<string> DeletedDataFiles = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Each row pairs a canonical column name (first) with an alternate header spelling
        /// (second). Adjusted-close and adjusted-change spellings map onto Close, PrevClose, Change
        /// and ChangeInPercent.
        /// </summary>
        private static string[,] ColumnSynonyms = new string[,] {
                                                      {"AverageVolume", "Average Volume"},
                                                      {"AverageVolume", "AvgVolume"},
                                                      {"AverageVolume", "Avg Volume"},
                                                      {"AverageVolume", "AvgVol"},
                                                      {"AverageVolume", "Avg Vol"},
                                                      {"Close", "Adj Close"},
                                                      {"Close", "AdjClose"},
                                                      {"PrevOpen", "Previous Open"},
                                                      {"PrevOpen", "PreviousOpen"},
                                                      {"PrevOpen", "Prev Open"},
                                                      {"PrevHigh", "Previous High"},
                                                      {"PrevHigh", "PreviousHigh"},
                                                      {"PrevHigh", "Prev High"},
                                                      {"PrevLow", "Previous Low"},
                                                      {"PrevLow", "PreviousLow"},
                                                      {"PrevLow", "Prev Low"},
                                                      {"PrevClose", "Previous Close"},
                                                      {"PrevClose", "PreviousClose"},
                                                      {"PrevClose", "Prev Close"},
                                                      {"PrevVolume", "Previous Volume"},
                                                      {"PrevVolume", "PreviousVolume"},
                                                      {"PrevVolume", "Prev Volume"},
                                                      {"PrevDate", "Previous Date"},
                                                      {"PrevDate", "PreviousDate"},
                                                      {"PrevDate", "Prev Date"},
                                                      {"PrevClose", "Previous Adj Close"},
                                                      {"PrevClose", "Previous AdjClose"},
                                                      {"PrevClose", "PreviousAdjClose"},
                                                      {"PrevClose", "Prev Adj Close"},
                                                      {"PrevClose", "Prev AdjClose"},
                                                      {"PrevClose", "PrevAdjClose"},
                                                      {"Change", "Adj Change"},
                                                      {"Change", "AdjChange"},
                                                      {"ChangeInPercent", "Change in Percent"},
                                                      {"ChangeInPercent", "PercentChange"},
                                                      {"ChangeInPercent", "Percent Change"},
                                                      {"ChangeInPercent", "ChangePercent"},
                                                      {"ChangeInPercent", "Change Percent"},
                                                      {"ChangeInPercent", "% Change"},
                                                      {"ChangeInPercent", "Adj Change in Percent"},
                                                      {"ChangeInPercent", "AdjChange in Percent"},
                                                      {"ChangeInPercent", "PercentAdjChange"},
                                                      {"ChangeInPercent", "Percent Adj Change"},
                                                      {"ChangeInPercent", "Percent AdjChange"},
                                                      {"ChangeInPercent", "AdjChangePercent"},
                                                      {"ChangeInPercent", "Adj Change Percent"},
                                                      {"ChangeInPercent", "AdjChange Percent"},
                                                      {"ChangeInPercent", "% Adj Change"},
                                                      {"ChangeInPercent", "% AdjChange"}
                                                  };

        public GoogleFinanceHistoricalCSV() {
        }

        /// <summary>
        /// Sunday and Monday both go back to the preceding Friday. Every other day goes back one
        /// day, so Saturday also lands on Friday.
        /// </summary>
        private static DateTime GetLastTradeDate(DateTime dt) {
            return dt.DayOfWeek == DayOfWeek.Sunday ? dt.AddDays(-2) :
                   dt.DayOfWeek == DayOfWeek.Monday ? dt.AddDays(-3) :
                   dt.AddDays(-1);
        }

        /// <summary>
        /// Acts only when keys[1] exists and is not empty, "0" or already a d-MMM-yy date, because
        /// those are the only date forms GetDataFromFile accepts.
        /// </summary>
        private static void UpdateTradeDate(IList<string> keys) {

            DateTime dt = DateTime.MinValue;
            double d = 0.0;

            if (keys.Count > 1 && !string.IsNullOrEmpty(keys[1]) && !keys[1].Equals("0") &&
                !DateTime.TryParseExact(keys[1], "d-MMM-yy", CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, out dt)) {

                if (double.TryParse(keys[1], NumberStyles.Float, CultureInfo.InvariantCulture, out d)) {

                    // Numbers under 10000 are not written back to keys[1]. A short number such as
                    // 20 therefore still reaches GetDataFromFile as a row count.
                    if (d < 10000.0) {
                        d = d / 5.0 * 7.0;
                        if (d <= 365.0) {
                            dt = DateAndTime.Now.AddDays(-365.0);
                        }
                        else if (d < 730.0) {
                            dt = DateAndTime.Now.AddDays(-366.0);
                        }
                        else {
                            dt = DateAndTime.Now.AddDays(-d - 1.0);
                        }
                    }
                    else {
                        // Numbers of 10000 or more are read as OLE Automation dates and rewritten
                        // in d-MMM-yy form.
                        dt = DateTime.FromOADate(d);
                        keys[1] = dt.ToString("d-MMM-yy", CultureInfo.InvariantCulture);
                    }
                }
                else {
                    // Non-numeric text becomes the weekday before yesterday. Example: on a
                    // Tuesday, yesterday is Monday, which GetLastTradeDate moves back to Friday.
                    dt = GetLastTradeDate(DateAndTime.Now.AddDays(-1.0));
                    keys[1] = dt.ToString("d-MMM-yy", CultureInfo.InvariantCulture);
                }
            }
        }

        public void Initialize(IDictionary<string, object> settings) {
        }

        /// <summary>
        /// Copies every alias-to-canonical pair into the caller's dictionary, overwriting existing
        /// entries with the same alias. A null dictionary is ignored.
        /// </summary>
        public void GetSynonyms(IDictionary<string, string> synonyms) {

            if (synonyms != null) {

                int max = ColumnSynonyms.GetLength(0) - 1;
                for (int i = 0; i <= max; i++) {
                    synonyms[ColumnSynonyms[i, 1]] = ColumnSynonyms[i, 0];
                }
            }
        }

        /// <summary>
        /// Returns null when there is no symbol in keys[0]. Only the exact string "TradingDay"
        /// selects the separate trading-days file. Otherwise keys[1] is normalized first, which is
        /// what lets non-date text or OLE dates pass GetDataFromFile's date parse.
        /// </summary>
        public string GetDataKey(IList<string> keys) {

            if (keys == null || keys.Count == 0 || string.IsNullOrEmpty(keys[0])) {
                return null;
            }

            if (keys.Count > 1 && string.Equals(keys[1], "TradingDay")) {
                return keys[0] + "-TradingDays.csv";
            }

            UpdateTradeDate(keys);
            return keys[0] + ".csv";
        }

        public string GetDataUrl(IList<string> keys) {

            if (keys == null || keys.Count == 0 || string.IsNullOrEmpty(keys[0])) {
                return null;
            }

            // keys[0] is concatenated into the query as given.
            return "http://www.google.com/finance/historical?q=" + keys[0] + "&output=csv";
        }

        /// <summary>
        /// Returns 0 when values were filled or stale data was flagged. Returns -10 when the file
        /// text is missing or the file was just deleted, and -1 for bad arguments, unparseable
        /// dates or too few values.
        /// </summary>
        public int GetDataFromFile(IList<string> keys, IDictionary<string, object> values, string fileName) {

            if (keys == null || keys.Count == 0 || values == null || string.IsNullOrEmpty(fileName)) {
                return -1;
            }

            string text = GetFileText(fileName);

            if (string.IsNullOrEmpty(text)) {
                return -10;
            }

            if (keys.Count > 1 && string.Equals(keys[1], "TradingDay", StringComparison.OrdinalIgnoreCase)) {
                return GetTradingDates(text, values);
            }

            // Two keys whose second is ordinally greater than "0" and under five characters, such
            // as "20", mean a row count. A d-MMM-yy date has at least eight characters, so it
            // falls through.
            if (keys.Count == 2 && string.CompareOrdinal(keys[1], "0") > 0 && keys[1].Length < 5) {
                return GetAggregates(text, keys, values);
            }

            values["Symbol"] = keys[0];

            DateTime dt;

            // With no date requested, the date of the first data row is used.
            if (keys.Count == 1 || string.IsNullOrEmpty(keys[1]) || keys[1].Equals("0")) {

                dt = GetLastDateFromCSV(text);

                if (DateTime.Compare(dt, DateTime.MinValue) == 0) {

                    if (!DeletedDataFiles.Contains(fileName)) {

                        try {
                            DeletedDataFiles.Add(fileName);
                            File.Delete(fileName);
                        }
                        catch (Exception) {
                        }

                        return -10;   // since GetLastDateFromCSV failed, unknown if any data was on the file
                    }
                    else {
                        return -1;   // file does not contain date info, probably a non-existent symbol
                    }
                }
            }

            else if (!DateTime.TryParseExact(keys[1], "d-MMM-yy", CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, out dt)) {
                return -1;
            }

            string line1;
            string line2;

            // line1 is the row for dt, and line2 is the row that follows it in the file.
            GetDataLines(text, dt, out line1, out line2);

            if (string.IsNullOrEmpty(line1)) {

                if (!DeletedDataFiles.Contains(fileName)) {
                    try {
                        DeletedDataFiles.Add(fileName);
                        File.Delete(fileName);                       
                    }
                    catch (Exception) {
                    }
                    return -10;
                }
                else if (DateTime.Compare(GetLastDateFromCSV(text), DateTime.MinValue) == 0) {
                    return -1;
                }

                // Data on file is old. Caller receives old data.
                values["rtd_StaticValues"] = 1;
                return 0;
            }

            // A found row clears the deleted mark, so a later failure can delete the file again.
            DeletedDataFiles.Remove(fileName);              
            AddKnownValues(values, line1, line2);

            // Symbol plus the six row fields make seven entries. Fewer than five means line1 had
            // under six fields and only Symbol was added, unless values arrived non-empty.
            if (values.Count < 5) {
                return -1;
            }

            return 0;
        }

        /// <summary>
        /// Maps the first six comma-separated fields of line1 to Date, Open, High, Low, Close and
        /// Volume, and those of line2 to the Prev names. A field that fails GetDouble is stored as
        /// null; it accepts only digits and a decimal point, with no sign or exponent.
        /// </summary>
        private static void AddKnownValues(IDictionary<string, object> values, string line1, string line2) {

            string[] fields = line1.Split(',');

            if (fields.Length >= 6) {

                values["Date"] = GetDateTime(fields[0]);
                values["Open"] = GetDouble(fields[1]);
                values["High"] = GetDouble(fields[2]);
                values["Low"] = GetDouble(fields[3]);

                var close = GetDouble(fields[4]);
                values["Close"] = close;
                values["Volume"] = GetDouble(fields[5]);

                if (!string.IsNullOrEmpty(line2)) {

                    fields = line2.Split(',');

                    if (fields.Length >= 6) {

                        values["PrevDate"] = GetDateTime(fields[0]);
                        values["PrevOpen"] = GetDouble(fields[1]);
                        values["PrevHigh"] = GetDouble(fields[2]);
                        values["PrevLow"] = GetDouble(fields[3]);

                        var prevClose = GetDouble(fields[4]);
                        values["PrevClose"] = prevClose;
                        values["PrevVolume"] = GetDouble(fields[5]);

                        // Both closes must have parsed and the previous close must be nonzero.
                        // Example: close 105 and previous 100 give Change 5 and ChangeInPercent
                        // 0.05, a fraction rather than a percentage.
                        if (close != null && close is double && prevClose != null && prevClose is double && Conversions.ToDouble(prevClose) != 0.0) {
                            values["Change"] = Conversions.ToDouble(close) - Conversions.ToDouble(prevClose);
                            values["ChangeInPercent"] = Conversions.ToDouble(close) / Conversions.ToDouble(prevClose) - 1.0;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Makes up to three reads (cnt 0, 1, 2) and returns null if all fail. Only an IOException
        /// not caught by an earlier clause waits 100 ms. FileNotFoundException and
        /// DirectoryNotFoundException derive from IOException but are caught first, so they retry
        /// at once, as do access errors.
        /// </summary>
        private static string GetFileText(string fileName) {

            if (string.IsNullOrEmpty(fileName)) {
                return null;
            }

            int cnt = 0;

            do {

                try {
                    return File.ReadAllText(fileName);
                }
                catch (FileNotFoundException) {
                }
                catch (DirectoryNotFoundException) {
                }
                catch (NotSupportedException) {
                }
                catch (UnauthorizedAccessException) {
                }
                catch (SecurityException) {
                }
                catch (IOException) {
                    Thread.Sleep(100);
                }

                cnt++;

            } while (cnt <= 2);

            return null;
        }

        /// <summary>
        /// Sums the volume field over the first count data rows after the header. Stores the last
        /// counted row's date, the number of rows counted as Day, and, only when count rows were
        /// reached, AverageVolume. Example: count 3 with volumes 100, 200 and 300 gives Day 3 and
        /// AverageVolume 200. The sum is checked, so overflow throws.
        /// </summary>
        private static int GetAggregates(string text, IList<string> keys, IDictionary<string, object> values) {

            int count;

            if (!int.TryParse(keys[1], NumberStyles.Integer, CultureInfo.InvariantCulture, out count)) {
                return -1;
            }

            // Newlines within the last 11 characters are not used as row starts, so Substring(last
            // + 1, 9) below stays inside the text. This also skips a newline at the very end of
            // the file.
            int len = text.Length - 11;
            int pos = text.IndexOf('\n');
            int cnt = 0;
            long totVolume = 0L;
            int last = pos;

            while (pos >= 0 && pos < len) {

                totVolume = checked(totVolume + GetVolume(text, pos));
                last = pos;

                cnt++;

                if (cnt == count) {
                    break;
                }

                pos = text.IndexOf('\n', pos + 1);
            }

            if (cnt == 0) {
                return -1;
            }

            // Nine characters hold a date with a two-digit day. With a one-digit day they also
            // take the following comma, which GetDateTime strips.
            DateTime dateTime = GetDateTime(text.Substring(last + 1, 9));
                            
            values["Date"] = dateTime;
            values["Day"] = cnt;

            // With fewer rows than requested, Day tells the caller how many there were and
            // AverageVolume is left unset.
            if (cnt < count) {
                return 0;
            }

            values["AverageVolume"] = (double)totVolume / cnt;

            return 0;
        }

        /// <summary>
        /// start is a newline position. Skipping five commas reaches the comma before the sixth
        /// field, which runs to the next newline or the end of the text. NumberStyles.Integer
        /// allows trailing white space, so a carriage return from CRLF line ends still parses.
        /// Returns -1 when the field is not an integer.
        /// </summary>
        private static long GetVolume(string text, int start) {

            int pos = start;

            for (int i = 1; i <= 5; i++) {
                pos = text.IndexOf(',', pos + 1);
            }

            start = pos + 1;
            pos = text.IndexOf('\n', pos + 1);
            if (pos < 0) {
                pos = text.Length;
            }

            long volume;

            if (!long.TryParse(text.Substring(start, pos - start), NumberStyles.Integer, CultureInfo.InvariantCulture, out volume)) {
                return -1;
            }

            return volume;
        }

        /// <summary>
        /// Stores each data row's date under keys "1", "2" and so on, in file order, with the same
        /// 11-character tail limit as GetAggregates. Example: three data rows give keys "1" to "3".
        /// Returns -1 only if values is still empty afterwards.
        /// </summary>
        private static int GetTradingDates(string text, IDictionary<string, object> values) {

            int len = text.Length - 11;
            int pos = text.IndexOf('\n');
            int cnt = 0;

            while (pos >= 0 && pos < len) {                

                cnt++;
                values[cnt.ToString("D", CultureInfo.InvariantCulture)] = GetDateTime(text.Substring(pos + 1, 9));

                pos = text.IndexOf('\n', pos + 1);
            }

            if (values.Count == 0) {
                return -1;
            }

            return 0;
        }

        private static DateTime GetFirstDateFromCSV(string text) {

            int index = text.LastIndexOf('\n');

            if (index < 0) {
                return DateTime.MinValue;
            }

            index = text.LastIndexOf('\n', index - 1);

            if (index < 0) {
                return DateTime.MinValue;
            }

            int index2 = text.IndexOf(',', index + 2);

            if (index2 < 0) {
                return DateTime.MinValue;
            }

            return GetDateTime(text.Substring(index + 1, index2 - index - 1));
        }

        /// <summary>
        /// Takes the text from just after the first newline up to the next comma. The comma search
        /// starts at index + 2, so at least one character precedes the comma. Returns MinValue when
        /// there is no newline or no comma.
        /// </summary>
        private static DateTime GetLastDateFromCSV(string text) {

            int index = text.IndexOf('\n');

            if (index < 0 || index + 2 > text.Length) {
                return DateTime.MinValue;
            }

            int index2 = text.IndexOf(',', index + 2);

            if (index2 < 0) {
                return DateTime.MinValue;
            }

            return GetDateTime(text.Substring(index + 1, index2 - index - 1));
        }

        /// <summary>
        /// Searching for a leading newline and a trailing comma ties the date to the start of a row
        /// and excludes the header line. Both outputs stay null when the date is absent, and line2
        /// stays null when line1 is the last line.
        /// </summary>
        private static void GetDataLines(string text, DateTime dt, out string line1, out string line2) {

            line1 = null;
            line2 = null;

            int index = text.IndexOf("\n" + dt.ToString("d-MMM-yy", CultureInfo.InvariantCulture) + ",", StringComparison.Ordinal);
            
            if (index >= 0) {

                int index2 = text.IndexOf('\n', index + 1);
                if (index2 < 0) {
                    index2 = text.Length;
                }
                                    
                line1 = text.Substring(index + 1, index2 - index - 1);

                // If there is a previous line, use it
                if (index2 + 1 < text.Length) {

                    int index3 = text.IndexOf('\n', index2 + 1);
                    if (index3 < 0) {
                        index3 = text.Length;
                    }

                    line2 = text.Substring(index2 + 1, index3 - index2 - 1);
                }
            }
        }

        private static object GetDouble(string value) {

            double result;

            if (double.TryParse(value, NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, out result)) {
                return result;
            }

            return null;
        }

        private static object GetInteger(string value) {

            int result;

            if (int.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out result)) {
                return result;
            }

            return null;
        }

        /// <summary>
        /// Returns DateTime.MinValue on failure, which callers treat as "no date". Month names are
        /// matched using the invariant culture.
        /// </summary>
        private static DateTime GetDateTime(string value) {

            if (value.EndsWith(",", StringComparison.Ordinal)) {
                value = value.Substring(0, value.Length - 1);
            }

            DateTime result = default(DateTime);

            if (DateTime.TryParseExact(value, "d-MMM-yy", CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, out result)) {
                return result;
            }

            return DateTime.MinValue;
        }
    }
}
