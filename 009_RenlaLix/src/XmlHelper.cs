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
        catch (NullReferenceException exception)
        {
            ProjectData.SetProjectError(exception);
            NullReferenceException exception2 = exception;
            ProjectData.ClearProjectError();
            values[name] = null;
        }
        catch (ArgumentNullException exception3)
        {
            ProjectData.SetProjectError(exception3);
            ArgumentNullException exception4 = exception3;
            ProjectData.ClearProjectError();
            values[name] = null;
        }
        catch (FormatException exception5)
        {
            ProjectData.SetProjectError(exception5);
            FormatException exception6 = exception5;
            ProjectData.ClearProjectError();
            values[name] = null;
        }
        catch (OverflowException exception7)
        {
            ProjectData.SetProjectError(exception7);
            OverflowException exception8 = exception7;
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
            catch (FileNotFoundException exception)
            {
                ProjectData.SetProjectError(exception);
                FileNotFoundException ex = exception;
                ProjectData.ClearProjectError();
            }
            catch (DirectoryNotFoundException exception2)
            {
                ProjectData.SetProjectError(exception2);
                DirectoryNotFoundException exception3 = exception2;
                ProjectData.ClearProjectError();
            }
            catch (NotSupportedException exception4)
            {
                ProjectData.SetProjectError(exception4);
                NotSupportedException exception5 = exception4;
                ProjectData.ClearProjectError();
            }
            catch (UnauthorizedAccessException exception6)
            {
                ProjectData.SetProjectError(exception6);
                UnauthorizedAccessException exception7 = exception6;
                ProjectData.ClearProjectError();
            }
            catch (SecurityException exception8)
            {
                ProjectData.SetProjectError(exception8);
                SecurityException exception9 = exception8;
                ProjectData.ClearProjectError();
            }
            catch (IOException exception10)
            {
                ProjectData.SetProjectError(exception10);
                IOException exception11 = exception10;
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
            catch (XmlException exception)
            {
                ProjectData.SetProjectError(exception);
                XmlException exception2 = exception;
                ProjectData.ClearProjectError();
            }
            catch (IOException exception3)
            {
                ProjectData.SetProjectError(exception3);
                IOException exception4 = exception3;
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
