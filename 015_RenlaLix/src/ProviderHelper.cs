/*
 * Provides shared helpers that turn parsed file data into dictionary entries and convert raw text
 * into numbers. CheckFileValues decides, from whether parsing produced any values, whether a data
 * file is deleted, kept or accepted, and remembers deletions in a static set shared by all
 * callers. GetFileText reads a file with a short retry on I/O errors. The number helpers add
 * derived keys ending in "$" or " $" whose values come from TryParseNumber, which understands K,
 * M, B, T and % suffixes. GetDouble, GetPercent and GetInteger return null for placeholder text, a
 * number when parsing succeeds, or the original string otherwise.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security;
using System.Threading;

using Microsoft.VisualBasic.CompilerServices;

internal class ProviderHelper
{
    /// <summary>
    /// Names of files this process has deleted because they produced no values; names are compared
    /// ignoring case, and an entry is cleared as soon as the same file yields values again.
    /// </summary>
    private static HashSet<string> DeletedDataFiles = new HashSet<string>(System.StringComparer.OrdinalIgnoreCase);

    /// <summary>
    /// Returns 1 when values were found, -10 when an empty result causes the file to be deleted,
    /// and 0 when the file was already deleted once and is now kept by marking values as non-empty.
    /// </summary>
    internal static int CheckFileValues(string fileName, IDictionary<string, object> values)
    {
        if (values.Count == 0)
        {
            if (!DeletedDataFiles.Contains(fileName))
            {
                try
                {
                    // A failed delete is swallowed and the name is not recorded, so the next empty
                    // result tries to delete again; either way -10 is returned.
                    File.Delete(fileName);
                    DeletedDataFiles.Add(fileName);
                }
                catch (Exception ex)
                {
                }

                return -10;
            }
            else
            {
                // the file is not deleted by this instance
                // provide it with some value to avoid deleting and return none
                values["rtd_StaticValues"] = 1;
                return 0;
            }
        }
        else
        {
            // clear the cache to enable deletion if needed
            DeletedDataFiles.Remove(fileName);
            return 1;
        }
    }

    /// <summary>
    /// Returns the whole file text, or null for an empty name, a missing file or path, or an access
    /// or format error.
    /// </summary>
    internal static string GetFileText(string fileName)
    {
        if (string.IsNullOrEmpty(fileName))
            return null;

        // Three attempts in all; only an IOException that is not one of the more specific types
        // caught above leads to another try.
        for (var retries = 0; retries <= 2; retries++)
        {
            try
            {
                return File.ReadAllText(fileName);
            }
            catch (FileNotFoundException ex)
            {
                return null;
            }
            catch (DirectoryNotFoundException ex)
            {
                return null;
            }
            catch (NotSupportedException ex)
            {
                return null;
            }
            catch (UnauthorizedAccessException ex)
            {
                return null;
            }
            catch (SecurityException ex)
            {
                return null;
            }
            catch (IOException ex)
            {
                // Pause 100 ms before retrying, since the file may still be in use; after the
                // third failure the loop ends and null is returned.
                Thread.Sleep(100);
            }
        }

        return null;
    }

    /// <summary>
    /// Each row is {source, alias}: when the source key exists, its value is copied to the alias
    /// key, replacing any value already there.
    /// </summary>
    internal static void AddSynonyms(IDictionary<string, object> values, string[,] synonyms)
    {
        for (var i = 0; i <= synonyms.GetLength(0) - 1; i += 1)
        {
            if (values.ContainsKey(synonyms[i, 0]))
                values[synonyms[i, 1]] = values[synonyms[i, 0]];
        }
    }

    /// <summary>
    /// Only the listed fields are used. For "Market Cap" holding "1.5B", only "Market Cap $" =
    /// 1.5e9 is added, since "$" without a space is added only for names without spaces.
    /// </summary>
    internal static void AddNumberValues(IDictionary<string, object> values, IList<string> fields)
    {
        foreach (var field in fields)
        {
            object val = null;
            if (!values.TryGetValue(field, out val) || val == null)
                continue;

            if (val is string)
            {
                double v = 0;
                if (TryParseNumber(Conversions.ToString(val), ref v))
                {
                    if (field.IndexOf(' ') < 0)
                        values[field + "$"] = v;
                    values[field + " $"] = v;
                }
            }
            else if (val is double || val is int)
            {
                if (field.IndexOf(' ') < 0)
                    values[field + "$"] = val;
                values[field + " $"] = val;
            }
        }
    }

    internal static void AddNumberValues(IDictionary<string, object> values)
    {
        // A snapshot is taken because adding keys while enumerating the dictionary would throw;
        // keys added in this loop are not visited again.
        var pairs = values.ToArray();

        for (int i = 0; i < pairs.Length; i++)
        {
            var pair = pairs[i];
            if (pair.Value is string)
            {
                double v = 0;
                if (TryParseNumber(Conversions.ToString(pair.Value), ref v))
                {
                    values[pair.Key + "$"] = v;
                    values[pair.Key + " $"] = v;
                }
            }
            else if (pair.Value is double || pair.Value is int)
            {
                values[pair.Key + "$"] = pair.Value;
                values[pair.Key + " $"] = pair.Value;
            }
        }
    }

    internal static void AddNameWithoutSpaces(IDictionary<string, object> values)
    {
        var pairs = values.ToArray();

        for (int i = 0; i < pairs.Length; i++)
        {
            var pair = pairs[i];
            // Only keys with a space after the first character are handled; "Prev Close" also gets
            // "PrevClose" unless that key already exists.
            if (pair.Key.IndexOf(' ') > 0)
            {
                var key = pair.Key.Replace(" ", "");
                if (!values.ContainsKey(key))
                    values[key] = pair.Value;
            }
        }
    }

    internal static void RemoveFields(IDictionary<string, object> values, IList<string> fields)
    {
        foreach (var field in fields)
            values.Remove(field);
    }

    internal static object GetNumberValue(string value)
    {
        double v = 0;
        if (string.IsNullOrEmpty(value))
            return value;
        else if (TryParseNumber(value, ref v))
            return v;
        else 
            return value;
    }

    /// <summary>
    /// The value must not be null. Only one trailing suffix is removed and its case must match:
    /// "12.5K" gives 12500, "3%" gives 0.03, "1,234" gives 1234; on failure v is left at 0 and
    /// false is returned.
    /// </summary>
    internal static bool TryParseNumber(string value, ref double v)
    {
        var t = 1.0;
        if (value.EndsWith("B", StringComparison.Ordinal)) { t = 1e9; value = value.Remove(value.Length - 1); }
        else if (value.EndsWith("M", StringComparison.Ordinal)) { t = 1e6; value = value.Remove(value.Length - 1); }
        else if (value.EndsWith("K", StringComparison.Ordinal)) { t = 1e3; value = value.Remove(value.Length - 1); }
        else if (value.EndsWith("T", StringComparison.Ordinal)) { t = 1e12; value = value.Remove(value.Length - 1); }
        else if (value.EndsWith("%", StringComparison.Ordinal)) { t = 0.01; value = value.Remove(value.Length - 1); }

        if (double.TryParse(value, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, out v))
        {
            v = v * t;
            return true;
        }
        else
            return false;
    }

    /// <summary>
    /// "12.5" gives 12.5. "2.5%" fails the first parse, then has every "%" removed and gives 0.025;
    /// the second parse accepts exponents but not thousands separators.
    /// </summary>
    internal static object GetDouble(string value)
    {
        var n = 0.0;
        if (string.IsNullOrEmpty(value) || string.Equals(value, "N/A", StringComparison.Ordinal) || string.Equals(value, "NaN", StringComparison.Ordinal) || string.Equals(value, "-", StringComparison.Ordinal))
            return null;
        else if (double.TryParse(value, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, out n))
            return n;
        else if (double.TryParse(value.Replace("%", ""), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out n))
            return n / 100.0;
        else
            return value;
    }

    /// <summary>
    /// Unlike GetDouble, the result is always divided by 100: both "2.5" and "2.5%" give 0.025.
    /// </summary>
    internal static object GetPercent(string value)
    {
        var n = 0.0;
        if (string.IsNullOrEmpty(value) || string.Equals(value, "N/A", StringComparison.Ordinal) || string.Equals(value, "NaN", StringComparison.Ordinal) || string.Equals(value, "-", StringComparison.Ordinal))
            return null;
        else if (double.TryParse(value.Replace("%", ""), System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, out n))
            return n / 100.0;
        else
            return value;
    }

    /// <summary>
    /// int is tried before long, so "1,234" gives an int 1234 and "5000000000" a long; decimal
    /// points are not allowed, so "12.5" comes back as the string.
    /// </summary>
    internal static object GetInteger(string value)
    {
        var ni = 0;
        var nl = 0L;

        if (string.IsNullOrEmpty(value) || string.Equals(value, "N/A", StringComparison.Ordinal) || string.Equals(value, "NaN", StringComparison.Ordinal) || string.Equals(value, "-", StringComparison.Ordinal))
            return null;
        else if (int.TryParse(value, System.Globalization.NumberStyles.AllowLeadingWhite | System.Globalization.NumberStyles.AllowTrailingWhite |
            System.Globalization.NumberStyles.AllowLeadingSign | System.Globalization.NumberStyles.AllowThousands, System.Globalization.CultureInfo.InvariantCulture, out ni))
            return ni;
        else if (long.TryParse(value, System.Globalization.NumberStyles.AllowLeadingWhite | System.Globalization.NumberStyles.AllowTrailingWhite |
            System.Globalization.NumberStyles.AllowLeadingSign | System.Globalization.NumberStyles.AllowThousands, System.Globalization.CultureInfo.InvariantCulture, out nl))
            return nl;
        else 
            return value;
    }
}
