/*
 * Declares the provider contracts in three layers. IDataProvider builds a cache key and a download
 * URL and parses a downloaded file into values, IDataProvider2 adds Initialize with settings, and
 * IDataProvider3 adds GetSynonyms for column aliases.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace RenlaLix {
    [Guid("58451B0E-10A7-44E4-B91A-A06E42A95575"), ComVisible(false)]
    public interface IDataProvider {        
        string GetDataKey(IList<string> keys);
        int GetDataFromFile(IList<string> keys, IDictionary<string, object> values, string fileName);
        string GetDataUrl(IList<string> keys);
    }

    [Guid("58451B0E-10A7-44E4-B91A-A06E42A95578"), ComVisible(false)]
    public interface IDataProvider2 : IDataProvider {
        void Initialize(IDictionary<string, object> settings);
    }

    [Guid("58451B0E-10A7-44E4-B91A-A06E42A95579"), ComVisible(false)]
    public interface IDataProvider3 : IDataProvider2 {
        void GetSynonyms(IDictionary<string, string> synonyms);
    }
}
