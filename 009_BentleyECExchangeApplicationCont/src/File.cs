/*
 * Declares a parameterless void delegate type and a sequential struct for shell file-information
 * interop, whose display name and type name are marshaled inline as fixed character buffers of 260
 * and 80.
 */
using System;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using System.Security.Cryptography;
using System.Security.Principal;
using Bentley.Exceptions;

namespace Bentley.ECExchangeApplication.Controls
    {
    internal delegate void Procedure ();

#region SHFILEINFO

    internal struct SHFILEINFO
        {
        public IntPtr hIcon;
        public IntPtr iIcon;
        public uint dwAttributes;
        [MarshalAs (UnmanagedType.ByValTStr, SizeConst = 260)]
        public string szDisplayName;
        [MarshalAs (UnmanagedType.ByValTStr, SizeConst = 80)]
        public string szTypeName;
        };

#endregion
    }
