/*
 * COM contract for a data source: derive a cache key and a URL from request keys, and fill values
 * from a file.
 */
namespace RenlaLix
{
    using System;
    using System.Collections.Generic;
    using System.Runtime.InteropServices;

    [ComImport]
    [Guid("58451B0E-10A7-44E4-B91A-A06E42A95575")]
    public interface IDataProvider
    {
        string GetDataKey(IList<string> keys);
        int GetDataFromFile(IList<string> keys, IDictionary<string, object> values, string fileName);
        string GetDataUrl(IList<string> keys);
    }
}
