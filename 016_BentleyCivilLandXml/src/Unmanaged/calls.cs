using System;
using System.Runtime.InteropServices;

using Bentley.Civil.DTM;

namespace Bentley.Civil.LandXml.Unmanaged
{
	/// <summary>
	/// callback for browsing of landxml surfaces
	/// </summary>
	/// <param name="pDtmInput"></param>
	/// <param name="fileName"></param>
	[UnmanagedFunctionPointerAttribute (CallingConvention.Winapi)]
	internal delegate int USurfaceBrowsing(
		IntPtr pDtmInput, 
		[MarshalAs(UnmanagedType.LPWStr)]
		string fileName);

	/// <summary>
	/// callback for browsing of landxml surfaces with
	/// the possibility to determine if the surface should be imported or not
	/// </summary>
	[UnmanagedFunctionPointerAttribute (CallingConvention.Winapi)]
    internal delegate bool USurfaceBrowsingImport(
        [MarshalAs(UnmanagedType.LPWStr)]
        string surfaceName
        );
}

namespace Bentley.Civil.LandXml
{
	/// <summary>
	/// callback for surface browsing
	/// </summary>
	internal delegate Int32 SurfaceBrowsing(DTM.DTM dtmInput, 
		[MarshalAs(UnmanagedType.LPWStr)]
		string fileName);
}
