/*
 * Declares three COM-imported interfaces, each extending the last, for a provider that maps string
 * key lists to a key, a URL, or values read from a named file; later levels add a settings-based
 * initialize call and synonym lookup.
 */
using System;
using System.Runtime.InteropServices;
using System.Collections.Generic;

namespace RenlaLix
{
	/// <summary>
	/// interface RenlaLix.IDataProvider
	/// </summary>
	[Guid("58451B0E-10A7-44E4-B91A-A06E42A95575"), ComImport]
	public interface IDataProvider
	{
		/// <summary>
		/// For COM imports, method order sets the vtable slots, so reordering or inserting members
		/// breaks binding.
		/// </summary>
		[return: MarshalAs(UnmanagedType.BStr)]
		string GetDataKey([MarshalAs(UnmanagedType.Interface)] IList<string> keys);
		
		/// <summary>
		/// Values goes in as an interface for the provider to fill.
		/// </summary>
		int GetDataFromFile(
			[MarshalAs(UnmanagedType.Interface)] IList<string> keys,
			[MarshalAs(UnmanagedType.Interface)] 
			IDictionary<string,object> values,
			[MarshalAs(UnmanagedType.BStr)] 
			string fileName);
		
		[return: MarshalAs(UnmanagedType.BStr)]
		string GetDataUrl([MarshalAs(UnmanagedType.Interface)] IList<string> keys);
	}
	// theRenlaLix.IDataProvider2
	[Guid("58451B0E-10A7-44E4-B91A-A06E42A95578"), ComImport]
	public interface IDataProvider2 : IDataProvider
	{
		void Initialize([In] [MarshalAs(UnmanagedType.Interface)] 
		IDictionary<string, object> settings);
	}
	
	/// <summary>
	/// interface RenlaLix.IDataProvider3
	/// </summary>
	[Guid("58451B0E-10A7-44E4-B91A-A06E42A95579"), ComImport]
	public interface IDataProvider3 : IDataProvider2
	{
		/// <summary>
		/// [In][Out] marshals the dictionary both ways so provider changes reach the caller.
		/// </summary>
		void GetSynonyms([In] [Out] [MarshalAs(UnmanagedType.Interface)] 
		IDictionary<string, string> synonyms);
	}
}
