/*
 * Moves values between managed and native memory. Enum overloads write an enum as an int through a
 * pointer. Point-array overloads request a native buffer of 24 bytes per point from
 * Module1.bcMem_malloc, hand it back through the double pointer without freeing it, and fill it
 * through the single-point overloads, which copy X, Y and Z as three doubles.
 */
using Bentley.Geometry;
using System.Collections.Generic;

namespace Bentley.Civil.DTM
 {
    public class DTMHelpers
    {
        unsafe internal static void Copy (int* targetType, DTMFeatureType sourceType)
         {
            *targetType = (int) sourceType;
        }

        /// <summary>
        /// The enum's storage is reinterpreted as int*, so four bytes at targetType are
        /// overwritten.
        /// </summary>
        unsafe internal static void Copy (DTMFeatureType* targetType, int sourceType)
         {
            *(int*) targetType = sourceType;
        }

        unsafe internal static void Copy (int* targetType, DTMDynamicFeatureType sourceType)
         {
            *targetType = (int) sourceType;
        }

        unsafe internal static void Copy (DTMDynamicFeatureType* targetType, int sourceType)
         {
            *(int*) targetType = sourceType;
        }

        [System.Obsolete ("Use the other version of this method ... (that takes IEnumerable<DPoint3d>).")]
        unsafe internal static int Copy (_dPoint3d**              targetPtPP,
                                         System.Collections.ArrayList sourcePt)
         {
            // A null source yields a null buffer and a count of 0, with no allocation.
            if (null == sourcePt)
             {
                *targetPtPP = null;
                return 0;
            }

            int i = 0;
            int nPoint = sourcePt.Count;

            *targetPtPP = (_dPoint3d*) Module1.bcMem_malloc ((uint) (nPoint * 24));

            // Each element is unboxed to DPoint3d, so an ArrayList holding another type throws
            // InvalidCastException after the buffer has been allocated.
            foreach (DPoint3d point in sourcePt)
             {
                DPoint3d pt = point;
                Bentley.Civil.DTM.DTMHelpers.Copy (*targetPtPP + i,
                                                                     ref pt);
                ++i;
            }
            return nPoint;
        }

        unsafe internal static int Copy (_dPoint3d**               targetPtPP,
                                         System.Collections.Generic.IEnumerable <DPoint3d> sourcePt)
         {
            if (null == sourcePt)
             {
                *targetPtPP = null;
                return 0;
            }

            // The sequence is walked twice, here to count and below to copy, so it must yield the
            // same items on each pass; an empty sequence requests 0 bytes.
            int numPoints = 0;
            IEnumerator<DPoint3d> enumerator = sourcePt.GetEnumerator ();

            if (enumerator.MoveNext ())
             {
                do
                    ++numPoints;
                while (enumerator.MoveNext ());
            }
            *targetPtPP = (_dPoint3d*) Module1.bcMem_malloc ((uint) (numPoints * 24));

            int i = 0;

            foreach (DPoint3d point in sourcePt)
             {
                DPoint3d pt = point;
                Bentley.Civil.DTM.DTMHelpers.Copy (*targetPtPP + i,
                                                                     ref pt);
                ++i;
            }
            return numPoints;
        }

        /// <summary>
        /// Takes the count from the caller and does no null check; nPoint must not exceed
        /// sourcePt.Length, or indexing throws partway through the copy.
        /// </summary>
        unsafe internal static void Copy (_dPoint3d** targetPtPP,
                                          DPoint3d[]  sourcePt,
                                          int         nPoint)
         {
            *targetPtPP = (_dPoint3d*) Module1.bcMem_malloc ((uint) (nPoint * 24));

            int i = 0;
            // j is the byte offset of point i and steps by 24: point 2 starts at byte 48, and its
            // Z sits at byte 64.
            int j = 0;

            if (i < nPoint)
             {
                do
                 {
                    Bentley.Civil.DTM.DTMHelpers.Copy ((_dPoint3d*) ((byte*) *targetPtPP + j),
                                                                         ref
                                                                         sourcePt [i]);
                    ++i;
                    j += 24;
                }
                while (i < nPoint);
            }
        }

        /// <summary>
        /// Reads X, Y and Z from byte offsets 0, 8 and 16 of the native point.
        /// </summary>
        unsafe internal static void Copy (ref DPoint3d targetPt, _dPoint3d* sourcePt)
         {
            targetPt.X = *(double*) sourcePt;
            targetPt.Y = *(double*) ((byte*) sourcePt + 8);
            targetPt.Z = *(double*) ((byte*) sourcePt + 16);
        }

        unsafe internal static void Copy (_dPoint3d* targetPt, ref DPoint3d sourcePt)
         {
            *(double*) targetPt = sourcePt.X;
            *(double*) ((byte*) targetPt + 8) = sourcePt.Y;
            *(double*) ((byte*) targetPt + 16) = sourcePt.Z;
        }
    }
}
