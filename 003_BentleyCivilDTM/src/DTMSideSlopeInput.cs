/*
 * Collects side-slope input points in an ordered list and turns them into one unmanaged table. The
 * constructor captures settings such as direction, corner handling and tolerances once. The
 * helpers then add, insert or remove points, and each helper builds a DTMSideSlopeInputPoint from
 * a start point, a target DTM and cut/fill slopes. CreateSideSlopeInputTable walks the list in
 * order and writes each point's values at fixed byte offsets, so list order becomes table order.
 */
using System.Collections;
using System.Collections.Generic;
using System.Reflection;
using Bentley.Geometry;

namespace Bentley.Civil.DTM {
	/// <summary>
	/// Derives from CollectionBase, so Count, Clear and RemoveAt come from the base class and act
	/// on the same InnerList that the point helpers use.
	/// </summary>
	[DefaultMember("Item")]
	public class DTMSideSlopeInput : CollectionBase
	{
		private DTMSideSlopeDirection m_direction;

		private DTMSideSlopeCornerOption m_cornerOption;

		private DTMSideSlopeStrokeCornerOption m_strokeCornerOption;

		private double m_cornerStrokeTolearance;

		private double m_pointToPointTolerance;

		private long m_breakLineUserTag;

		private long m_sideSlopeElementUserTag;

		/// <summary>
		/// Copies each setting into its field without any range or null check. The point list
		/// starts empty.
		/// </summary>
		public DTMSideSlopeInput(DTMSideSlopeDirection direction, DTMSideSlopeCornerOption cornerOption, DTMSideSlopeStrokeCornerOption strokeCornerOption, double cornerStrokeTolearance, double pointToPointTolerance, long breakTag, long sideSlopeTag)
		{
			m_direction = direction;
			m_cornerOption = cornerOption;
			m_strokeCornerOption = strokeCornerOption;
			m_cornerStrokeTolearance = cornerStrokeTolearance;
			m_pointToPointTolerance = pointToPointTolerance;
			m_breakLineUserTag = breakTag;
			m_sideSlopeElementUserTag = sideSlopeTag;
		}

		/// <summary>
		/// Appends the point, so it gets index Count-1 and becomes the last table record. It
		/// returns the point so the caller can set more properties, and those changes show up in a
		/// table built later because the list holds the same object.
		/// </summary>
		public DTMSideSlopeInputPoint AddPoint(DPoint3d startPoint, DTM slopeToDTM, double cutSlope, double fillSlope)
		{
			DTMSideSlopeInputPoint dTMSideSlopeInputPoint = new DTMSideSlopeInputPoint(startPoint, slopeToDTM, cutSlope, fillSlope);
			InnerList.Add(dTMSideSlopeInputPoint);
			return dTMSideSlopeInputPoint;
		}

		/// <summary>
		/// Inserts before the given index, shifting later points up; with three points, index 1
		/// moves the old points 1 and 2 to 2 and 3. An index equal to Count appends, while a
		/// negative index or one above Count makes ArrayList throw ArgumentOutOfRangeException.
		/// </summary>
		public DTMSideSlopeInputPoint InsertPoint(int index, DPoint3d startPoint, DTM slopeToDTM, double cutSlope, double fillSlope)
		{
			DTMSideSlopeInputPoint dTMSideSlopeInputPoint = new DTMSideSlopeInputPoint(startPoint, slopeToDTM, cutSlope, fillSlope);
			InnerList.Insert(index, dTMSideSlopeInputPoint);
			return dTMSideSlopeInputPoint;
		}

		/// <summary>
		/// Uses ArrayList.Remove, which drops only the first matching element. A point not in the
		/// list, or null, leaves the list unchanged and raises no error.
		/// </summary>
		public void RemovePoint(DTMSideSlopeInputPoint sideSlopePoint)
		{
			InnerList.Remove(sideSlopePoint);
		}

		/// <summary>
		/// Same as AddPoint, except SideSlopeOption is set to ToTin before the point is appended.
		/// </summary>
		public DTMSideSlopeInputPoint AddRadialToSurface(DPoint3d startPoint, DTM slopeToDTM, double cutSlope, double fillSlope)
		{
			DTMSideSlopeInputPoint dTMSideSlopeInputPoint = new DTMSideSlopeInputPoint(startPoint, slopeToDTM, cutSlope, fillSlope);
			dTMSideSlopeInputPoint.SideSlopeOption = DTMSideSlopeOption.ToTin;
			InnerList.Add(dTMSideSlopeInputPoint);
			return dTMSideSlopeInputPoint;
		}

		/// <summary>
		/// Passes cutFillDTM both as the slope-to surface and as CutFillDTM. When it is non-null,
		/// the table slots at offsets 32 and 84 are therefore filled from the same DTM.
		/// </summary>
		public DTMSideSlopeInputPoint AddRadialToCutFillSurface(DPoint3d startPoint, double cutSlope, double fillSlope, DTM cutFillDTM, DTMSideSlopeCutFillOption cutFillOption)
		{
			DTMSideSlopeInputPoint dTMSideSlopeInputPoint = new DTMSideSlopeInputPoint(startPoint, cutFillDTM, cutSlope, fillSlope);
			dTMSideSlopeInputPoint.SideSlopeOption = DTMSideSlopeOption.ToTin;
			dTMSideSlopeInputPoint.CutFillDTM = cutFillDTM;
			dTMSideSlopeInputPoint.CutFillSlopeOption = cutFillOption;
			InnerList.Add(dTMSideSlopeInputPoint);
			return dTMSideSlopeInputPoint;
		}

		/// <summary>
		/// Requests count records of 272 bytes each from Module1.bcMem_calloc and returns null when
		/// that call returns null. The block is not released here. With an empty list the loop is
		/// skipped, and any non-null pointer from the allocation is returned untouched.
		/// </summary>
		private unsafe DTM_SIDE_SLOPE_TABLE* CreateSideSlopeInputTable()
		{
			int count = InnerList.Count;
			DTM_SIDE_SLOPE_TABLE* ptr = (DTM_SIDE_SLOPE_TABLE*)(void*)Module1.bcMem_calloc((uint)count, 272u);
			if (ptr == null)
			{
				return null;
			}
			int num = 0;
			if (0 < count)
			{
				// Record writes start 72 bytes past the block start. All offsets written in the
				// loop are relative to this moving position.
				DTM_SIDE_SLOPE_TABLE* ptr2 = (DTM_SIDE_SLOPE_TABLE*)((long)ptr + 72L);
				do
				{
					// Reads the point's properties at this moment, so table contents reflect the
					// point's state when the table is built, not when the point was added.
					DTMSideSlopeInputPoint dTMSideSlopeInputPoint = InnerList[num] as DTMSideSlopeInputPoint;
					*(int*)((long)ptr2 + 88L) = 0;
					*(double*)ptr2 = dTMSideSlopeInputPoint.StartPoint.X;
					*(double*)((long)ptr2 + 8L) = dTMSideSlopeInputPoint.StartPoint.Y;
					*(double*)((long)ptr2 + 16L) = dTMSideSlopeInputPoint.StartPoint.Z;
					*(int*)((long)ptr2 + 24L) = (int)dTMSideSlopeInputPoint.RadialOption;
					*(int*)((long)ptr2 + 28L) = (int)dTMSideSlopeInputPoint.SideSlopeOption;
					// The DTM slots at offsets 32 and 84 are written only when that DTM is set;
					// otherwise they keep whatever the allocation left there.
					if (dTMSideSlopeInputPoint.SlopeToDTM != null)
					{
						*(int*)((long)ptr2 + 32L) = Module1.rw(dTMSideSlopeInputPoint.SlopeToDTM.BcDTM);
					}
					*(double*)((long)ptr2 + 40L) = dTMSideSlopeInputPoint.ToElevation;
					*(double*)((long)ptr2 + 48L) = dTMSideSlopeInputPoint.ToDeltaElevation;
					*(double*)((long)ptr2 + 56L) = dTMSideSlopeInputPoint.ToHorizontalDistance;
					*(double*)((long)ptr2 + 64L) = dTMSideSlopeInputPoint.CutSlope;
					*(double*)((long)ptr2 + 72L) = dTMSideSlopeInputPoint.FillSlope;
					*(int*)((long)ptr2 + 80L) = (int)dTMSideSlopeInputPoint.CutFillSlopeOption;
					if (dTMSideSlopeInputPoint.CutFillDTM != null)
					{
						*(int*)((long)ptr2 + 84L) = Module1.rw(dTMSideSlopeInputPoint.CutFillDTM.BcDTM);
					}
					*(int*)((long)ptr2 + 92L) = (dTMSideSlopeInputPoint.IsSlopeForced ? 1 : 0);
					*(double*)((long)ptr2 + 96L) = dTMSideSlopeInputPoint.ForcedSlope;
					*(int*)((long)ptr2 + 104L) = 0;
					*(double*)((long)ptr2 + 112L) = 0.0;
					*(int*)((long)ptr2 + 120L) = 0;
					*(int*)((long)ptr2 + 124L) = 0;
					*(double*)((long)ptr2 + 128L) = 0.0;
					*(int*)((long)ptr2 + 136L) = 0;
					*(double*)((long)ptr2 + 144L) = 0.0;
					*(int*)((long)ptr2 + 152L) = 0;
					*(double*)((long)ptr2 + 160L) = 0.0;
					*(double*)((long)ptr2 + 168L) = 0.0;
					*(int*)((long)ptr2 + 176L) = 0;
					*(double*)((long)ptr2 + 184L) = 0.0;
					*(double*)((long)ptr2 + 192L) = 0.0;
					// The list index and write position advance together, so record i starts at
					// byte 72 + 272*i; for example, the third point (i = 2) starts at byte 616.
					num++;
					ptr2 = (DTM_SIDE_SLOPE_TABLE*)((long)ptr2 + 272L);
				}
				while (num < count);
			}
			// Returns the start of the block, not the position of the first record.
			return ptr;
		}
	}
}
