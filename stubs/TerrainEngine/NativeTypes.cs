// Stand-in for the native types of the maker's terrain engine that 003 handles by pointer: each
// handle struct is a small block of unmanaged memory whose address the engine maps to its object.
using System.Runtime.InteropServices;

/// <summary>A point as the engine lays it out: x, y and z at byte offsets 0, 8 and 16.</summary>
[StructLayout(LayoutKind.Sequential)]
public struct _dPoint3d
{
    public double x;
    public double y;
    public double z;
}

/// <summary>Handle of a terrain model.</summary>
public struct IBcDTM { private int handle; }

/// <summary>Handle of the input (editing) side of a terrain model.</summary>
public struct IBcDTMInput { private int handle; }

/// <summary>Handle of a feature of a terrain model.</summary>
public struct IBcDTMFeature { private int handle; }

/// <summary>Handle of a line draped on a terrain model.</summary>
public struct IBcDTMDrapedLine { private int handle; }

/// <summary>One row of the side-slope table (272 bytes, filled by 003's DTMSideSlopeInput).</summary>
[StructLayout(LayoutKind.Sequential, Size = 272)]
public struct DTM_SIDE_SLOPE_TABLE { private int first; }
