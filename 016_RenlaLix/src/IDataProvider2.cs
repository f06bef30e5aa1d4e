/*
 * Extends the COM provider contract with an Initialize call that receives a dictionary of
 * settings.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace RenlaLix
{
    [ComImport]
    [Guid("58451B0E-10A7-44E4-B91A-A06E42A95578")]
    public interface IDataProvider2 : IDataProvider
    {
        void Initialize(IDictionary<string, object> settings);
    }
}
