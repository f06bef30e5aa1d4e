/*
 * Turns a downloaded historical price file for a symbol into named quote values, and one concrete
 * subclass supplies only the request URL template. GetDataKey names the cache file and rewrites
 * keys[1] in place, so calling it before GetDataFromFile turns some inputs that GetDataFromFile
 * would reject into dates it accepts. GetDataFromFile reads the text with retries, and ParseJSON
 * turns each object of the Series array into a ParsedRow, newest first. Depending on the second
 * key, the rows become a numbered list of trading dates, an average volume over N days, or one
 * day's prices with the previous day's prices and the change. A static set of file names, shared
 * by all instances, decides whether a file that parses to nothing is deleted and reported with -10
 * or only reported with -1.
 */
using System;
using System.Collections.Generic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic;
using System.Globalization;
using System.IO;
using System.Threading;

namespace RenlaLix
{
    /// <summary>
    /// Concrete provider that differs from the base only in the URL template it returns.
    /// </summary>
    public class MsnMoneyHistoricalDays : MsnMoneyHistoricalBase
    {
        public MsnMoneyHistoricalDays()
        {
        }

        /// <summary>
        /// The template's {0} receives keys[0], the symbol, through GetDataUrl.
        /// </summary>
        internal override string UrlFormat() => "http://finance.services.appex.bing.com/Market.svc/ChartDataV5?symbols={0}&chartType=1y&isEOD=True&isCS=true&isVol=true";
    }

    /// <summary>
    /// Implements all three provider interfaces; a subclass decides only the URL, through
    /// UrlFormat.
    /// </summary>
    public abstract class MsnMoneyHistoricalBase : IDataProvider3
    {
        /// <summary>
        /// One bar of the price series, built from six raw strings in the order ParseJSON collects
        /// them.
        /// </summary>
        private class ParsedRow
        {
            /// <summary>
            /// Zero point for the minute offsets: every TradeDate is this value plus a whole number
            /// of minutes.
            /// </summary>
            private static readonly DateTime BaseDate = new DateTime(630822816000000000L);
            private DateTime _TradeDate;
            /// <summary>
            /// Each price is right-aligned in seven characters with two decimals, the date is
            /// written as day.month.two-digit-year, and the volume takes twelve characters.
            /// </summary>
            private const string FormatString = "{0, 7:N2} {1, 7:N2} {2, 7:N2} {3, 7:N2} {4, 10:dd.MM.yy} {5, 12}";
            private double _Open;
            private double _High;
            private double _Low;
            private double _Close;
            private long _Volume;

            public DateTime TradeDate
            {
                get
                {
                    return this._TradeDate;
                }
                set
                {
                    this._TradeDate = value;
                }
            }

            public double Open
            {
                get
                {
                    return this._Open;
                }
                set
                {
                    this._Open = value;
                }
            }

            public double High
            {
                get
                {
                    return this._High;
                }
                set
                {
                    this._High = value;
                }
            }

            public double Low
            {
                get
                {
                    return this._Low;
                }
                set
                {
                    this._Low = value;
                }
            }

            public double Close
            {
                get
                {
                    return this._Close;
                }
                set
                {
                    this._Close = value;
                }
            }

            public long Volume
            {
                get
                {
                    return this._Volume;
                }
                set
                {
                    this._Volume = value;
                }
            }

            /// <summary>
            /// Fields are read by position: index 0 High, 1 Low, 2 Open, 3 Close, 4 minutes, 5
            /// Volume. The invariant culture makes "12.5" parse the same in any locale, and a
            /// non-numeric string throws FormatException.
            /// </summary>
            public ParsedRow(string[] values, int minutesOffset)
            {
                this.High = Convert.ToDouble(values[0], System.Globalization.CultureInfo.InvariantCulture);
                this.Low = Convert.ToDouble(values[1], System.Globalization.CultureInfo.InvariantCulture);
                this.Open = Convert.ToDouble(values[2], System.Globalization.CultureInfo.InvariantCulture);
                this.Close = Convert.ToDouble(values[3], System.Globalization.CultureInfo.InvariantCulture);
                // minutesOffset is the first row's raw minute value, and values[4] is relative to
                // it: offset 5000 with values[4] "1440" gives BaseDate plus 6440 minutes. checked
                // makes a sum beyond int range throw OverflowException instead of wrapping.
                this.TradeDate = BaseDate.AddMinutes(checked (minutesOffset + Convert.ToInt32(values[4], System.Globalization.CultureInfo.InvariantCulture)));
                this.Volume = Convert.ToInt64(values[5], System.Globalization.CultureInfo.InvariantCulture);
            }

            /// <summary>
            /// Output order is High, Low, Open, Close, date, volume, which matches the
            /// constructor's field order.
            /// </summary>
            public override string ToString() => string.Format(CultureInfo.InvariantCulture, FormatString, new object[]{
                this.High,
                this.Low,
                this.Open,
                this.Close,
                this.TradeDate,
                this.Volume
            });
        }

        /// <summary>
        /// Each pair is a canonical name followed by an alias, and GetSynonyms inverts them into
        /// alias-to-canonical entries. The adjusted-close and adjusted-change aliases map onto the
        /// plain names.
        /// </summary>
        private static readonly string[,] ColumnSynonyms = new string[,] { { "AverageVolume", "Average Volume" }, { "AverageVolume", "AvgVolume" }, { "AverageVolume", "Avg Volume" }, { "AverageVolume", "AvgVol" }, { "AverageVolume", "Avg Vol" }, { "Close", "Adj Close" }, { "Close", "AdjClose" }, { "PrevOpen", "Previous Open" }, { "PrevOpen", "PreviousOpen" }, { "PrevOpen", "Prev Open" }, { "PrevHigh", "Previous High" }, { "PrevHigh", "PreviousHigh" }, { "PrevHigh", "Prev High" }, { "PrevLow", "Previous Low" }, { "PrevLow", "PreviousLow" }, { "PrevLow", "Prev Low" }, { "PrevClose", "Previous Close" }, { "PrevClose", "PreviousClose" }, { "PrevClose", "Prev Close" }, { "PrevVolume", "Previous Volume" }, { "PrevVolume", "PreviousVolume" }, { "PrevVolume", "Prev Volume" }, { "PrevDate", "Previous Date" }, { "PrevDate", "PreviousDate" }, { "PrevDate", "Prev Date" }, { "PrevClose", "Previous Adj Close" }, { "PrevClose", "Previous AdjClose" }, { "PrevClose", "PreviousAdjClose" }, { "PrevClose", "Prev Adj Close" }, { "PrevClose", "Prev AdjClose" }, { "PrevClose", "PrevAdjClose" }, { "Change", "Adj Change" }, { "Change", "AdjChange" }, { "ChangeInPercent", "Change in Percent" }, { "ChangeInPercent", "PercentChange" }, { "ChangeInPercent", "Percent Change" }, { "ChangeInPercent", "ChangePercent" }, { "ChangeInPercent", "Change Percent" }, { "ChangeInPercent", "% Change" }, { "ChangeInPercent", "Adj Change in Percent" }, { "ChangeInPercent", "AdjChange in Percent" }, { "ChangeInPercent", "PercentAdjChange" }, { "ChangeInPercent", "Percent Adj Change" }, { "ChangeInPercent", "Percent AdjChange" }, { "ChangeInPercent", "AdjChangePercent" }, { "ChangeInPercent", "Adj Change Percent" }, { "ChangeInPercent", "% Adj Change" }, { "ChangeInPercent", "% AdjChange" } };
        /// <summary>
        /// Static and case-insensitive, so every instance shares it and file names that differ only
        /// in case count as one. It holds files already deleted for parsing to no rows, which lets
        /// GetDataFromFile delete a given file only once until a later parse of it succeeds.
        /// </summary>
        private static HashSet<string> DeletedDataFiles = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        protected MsnMoneyHistoricalBase()
        {
        }

        /// <summary>
        /// Normalizes keys[1] in place. It acts only when keys[1] exists, is non-empty, is not "0"
        /// and is not already in yyyy-MM-dd HH:mm form. Non-numeric text is replaced by the current
        /// local time in that form, numbers of 10000 or more are read as OLE Automation dates and
        /// rewritten in that form, and smaller numbers stay in keys[1] as a day count.
        /// </summary>
        private static void UpdateTradeDate(IList<string> keys)
        {
            DateTime resultDate = DateTime.MinValue;
            double resultDouble = 0.0;
            // keys.Count is at least 1 here because GetDataKey returns early on an empty list, so
            // keys.Count != 1 means keys[1] exists.
            if ((keys.Count != 1) && (!string.IsNullOrEmpty(keys[1]) && (Operators.CompareString(keys[1], "0", false) != 0)) && !DateTime.TryParseExact(keys[1], "yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, out resultDate))
            {
                if (double.TryParse(keys[1], NumberStyles.Float, CultureInfo.InvariantCulture, out resultDouble))
                {
                    if (resultDouble < 10000.0)
                    {
                        // Converts trading days to calendar days at five per week, so 10 becomes
                        // 14 and 600 becomes 840. Up to 365 gives 365 days back, under 730 gives
                        // 366 days back, and anything larger gives the converted count plus one:
                        // 840 gives 841 days back.
                        resultDouble = (resultDouble / 5.0) * 7.0;
                        if (resultDouble <= 365.0)
                        {
                            resultDate = DateAndTime.Now.AddDays(-365.0);
                        }
                        else if (resultDouble < 730.0)
                        {
                            resultDate = DateAndTime.Now.AddDays(-366.0);
                        }
                        else
                        {
                            resultDate = DateAndTime.Now.AddDays(-resultDouble - 1.0);
                        }
                    }
                    else
                    {
                        // A fractional part becomes the time of day. The value is rewritten as
                        // text so that the exact date parse in GetDataFromFile accepts it.
                        resultDate = DateTime.FromOADate(resultDouble);
                        keys[1] = resultDate.ToString("yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture);
                    }
                }
                else
                    keys[1] = DateAndTime.Now.ToString("yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture);
            }
        }

        /// <summary>
        /// Settings are ignored, so the other members behave the same whether or not this was
        /// called.
        /// </summary>
        public void Initialize(IDictionary<string, object> settings)
        {
        }

        /// <summary>
        /// Null is tolerated. Each alias is written through the indexer, so an existing entry for
        /// the same alias is overwritten, and a later table row wins over an earlier one.
        /// </summary>
        public void GetSynonyms(IDictionary<string, string> synonyms)
        {
            if (synonyms != null)
            {
                for (int i = 0; i <= ColumnSynonyms.GetLength(0) - 1; i++)
                {
                    synonyms[ColumnSynonyms[i, 1]] = ColumnSynonyms[i, 0];
                }
                // An extra alias that the table lacks, added after the loop.
                synonyms["AdjChange Percent"] = "ChangeInPercent";
            }
        }

        /// <summary>
        /// Returns null when there is no symbol. Otherwise the name depends only on keys[0], so
        /// {"ABC", "20"} gives "ABC.json" and every date or day-count request for a symbol shares
        /// one file.
        /// </summary>
        public string GetDataKey(IList<string> keys)
        {
            if ((keys == null) || ((keys.Count == 0) || string.IsNullOrEmpty(keys[0])))
            {
                return null;
            }
            else
            {
                // A TradingDay request keeps its keyword unchanged; any other second key may be
                // rewritten by UpdateTradeDate.
                if ((keys.Count <= 1) || !string.Equals(keys[1], "TradingDay"))
                    UpdateTradeDate(keys);
                return string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}.json", keys[0]);
            }
        }

        /// <summary>
        /// Uses the same guard as GetDataKey, and the URL never depends on keys[1].
        /// </summary>
        public string GetDataUrl(IList<string> keys)
        {
            if ((keys == null) || ((keys.Count == 0) || string.IsNullOrEmpty(keys[0])))
            {
                return null;
            }
            else
            {
                return string.Format(System.Globalization.CultureInfo.InvariantCulture, UrlFormat(), keys[0]);
            }
        }

        /// <summary>
        /// Returns 0 on success, -1 for bad input or no usable result, and -10 when the file cannot
        /// be read or parses to nothing for the first time. The second key picks the mode:
        /// "TradingDay" in any case, a short positive day count, or a date.
        /// </summary>
        public int GetDataFromFile(IList<string> keys, IDictionary<string, object> values, string fileName)
        {
            if ((keys == null) || ((keys.Count == 0) || ((values == null) || string.IsNullOrEmpty(fileName))))
            {
                return -1;
            }
            else
            {
                // Null after three failed reads, which is reported as -10, the same as an empty
                // file.
                string text = GetFileText(fileName);
                if (string.IsNullOrEmpty(text))
                {
                    return -10;
                }
                else if ((keys.Count > 1) && string.Equals(keys[1], "TradingDay", StringComparison.OrdinalIgnoreCase))
                {
                    return GetTradingDates(text, values);
                }
                else
                {
                    // Binary comparison with "0" plus the length limit selects day counts: "20"
                    // sorts after "0" and has two characters. A yyyy-MM-dd HH:mm date is longer
                    // than four characters and "0" compares equal, so both fall through.
                    if ((keys.Count == 2) && Operators.CompareString(keys[1], "0", false) > 0 && (keys[1].Length < 5))
                        return GetAggregates(text, keys, values);
                    else
                    {
                        DateTime resultDate = DateTime.MinValue;
                        // Uses the same acceptance rule as UpdateTradeDate: no second key, empty,
                        // "0", or a valid yyyy-MM-dd HH:mm date; anything else returns -1.
                        // resultDate stays MinValue unless the parse succeeded, and AddKnownValues
                        // reads MinValue as "use the newest row".
                        if ((keys.Count != 1) && !string.IsNullOrEmpty(keys[1]) && (Operators.CompareString(keys[1], "0", false) != 0) && !DateTime.TryParseExact(keys[1], "yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, out resultDate))
                        {
                            return -1;
                        }
                        else
                        {
                            List<ParsedRow> list = new List<ParsedRow>();
                            ParseJSON(text, list);
                            // A file that yields no rows is deleted once and reported as -10. If
                            // the same name comes back still empty, it is left alone and reported
                            // as -1.
                            if (list.Count == 0)
                            {
                                if (!DeletedDataFiles.Contains(fileName))
                                {
                                    try
                                    {
                                        // The name is recorded before the delete, so a failed
                                        // delete still counts as the one attempt; its exception is
                                        // swallowed.
                                        DeletedDataFiles.Add(fileName);
                                        File.Delete(fileName);
                                    }
                                    catch (Exception ex)
                                    {
                                        ProjectData.SetProjectError(ex);
                                        ProjectData.ClearProjectError();
                                    }
                                    return -10;
                                }
                                else
                                {
                                    return -1;
                                }
                            }
                            else
                            {
                                // A successful parse clears the mark, so a later empty version of
                                // this file can be deleted again.
                                DeletedDataFiles.Remove(fileName);
                                values["Symbol"] = keys[0];
                                AddKnownValues(values, list, resultDate);
                                return 0;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Expects a non-empty list ordered newest first, as ParseJSON builds it. With dt at
        /// MinValue it uses the newest row; otherwise it takes the first row dated on or before dt,
        /// which is the latest row not after the request.
        /// </summary>
        private static void AddKnownValues(IDictionary<string, object> values, IList<ParsedRow> list, DateTime dt)
        {
            int ndx = -1;
            if (DateTime.Compare(dt, DateTime.MinValue) == 0)
            {
                ndx = 0;
                dt = list[ndx].TradeDate;
            }
            else
            {
                for (int i = 0; i <= list.Count - 1; i++)
                {
                    if (DateTime.Compare(list[i].TradeDate, dt) <= 0)
                    {
                        ndx = i;
                        break;
                    }
                }
            }
            // No row is that old, so only the rtd_StaticValues flag is set and no prices are
            // written.
            if (ndx == -1)
            {
                values["rtd_StaticValues"] = 1;
                return;
            }
            else
            {
                // The nearest earlier row is not on the exact minute requested, such as a weekend
                // date. Date echoes the request, PrevDate gives the row found, and no prices are
                // written.
                if (DateTime.Compare(list[ndx].TradeDate, dt) != 0)
                {
                    values["Date"] = dt;
                    values["PrevDate"] = list[ndx].TradeDate;
                    values["rtd_StaticValues"] = 1;
                }
                else
                {
                    {
                        ParsedRow data = list[ndx];
                        values["Date"] = data.TradeDate;
                        values["Open"] = data.Open;
                        values["High"] = data.High;
                        values["Low"] = data.Low;
                        values["Close"] = data.Close;
                        values["Volume"] = data.Volume;
                        // Because the list is newest first, the row after ndx is the previous
                        // trading day. The oldest row has none, so its Prev and change values stay
                        // unset.
                        if (ndx != list.Count - 1)
                        {
                            ParsedRow prevData = list[ndx + 1];
                            values["PrevDate"] = prevData.TradeDate;
                            values["PrevOpen"] = prevData.Open;
                            values["PrevHigh"] = prevData.High;
                            values["PrevLow"] = prevData.Low;
                            values["PrevClose"] = prevData.Close;
                            values["PrevVolume"] = prevData.Volume;
                            // Skipping a zero previous close avoids division by zero.
                            // ChangeInPercent is a fraction: close 105 against a previous 100
                            // gives Change 5 and ChangeInPercent 0.05.
                            if (prevData.Close != 0.0)
                            {
                                values["Change"] = data.Close - prevData.Close;
                                values["ChangeInPercent"] = (data.Close / prevData.Close) - 1.0;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Makes up to three read attempts and returns null if all fail. The listed exceptions are
        /// swallowed and retried. Only a general IOException waits 100 ms first, because
        /// FileNotFoundException and DirectoryNotFoundException derive from IOException but are
        /// caught earlier without the pause.
        /// </summary>
        private static string GetFileText(string fileName)
        {
            if (string.IsNullOrEmpty(fileName))
            {
                return null;
            }
            else
            {
                for (int i = 0; i <= 2; i++)
                {
                    try
                    {
                        return File.ReadAllText(fileName);
                    }
                    catch (FileNotFoundException ex)
                    {
                        // These calls keep the Visual Basic Err state in step with the catch, and
                        // the error is then discarded.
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
                    catch (System.Security.SecurityException ex)
                    {
                        ProjectData.SetProjectError(ex);
                        ProjectData.ClearProjectError();
                    }
                    catch (IOException ex)
                    {
                        ProjectData.SetProjectError(ex);
                        Thread.Sleep(100);
                        ProjectData.ClearProjectError();
                    }
                }
                return null;
            }
        }

        /// <summary>
        /// Averages volume over the newest amount rows. keys[1] has already passed the short,
        /// above-"0" screen, but a non-integer such as "1.5" still returns -1 here.
        /// </summary>
        private static int GetAggregates(string text, IList<string> keys, IDictionary<string, object> values)
        {
            int amount = 0;
            if (!int.TryParse(keys[1], NumberStyles.Integer, CultureInfo.InvariantCulture, out amount))
                return -1;
            List<ParsedRow> list = new List<ParsedRow>();
            ParseJSON(text, list);
            long totalVolume = 0L;
            int count = 0;
            foreach (ParsedRow data in list)
            {
                totalVolume = totalVolume + data.Volume;
                count = count + 1;
                // Stops after amount rows: amount 3 with volumes 100, 200 and 300 gives a total of
                // 600 and an AverageVolume of 200.
                if (count == amount)
                    break;
            }
            if (count == 0)
                return -1;
            // Date is the oldest row included, since the list runs newest first.
            values["Date"] = list[count - 1].TradeDate;
            values["Day"] = count;
            // Fewer rows than requested still returns 0 with Date and Day set, but with no
            // AverageVolume.
            if (count < amount)
                return 0;
            values["AverageVolume"] = (double) totalVolume / count;
            return 0;
        }

        /// <summary>
        /// Writes the rows' dates under keys "1", "2", and so on, with "1" the newest.
        /// </summary>
        private static int GetTradingDates(string text, IDictionary<string, object> values)
        {
            List<ParsedRow> list = new List<ParsedRow>();
            ParseJSON(text, list);
            int count = 0;
            foreach (ParsedRow data in list)
            {
                count = count + 1;
                values[count.ToString("D", System.Globalization.CultureInfo.InvariantCulture)] = data.TradeDate;
            }
            // Tests the whole dictionary, so entries already in values make an empty file return
            // 0.
            if (values.Count == 0)
                return -1;
            return 0;
        }

        /// <summary>
        /// Scans the text by hand instead of using a JSON parser. It finds the first "Series", the
        /// first '[' after it and the first ']' after that, and reads each '{...}' object that
        /// starts before that ']'. Inside an object, every value after a ':' up to the next ',' or
        /// '}' is taken in order. Rows are inserted at the front, so a series stored oldest first
        /// ends up newest first.
        /// </summary>
        private static void ParseJSON(string text, List<ParsedRow> list)
        {
            int pos = text.IndexOf("\"Series\"", StringComparison.Ordinal);
            int end;
            int amt = 0;
            if (pos < 0)
                return;
            pos = text.IndexOf('[', pos);
            if (pos < 0)
                return;
            // max bounds the scan: only objects whose '{' comes before this bracket become rows.
            int max = text.IndexOf(']', pos);
            if (max < 0)
                return;
            string[] values = new string[6];
            int minutesOffset = 0;
            pos = text.IndexOf('{', pos);
            while ((pos >= 0) && (pos < max))
            {
                end = text.IndexOf('}', pos);
                pos = text.IndexOf(':', pos) + 1;
                int ndx = 0;
                while ((pos >= 0) && ((pos < end) && (ndx < 6)))
                {
                    amt = Math.Min(text.IndexOf(',', pos), end);
                    values[ndx] = text.Substring(pos, amt - pos).Trim();
                    // A "true" in the second slot, or a "false" in any slot, does not advance ndx.
                    // The next value overwrites it, so these flags do not shift the six numeric
                    // positions.
                    if ((ndx != 1) || !values[ndx].Equals("true"))
                    {
                        if (!values[ndx].Equals("false"))
                            ndx = ndx + 1;
                    }
                    pos = text.IndexOf(':', pos) + 1;
                }
                // The first row's minute value becomes the shared offset and its own slot is
                // zeroed, so that row lands at BaseDate plus the offset, and each later row adds
                // its value to the same offset. If the first value is 0, the offset stays zero and
                // the next row sets it instead.
                if (minutesOffset == 0)
                {
                    minutesOffset = Convert.ToInt32(values[4], CultureInfo.InvariantCulture);
                    values[4] = "0";
                }
                ParsedRow data = new ParsedRow(values, minutesOffset);
                // Both branches put the new row first, which reverses file order.
                if (list.Count == 0)
                    list.Add(data);
                else
                    list.Insert(0, data);
                // Searches for the next object from the end of the last value read.
                pos = text.IndexOf('{', amt);
            }
        }

        /// <summary>
        /// Returns a composite format string whose {0} is replaced with the symbol.
        /// </summary>
        internal abstract string UrlFormat();
    }
}
