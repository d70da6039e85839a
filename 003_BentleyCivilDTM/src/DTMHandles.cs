using System;
using Bentley.Civil.DTM;

namespace Bentley.Civil.DTM
{
	/// <summary>
	/// Undocumented class
	/// </summary>
	public class DTMHandles
	{
        /// <summary>
        /// Undocumented Field
        /// </summary>
        public IntPtr Header;
        /// <summary>
        /// Undocumented Field
        /// </summary>
        public int HeaderSize;
        /// <summary>
        /// Undocumented Field
        /// </summary>
        public IntPtr[] FeatureArrays;
        /// <summary>
        /// Undocumented Field
        /// </summary>
        public int FeatureArraysSize = 0;
        /// <summary>
        /// Undocumented Field
        /// </summary>
        public int LastFeatureArraysSize;
        /// <summary>
        /// Undocumented Field
        /// </summary>
        public IntPtr[] PointArrays;
        /// <summary>
        /// Undocumented Field
        /// </summary>
        public int PointArraysSize;
        /// <summary>
        /// Undocumented Field
        /// </summary>
        public int LastPointArraysSize;
        /// <summary>
        /// Undocumented Field
        /// </summary>
        public IntPtr[] NodeArrays;
        /// <summary>
        /// Undocumented Field
        /// </summary>
        public int NodeArraysSize;
        /// <summary>
        /// Undocumented Field
        /// </summary>
        public int LastNodeArraysSize;
        /// <summary>
        /// Undocumented Field
        /// </summary>
        public IntPtr[] FListArrays;
        /// <summary>
        /// Undocumented Field
        /// </summary>
        public int FListArraysSize;
        /// <summary>
        /// Undocumented Field
        /// </summary>
        public int LastFListArraysSize;
        /// <summary>
        /// Undocumented Field
        /// </summary>
        public IntPtr[] CListArrays;
        /// <summary>
        /// Undocumented Field
        /// </summary>
        public int CListArraysSize;
        /// <summary>
        /// Undocumented Field
        /// </summary>
        public int LastCListArraysSize;
    }
}
