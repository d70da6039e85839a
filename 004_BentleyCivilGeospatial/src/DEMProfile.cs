using System.IO;
using System.Collections;

namespace Bentley.Civil.Geospatial
{
	/// <summary>
	/// A single elevation profile of a DEM.
	/// </summary>
	public class DEMProfile
	{
		public DEMProfile()
		{
			
		}

		

		#region public fields and methods
		#region Profile data access

		public long RowNumber
		{
			get { return this.mRow; }
			set { this.mRow = value; }
		}

		public long ColumnNumber
		{
			get { return this.mColumn; }
			set { this.mColumn = value; }
		}

		public long NumberOfElevations
		{
			get { return this.mNumberElevations; }
			set { this.mNumberElevations = value; }
		}

		public DEMPoint ProfileLocation
		{
			get { return this.mProfileLocation; }
			set { this.mProfileLocation = value; }
		}

		public double LocalDatumElevation
		{
			get { return this.mLocalDatumElev; }
			set { this.mLocalDatumElev = value; }
		}

		public double MinimumElevation
		{
			get { return this.mMinElev; }
			set { this.mMinElev = value; }
		}

		public double MaximumElevation
		{
			get { return this.mMaxElev; }
			set { this.mMaxElev = value; }
		}

		public ArrayList Elevations
		{
			get { return this.mElevationList; }
		}

		public int ReadProfile(ref StreamReader s)
		{
			string staging = string.Empty;
			DEMUtility.GetRecord( ref s, ref staging, 1024);

			this.mRow = DEMUtility.GetLong(staging, 0, 6);
			this.mColumn = DEMUtility.GetLong(staging, 6, 6);
			this.mNumberElevations = DEMUtility.GetLong(staging, 12, 6);

			double startX = 0;
			double startY = 0;

			// profile starting x (easting) coordinate
			DEMUtility.GetDouble(staging, 24, 24, ref startX);

			// profile starting y (northing) coordinate
			DEMUtility.GetDouble(staging, 48, 24, ref startY);
			this.mProfileLocation.SetXY( startX, startY);

			DEMUtility.GetDouble(staging, 72, 24, ref this.mLocalDatumElev);
			DEMUtility.GetDouble(staging, 96, 24, ref this.mMinElev);
			DEMUtility.GetDouble(staging, 120, 24, ref this.mMaxElev);
			this.mElevationList.Clear();

			// store the elevations - maybe should store only those that are not the special "outside the DEM area" value
			long iter =0;
			while ( iter < 146 && iter < mNumberElevations )
			{
				this.mElevationList.Add(DEMUtility.GetLong(staging, 144 + iter * 6, 6));
				iter++;
			}

			
			while ( iter < this.mNumberElevations )
			{
				long rest = (iter - 146) % 170;
				if ( rest == 0 )
				{
					DEMUtility.GetRecord(ref s, ref staging, 1024);
				}

				this.mElevationList.Add( DEMUtility.GetLong( staging, (rest * 6), 6) );
				iter++;
			}  // while - get elevations from subsequent 1024-char records
			
			return 0;
		}  // ReadProfile


		#endregion // Profile data access
		#endregion  // public fields and methods

		#region private fields and methods

		#region private fields

		private long		mRow;		// profile number
		private long		mColumn;	// column number
		
		/// <summary>
		/// The count of elevations in the file (may include the special skipped area outside the DEM)
		/// </summary>
		private long		mNumberElevations;	


		private double		mLocalDatumElev;	// arbitrary datum
		private double		mMinElev;
		private double		mMaxElev;
		private DEMPoint	mProfileLocation = new DEMPoint();
		private ArrayList	mElevationList = new ArrayList();


		#endregion // private fields

		#endregion  // private fields and methods

	}  // class DEMProfile
}
