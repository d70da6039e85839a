/*
 * Carries a pond calculation's outcome as read-only values: whether it was calculated, plus
 * elevation, depth, area, volume and the dynamic features involved. All of them are set by an
 * internal constructor.
 */
using System;
using System.Runtime.InteropServices;

namespace Bentley.Civil.DTM
{
    public class PondCalculation
    {
        bool  pondCalculated;
        double pondElevation;
        double pondDepth;
        double pondArea;
        double pondVolume;
        DTMDynamicFeatureInfo[] pondFeatures;
        public bool Calculated
        {
            // The flag is marshalled to native code as one unsigned byte rather than the default
            // four-byte BOOL.
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return pondCalculated;
            }
        }
        public double Elevation
        {
            get
            {
                return pondElevation;
            }
        }
        public double Depth
        {
            get
            {
                return pondDepth;
            }
        }
        public double Area
        {
            get
            {
                return pondArea;
            }
        }
        public double Volume
        {
            get
            {
                return pondVolume;
            }
        }
        /// <summary>
        /// Array of Dyanmic Features involved in the Pond.
        /// </summary>
        public DTMDynamicFeatureInfo[] PondFeatures
        {
            get
            {
                return pondFeatures;
            }
        }

        /// <summary>
        /// Each argument is stored as given. The features array is kept by reference, so later
        /// changes the caller makes to it show through PondFeatures.
        /// </summary>
        internal PondCalculation([MarshalAs(UnmanagedType.U1)] bool calculated,
                                 double elevation, 
                                 double depth, 
                                 double area,
                                 double volume, 
                                 DTMDynamicFeatureInfo[] features)
        {
            pondCalculated = calculated;
            pondElevation = elevation;
            pondDepth = depth;
            pondArea = area;
            pondVolume = volume;
            pondFeatures = features;
        }
    }
}
