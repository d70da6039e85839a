using Bentley.Geometry;
using Bentley.Civil.DTM;
using Bentley.Civil.DTM.Internal;

namespace Bentley.Civil.DTM
{
	/// <summary>
	/// The result of the DrapeVector, DrapeVectorWithDirection and DrapePoint functions.
	/// </summary>
	public class DTMDrapedPoint
	{
		private double		_elevation;
		private double		_slope;
		private double		_aspect;
		private DPoint3d[]	_triangle;
		/// <summary>
		/// Stored as a raw int and cast to DTMDrapedPointCode on every read; a value outside the
		/// enum's defined members still casts without error.
		/// </summary>
		private int			_drapedType;
		private DPoint3d	_point;

		/// <summary>
		/// Returns the code specifying which kind of drape value was returned.
		/// </summary>
		public DTMDrapedPointCode Code
		{
			get { return (DTMDrapedPointCode) _drapedType; }
		}

		/// <summary>
		/// Returns the slope if the code is Triangle, otherwise 0.
		/// </summary>
		public double Slope
		{
			// Slope, aspect and the triangle come only from a Triangle result; any other code
			// gives 0 or null so stale values are never exposed.
			get { return (DTMDrapedPointCode.Triangle == (DTMDrapedPointCode) _drapedType) ? _slope : 0.0; }
		}

		/// <summary>
		/// Returns the aspect
		/// </summary>
		public double Aspect
		{
			get { return (DTMDrapedPointCode.Triangle == (DTMDrapedPointCode) _drapedType) ? _aspect : 0.0; }
		}

		/// <summary>
		/// Returns the X and Y values for the Triangle point or the vertex.
		/// </summary>
		public DPoint3d Coordinates
		{
			get 
			{
				DTMDrapedPointCode type = (DTMDrapedPointCode)_drapedType;
				// X and Y always come from the stored point; Z is the draped elevation, not the
				// point's own Z.
				DPoint3d point = new DPoint3d(_point.X, _point.Y, _elevation);
				switch (type)
				{
					case DTMDrapedPointCode.Triangle:
					case DTMDrapedPointCode.PointOrSide:
						// point has already been set
						break;
					// For codes other than Triangle and PointOrSide the elevation is not
					// meaningful, so Z is reported as 0.0.
					default:
						point.Z = 0.0;
						break;
				}
				return point;
			}
		}

		/// <summary>
		/// Returns the triangle that contains the intersection, or null if the code is not Triangle.
		/// </summary>
		public DPoint3d[] Triangle
		{
			// The stored array is returned by reference, so a caller can change the result's
			// triangle.
			get { return ((DTMDrapedPointCode.Triangle == (DTMDrapedPointCode) _drapedType) ? _triangle : null); }
		}

		internal DTMDrapedPoint ( double elevation, double slope, double aspect,
            DPoint3d[] triangle, int drapedType, DPoint3d point )
		{
			_elevation = elevation;
			_slope = slope;
			_aspect = aspect;
			_triangle = triangle;
			_drapedType = drapedType;
			_point = point;
		}
	}
}
