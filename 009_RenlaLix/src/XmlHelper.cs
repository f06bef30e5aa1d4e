/*
 * Reads an XML file into a flat name-to-value dictionary, keeping only elements named in a
 * column-type map. The public GetXmlValues opens the file through the retrying GetXmlTextReader,
 * then the private overload streams nodes and hands each element's text to AddXmlValue for
 * conversion by declared type. A bad value is stored as null and a broken file ends reading,
 * keeping what was gathered.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Security;
using System.Xml;

public class XmlHelper
{
    /// <summary>
    /// Names missing from columnTypes are ignored; a repeated name overwrites the earlier value.
    /// </summary>
    internal static void AddXmlValue(IDictionary<string, object> values, IDictionary<string, string> columnTypes, string name, string value)
    {
        // A name in double quotes is matched and stored without them.
        if (name.StartsWith("\"", StringComparison.Ordinal) && name.EndsWith("\"", StringComparison.Ordinal))
        {
            name = name.Substring(1, name.Length - 2);
        }
        string columnType = null;
        object typedValue = null;
        try
        {
            if (columnTypes.TryGetValue(name, out columnType))
            {
                // Placeholders become null whatever the column type.
                if (string.Equals(value, "N/A", StringComparison.Ordinal) || string.Equals(value, "NaN", StringComparison.Ordinal))
                {
                    typedValue = null;
                }
                else if (value != null)
                {
                    switch (columnType)
                    {
                        case "String":
                            typedValue = value;
                            break;
                        case "Integer":
                            // "1,250" gives 1250 and "12.0" gives 12; "12.5" fails here and in
                            // XmlConvert.ToInt32, whose FormatException stores null.
                            value = value.Replace(",", "");
                            long number;
                            if (long.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, out number))
                            {
                                typedValue = number;
                            }
                            else
                            {
                                typedValue = XmlConvert.ToInt32(value);
                            }
                            break;
                        case "Double":
                            typedValue = XmlConvert.ToDouble(value);
                            break;
                        case "Percent":
                            // "4.5%" gives 0.045.
                            typedValue = XmlConvert.ToDouble(value.Replace("%", "")) / 100.0;
                            break;
                        case "DateTime":
                            typedValue = XmlConvert.ToDateTime(value, "M/d/yyyy");
                            break;
                        case "DateTimeSQL":
                            typedValue = XmlConvert.ToDateTime(value, "yyyy-MM-dd");
                            break;
                        case "TimeSpan":
                            // Keeps only the time of day on DateTime.MinValue's date: "9:30AM"
                            // becomes 09:30.
                            typedValue = DateTime.MinValue.Date.Add(XmlConvert.ToDateTime(value, "h:mmtt").TimeOfDay);
                            break;
                        default:
                            typedValue = value;
                            break;
                    }
                }
                else if (Operators.CompareString(columnType, "String", false) == 0)
                {
                    typedValue = string.Empty;
                }
                else
                {
                    typedValue = null;
                }
                values[name] = typedValue;
            }
        }
        catch (NullReferenceException ex)
        {
            // A failed conversion still stores the name, with a null value.
            ProjectData.SetProjectError(ex);
            ProjectData.ClearProjectError();
            values[name] = null;
        }
        catch (ArgumentNullException ex)
        {
            ProjectData.SetProjectError(ex);
            ProjectData.ClearProjectError();
            values[name] = null;
        }
        catch (FormatException ex)
        {
            ProjectData.SetProjectError(ex);
            ProjectData.ClearProjectError();
            values[name] = null;
        }
        catch (OverflowException ex)
        {
            ProjectData.SetProjectError(ex);
            ProjectData.ClearProjectError();
            values[name] = null;
        }
    }

    /// <summary>
    /// Three attempts, waiting 100 ms only after general IO errors; null if all fail. The caller
    /// must Close the returned reader.
    /// </summary>
    internal static XmlTextReader GetXmlTextReader(string fileName)
    {
        int attempt = 0;
        do
        {
            try
            {
                XmlTextReader reader = new XmlTextReader(fileName, File.OpenRead(fileName));
                reader.DtdProcessing = DtdProcessing.Ignore;
                return reader;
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
                ProjectData.SetProjectError(ex);
                System.Threading.Thread.Sleep(100);
                ProjectData.ClearProjectError();
            }
            attempt++;
        }
        while (attempt <= 2);
        return null;
    }

    /// <summary>
    /// Each text node is credited to the most recently opened element, whatever its depth, so
    /// nesting is lost; empty elements such as &lt;Sector/&gt; pass a null value.
    /// </summary>
    private static void GetXmlValues(XmlTextReader reader, IDictionary<string, object> values, IDictionary<string, string> columnTypes)
    {
        string name = null;
        while (reader.Read())
        {
            switch (reader.NodeType)
            {
                case XmlNodeType.Element:
                    name = reader.Name;
                    if (reader.IsEmptyElement)
                    {
                        AddXmlValue(values, columnTypes, name, null);
                    }
                    break;
                case XmlNodeType.Text:
                    AddXmlValue(values, columnTypes, name, reader.Value);
                    break;
            }
        }
    }

    /// <summary>
    /// An unopenable file leaves values untouched; malformed XML or a read error stops early but
    /// keeps values already added, and the reader is closed either way.
    /// </summary>
    internal static void GetXmlValues(string fileName, IDictionary<string, object> values, IDictionary<string, string> columnTypes)
    {
        XmlTextReader reader = GetXmlTextReader(fileName);
        if (reader != null)
        {
            try
            {
                GetXmlValues(reader, values, columnTypes);
            }
            catch (XmlException ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
            catch (IOException ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
            finally
            {
                if (reader != null)
                {
                    reader.Close();
                }
            }
        }
    }
}
