/*
 * Extends the second contract under a further GUID with a call that takes a caller-supplied
 * string-to-string dictionary.
 */
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace RenlaLix
{
    [ComVisible(true)]
    [Guid("58451B0E-10A7-44E4-B91A-A06E42A95579")]
    public interface IDataProvider3 : IDataProvider2
    {
        void GetSynonyms(IDictionary<string, string> synonyms);
    }
}
