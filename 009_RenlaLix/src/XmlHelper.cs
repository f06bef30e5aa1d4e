using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Runtime.CompilerServices;
using System.Security;
using System.Xml;

public class XmlHelper
{
    internal static void AddXmlValue(IDictionary<string, object> values, IDictionary<string, string> columnTypes, string name, string value)
    {
        if (name.StartsWith("\"", StringComparison.Ordinal) && name.EndsWith("\"", StringComparison.Ordinal))
        {
            name = name.Substring(1, name.Length - 2);
        }
        string str = null;
        object valueType = null;
        try
        {
            if (columnTypes.TryGetValue(name, out str))
            {
                if (string.Equals(value, "N/A", StringComparison.Ordinal) || string.Equals(value, "NaN", StringComparison.Ordinal))
                {
                    valueType = null;
                }
                else if (value != null)
                {
                    switch (str)
                    {
                        case "String":
                            valueType = value;
                            break;
                        case "Integer":
                            value = value.Replace(",", "");
                            long num;
                            if (long.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, out num))
                            {
                                valueType = num;
                            }
                            else
                            {
                                valueType = XmlConvert.ToInt32(value);
                            }
                            break;
                        case "Double":
                            valueType = XmlConvert.ToDouble(value);
                            break;
                        case "Percent":
                            valueType = XmlConvert.ToDouble(value.Replace("%", "")) / 100.0;
                            break;
                        case "DateTime":
                            valueType = XmlConvert.ToDateTime(value, "M/d/yyyy");
                            break;
                        case "DateTimeSQL":
                            valueType = XmlConvert.ToDateTime(value, "yyyy-MM-dd");
                            break;
                        case "TimeSpan":
                            valueType = DateTime.MinValue.Date.Add(XmlConvert.ToDateTime(value, "h:mmtt").TimeOfDay);
                            break;
                        default:
                            valueType = value;
                            break;
                    }
                }
                else if (Operators.CompareString(str, "String", false) == 0)
                {
                    valueType = string.Empty;
                }
                else
                {
                    valueType = null;
                }
                values[name] = RuntimeHelpers.GetObjectValue(valueType);
            }
        }
        catch (NullReferenceException ex)
        {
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

    internal static XmlTextReader GetXmlTextReader(string fileName)
    {
        int num;
        int num2 = 0;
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
            num = num2 + 1;
            num2 = num;
        }
        while (num <= 2);
        return null;
    }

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
