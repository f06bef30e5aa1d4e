/*
 * Helpers that turn text values into typed ones and adjust the value dictionaries that providers
 * fill. The Get methods return a boxed double, int or long, null for placeholder text, or the
 * original string when parsing fails; TryParseNumber is the shared parser for suffixed amounts.
 * The Add and Remove methods change a filled dictionary in place. GetFileText reads with retries,
 * and CheckFileValues uses the static DeletedDataFiles set to judge empty reads of the same file
 * across calls.
 */
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Security;

internal class ProviderHelper
{
    /// <summary>
    /// Files whose last read gave no values and which CheckFileValues has tried to delete, compared
    /// case-insensitively and shared by all callers.
    /// </summary>
    private static HashSet<string> DeletedDataFiles = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

    /// <summary>
    /// Empty, "N/A", "NaN" and "-" give null; otherwise an invariant-culture parse allowing
    /// thousands separators and exponents, e.g. "1,234.5" gives 1234.5 and "1e3" gives 1000.
    /// </summary>
    internal static object GetDouble(string value)
    {
        double result = 0.0;
        if (string.IsNullOrEmpty(value) || (((string.Equals(value, "N/A", StringComparison.Ordinal) || string.Equals(value, "NaN", StringComparison.Ordinal)) || string.Equals(value, "-", StringComparison.Ordinal))))
        {
            return null;
        }
        if (double.TryParse(value, NumberStyles.Number | NumberStyles.AllowExponent, CultureInfo.InvariantCulture, out result))
        {
            return result;
        }
        // A percent sign fails the first parse, so it is removed and the number scaled: "12.5%"
        // gives 0.125. Float allows no thousands separator, so "1,234%" returns the original
        // string.
        if (double.TryParse(value.Replace(@"%", ""), NumberStyles.Float, CultureInfo.InvariantCulture, out result))
        {
            return (result / 100.0);
        }
        return value;
    }

    /// <summary>
    /// Whole numbers parse as int, and as long only when int overflows, e.g. "3,000,000,000"; a
    /// decimal point is not allowed, so "1.5" comes back as the string.
    /// </summary>
    internal static object GetInteger(string value)
    {
        int result = 0;
        long longResult = 0L;
        if (string.IsNullOrEmpty(value) || (((string.Equals(value, "N/A", StringComparison.Ordinal) || string.Equals(value, "NaN", StringComparison.Ordinal)) || string.Equals(value, "-", StringComparison.Ordinal))))
        {
            return null;
        }
        if (int.TryParse(value, (NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite) | (NumberStyles.AllowLeadingSign | NumberStyles.AllowThousands), CultureInfo.InvariantCulture, out result))
        {
            return result;
        }
        if (long.TryParse(value, (NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite) | (NumberStyles.AllowLeadingSign | NumberStyles.AllowThousands), CultureInfo.InvariantCulture, out longResult))
        {
            return longResult;
        }
        return value;
    }

    /// <summary>
    /// Placeholders such as "N/A" are not mapped to null here; they fail TryParseNumber and come
    /// back unchanged, as do null and empty input.
    /// </summary>
    internal static object GetNumberValue(string value)
    {
        double number;
        if (string.IsNullOrEmpty(value))
        {
            return value;
        }
        if (TryParseNumber(value, out number))
        {
            return number;
        }
        return value;
    }

    /// <summary>
    /// Every percent sign is removed and the result divided by 100, so "5.25%" and "5.25" both give
    /// 0.0525.
    /// </summary>
    internal static object GetPercent(string value)
    {
        double result = 0.0;
        if (string.IsNullOrEmpty(value) || (((string.Equals(value, "N/A", StringComparison.Ordinal) || string.Equals(value, "NaN", StringComparison.Ordinal)) || string.Equals(value, "-", StringComparison.Ordinal))))
        {
            return null;
        }
        if (double.TryParse(value.Replace(@"%", ""), NumberStyles.Number, CultureInfo.InvariantCulture, out result))
        {
            return (result / 100.0);
        }
        return value;
    }

    /// <summary>
    /// Makes three attempts in all; errors are swallowed and retried, and only general IO errors
    /// wait 100 ms first. Returns null after the third failure or for an empty name.
    /// </summary>
    internal static string GetFileText(string fileName)
    {
        if (string.IsNullOrEmpty(fileName))
        {
            return null;
        }
        int attempt = 0;
        do
        {
            try
            {
                return File.ReadAllText(fileName);
            }
            catch (FileNotFoundException ex)
            {
                // Records and clears the Visual Basic Err state, dropping the exception so the
                // loop moves to the next attempt.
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
                ProjectData.SetProjectError(ex);
                System.Threading.Thread.Sleep(100);
                ProjectData.ClearProjectError();
            }
            attempt++;
        }
        while (attempt <= 2);
        return null;
    }

    internal static void RemoveFields(IDictionary<string, object> values, IList<string> fields)
    {
        using (IEnumerator<string> enumerator = fields.GetEnumerator())
        {
            while (enumerator.MoveNext())
            {
                string current = enumerator.Current;
                // Keys not present are skipped.
                values.Remove(current);
            }
        }
    }

    /// <summary>
    /// For each listed field holding a string that TryParseNumber accepts, or a boxed double or
    /// int, adds the number under "field $", and under "field$" too when the name has no space.
    /// "Market Cap" = "1.2B" adds only "Market Cap $" = 1200000000; "Volume" = 500 adds both keys.
    /// Null, long and unparsable values add nothing.
    /// </summary>
    internal static void AddNumberValues(IDictionary<string, object> values, IList<string> fields)
    {
        using (IEnumerator<string> enumerator = fields.GetEnumerator())
        {
            while (enumerator.MoveNext())
            {
                string field = enumerator.Current;
                object value = null;
                if (values.TryGetValue(field, out value) && (value != null))
                {
                    if (value is string)
                    {
                        double number;
                        if (TryParseNumber(Conversions.ToString(value), out number))
                        {
                            if (field.IndexOf(' ') < 0)
                            {
                                values[field + "$"] = number;
                            }
                            values[field + " $"] = number;
                        }
                    }
                    else if ((value is double) || (value is int))
                    {
                        if (field.IndexOf(' ') < 0)
                        {
                            values[field + "$"] = value;
                        }
                        values[field + " $"] = value;
                    }
                }
            }
        }
    }

    /// <summary>
    /// "Company Name" is copied to "CompanyName" unless that key exists; a key whose first space is
    /// at index 0 is skipped.
    /// </summary>
    internal static void AddNameWithoutSpaces(IDictionary<string, object> values)
    {
        // Adding keys while enumerating the live dictionary would throw, so the loop walks a
        // snapshot.
        KeyValuePair<string, object>[] array = values.ToArray<KeyValuePair<string, object>>();
        for (int i = 0; i < array.Length; i++)
        {
            KeyValuePair<string, object> pair = array[i];
            if (pair.Key.IndexOf(' ') > 0)
            {
                string name = pair.Key.Replace(" ", "");
                if (!values.ContainsKey(name))
                {
                    values[name] = pair.Value;
                }
            }
        }
    }

    /// <summary>
    /// Applies to every entry and always adds both the "$" and " $" keys; keys added here are not
    /// in the snapshot, so they are not processed again.
    /// </summary>
    internal static void AddNumberValues(IDictionary<string, object> values)
    {
        KeyValuePair<string, object>[] array = values.ToArray<KeyValuePair<string, object>>();
        for (int i = 0; i < array.Length; i++)
        {
            KeyValuePair<string, object> pair = array[i];
            if (pair.Value is string)
            {
                double number;
                if (TryParseNumber(Conversions.ToString(pair.Value), out number))
                {
                    values[pair.Key + "$"] = number;
                    values[pair.Key + " $"] = number;
                }
            }
            else if ((pair.Value is double) || (pair.Value is int))
            {
                values[pair.Key + "$"] = pair.Value;
                values[pair.Key + " $"] = pair.Value;
            }
        }
    }

    /// <summary>
    /// Each row is a source and an alias; an existing source value is copied to the alias,
    /// overwriting it, so a later row for the same alias wins.
    /// </summary>
    internal static void AddSynonyms(IDictionary<string, object> values, string[,] synonyms)
    {
        int upperBound = synonyms.GetLength(0) - 1;
        for (int i = 0; i <= upperBound; i++)
        {
            if (values.ContainsKey(synonyms[i, 0]))
            {
                values[synonyms[i, 1]] = values[synonyms[i, 0]];
            }
        }
    }

    /// <summary>
    /// Non-empty values: forget the file and return 1. First empty read: remember the file, try to
    /// delete it and return -10. Another empty read with no filled read between: set
    /// rtd_StaticValues to 1 and return 0.
    /// </summary>
    internal static int CheckFileValues(string fileName, IDictionary<string, object> values)
    {
        if (values.Count != 0)
        {
            DeletedDataFiles.Remove(fileName);
            return 1;
        }
        if (DeletedDataFiles.Contains(fileName))
        {
            values["rtd_StaticValues"] = 1;
            return 0;
        }
        try
        {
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

    /// <summary>
    /// Strips at most one suffix, checked case-sensitively in the order B, M, K, T, %, then
    /// multiplies: "1.5B" gives 1500000000, "-3.2K" gives -3200, "12%" gives 0.12. "1.5b" fails.
    /// value must not be null.
    /// </summary>
    internal static bool TryParseNumber(string value, out double v)
    {
        double multiplier = 1.0;
        if (value.EndsWith("B", StringComparison.Ordinal))
        {
            multiplier = 1000000000.0;
            value = value.Remove(value.Length - 1);
        }
        else if (value.EndsWith("M", StringComparison.Ordinal))
        {
            multiplier = 1000000.0;
            value = value.Remove(value.Length - 1);
        }
        else if (value.EndsWith("K", StringComparison.Ordinal))
        {
            multiplier = 1000.0;
            value = value.Remove(value.Length - 1);
        }
        else if (value.EndsWith("T", StringComparison.Ordinal))
        {
            multiplier = 1000000000000.0;
            value = value.Remove(value.Length - 1);
        }
        else if (value.EndsWith("%", StringComparison.Ordinal))
        {
            multiplier = 0.01;
            value = value.Remove(value.Length - 1);
        }
        if (double.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, out v))
        {
            v *= multiplier;
            return true;
        }
        return false;
    }
}
