using Bentley.Geometry;
using Bentley.Civil.DTM;
using Bentley.Civil.DTM.Internal;

namespace Bentley.Civil.DTM
{
	/// <summary>
	/// Class used to define a side slope input point.  Once created, it can be added to a
	/// side slope input point list.
	/// </summary>
	public class DTMSideSlopeInputPoint
	{
		/// <summary>
		/// Only the start point, the tie DTM and the cut and fill slopes are set by the
		/// constructor; every other field keeps its default (zero, false, null or the first enum
		/// value) until a setter is called.
		/// </summary>
		private DPoint3d				m_startPoint;
		private	DTMSideSlopeRadialOption m_radialOption;
		private DTMSideSlopeOption		m_option;
		/// <summary>
		/// May be null, in which case the side slope is not limited to any DTM.
		/// </summary>
		private	DTM						m_slopeToDTM;
		private double					m_toElevation;
		private double					m_toDeltaElevation;
		private double					m_toHorizontalDistance;
		private double					m_cutSlope;
		private double					m_fillSlope;

		/// <summary>
		/// This option and the cut/fill DTM below only matter when a cut/fill DTM is supplied to
		/// override the calculated cut/fill values.
		/// </summary>
		private DTMSideSlopeCutFillOption m_cutFillOption;
		private DTM						  m_cutFillDTM;

		/// <summary>
		/// The forced slope is read only while this flag is true; leaving it false keeps
		/// ForcedSlope unused even when it is non-zero.
		/// </summary>
		private bool					  m_isSlopeForced;
		private double					  m_forcedSlope;

		/// <summary>
		/// Constructor for a DTMSideSlopeInputPoint.  Only sets the starting point, and the optional DTM
		/// the side slopes tie to.  Also establishes the cut and fill slopes to
		/// be used in determing the limit.  All other parameters are optional and must be explicitly set.
		/// </summary>
		/// <param name="startPoint">X, Y and elevation coordinates of the origination point.  This is the only requied point.</param>
		/// <param name="slopeToDTM">Limits the side slope feature to this DTM.  Can be null.</param>
		/// <param name="cutSlope">Cut slope to be used in determining the limit.</param>
		/// <param name="fillSlope">Fill slope to be used in determing the limit.</param>
		internal DTMSideSlopeInputPoint ( DPoint3d startPoint, DTM slopeToDTM, double cutSlope, double fillSlope )
		{
			// The start point is a value type, so the stored copy does not change if the caller
			// later changes its own point.
			m_startPoint = startPoint;
			m_slopeToDTM = slopeToDTM;
			// Cut and fill slopes have no setters and are fixed for the life of the point.
			m_cutSlope = cutSlope;
			m_fillSlope = fillSlope;
		}

		/// <summary>
		/// Returns the X, Y and Elevation point where this point will start.
		/// </summary>
		public DPoint3d StartPoint
		{
			get { return m_startPoint; }
		}

		/// <summary>
		/// Returns a DTM the side slopes must tie to, or null if not used.
		/// </summary>
		public DTM SlopeToDTM
		{
			get { return m_slopeToDTM; }
		}

		/// <summary>
		/// Sets a cut/fill DTM to be used to determine the cut/fill surface.  This
		/// is only used to override calculated cut/fill values.
		/// </summary>
		public DTM CutFillDTM
		{
			get { return m_cutFillDTM; }
			set { m_cutFillDTM = value; }
		}

		/// <summary>
		/// Sets an option to be used for radial side slopes.
		/// </summary>
		public DTMSideSlopeRadialOption RadialOption
		{
			get { return m_radialOption; }
			set { m_radialOption = value; }
		}

		/// <summary>
		/// Sets a specific option which guides how the slope from this vertex should be calculated.
		/// </summary>
		public DTMSideSlopeOption SideSlopeOption
		{
			get { return m_option; }
			set { m_option = value; }
		}

		/// <summary>
		/// Sets an elevation value to be used when the DTMSideSlopeOption "ElevationAndSlope" is used.
		/// </summary>
		public double ToElevation
		{
			get { return m_toElevation; }
			set { m_toElevation = value; }
		}

		/// <summary>
		/// Sets an elevation delta to be used if the DTMSideSlopeOption "ElevationAndSlope" is used.
		/// </summary>
		public double ToDeltaElevation
		{
			get { return m_toDeltaElevation; }
			set { m_toDeltaElevation = value; }
		}

		/// <summary>
		/// Sets a horizontal distance to be used when the DTMSideSlopeOption "ElevationAndSlope" or
		/// "DistanceAndSlope".
		/// </summary>
		public double ToHorizontalDistance
		{
			get { return m_toHorizontalDistance; }
			set { m_toHorizontalDistance = value; }
		}

		/// <summary>
		/// The default Cut slope to be used.  This can be overridden by a DTM.
		/// </summary>
		public double CutSlope
		{
			// Read-only default, which a cut/fill DTM can override.
			get { return m_cutSlope; }
		}

		/// <summary>
		/// The default Fill slope to be used.  This can be overridden by a DTM.
		/// </summary>
		public double FillSlope
		{
			get { return m_fillSlope; }
		}

		/// <summary>
		/// Sets an option used when a CutFillDTM is used to override the cut/fill determination.
		/// </summary>
		public DTMSideSlopeCutFillOption CutFillSlopeOption
		{
			get { return m_cutFillOption; }
			set { m_cutFillOption = value; }
		}

		/// <summary>
		/// Determines whether or not the forced slope is to be used.
		/// </summary>
		public bool IsSlopeForced
		{
			get { return m_isSlopeForced; }
			set { m_isSlopeForced = value; }
		}

		/// <summary>
		/// The slope to be forced if IsSlopeForced is set to true.
		/// </summary>
		public double ForcedSlope
		{
			// Has no effect unless IsSlopeForced is true.
			get { return m_forcedSlope; }
			set { m_forcedSlope = value; }
		}
	}
}
