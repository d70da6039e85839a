using System;
using System.Collections;
using System.IO;

namespace Bentley.Civil.Geospatial
{
	//	=========================================
	//	DEMGrid Class - The in-memory grid
	//	=========================================

	/// <summary>
	/// The in-memory elevation grid of a DEM.
	/// </summary>
	public class DEMGrid
	{
		#region Constructors

		public DEMGrid()
		{
			// mHeight/Width are unknown until the profiles are read
			this.mMissingDataValue = DEMConst.MissingDataValue;
			this.mFirstTime = true;
		}  // DEMGrid


		/// <summary>
		/// Read in and convert elevation values from file DEM to DEMGrid
		/// </summary>
		/// <param name="dem">DEM input file stream</param>
		/// <param name="incrementalRead">true - return the number of unread profiles</param>
		/// <returns>A long value indicating the number of profiles remaining to be read.</returns>
		/// <remarks>
		/// Copies an incoming DEM (disk file) into a private two-dimensional array of height * width elements.
		/// This is probably inefficient for a large DEM, but as long as there is enough memory to
		/// handle it, it should not be too slow.  It is considerably faster than
		/// reading a DEM file from disk on every grid access.
		/// </remarks>


		public long Read( ref StreamReader dem, bool incrementalRead )
		{
			long result;	// number of unread profiles


			if ( this.mHeader.GroundReferenceSystemCode == 0 )
			{
				// DEM file contains geographic coordinates
				result = this.FillGeographic( ref dem, incrementalRead );
			}
			else
			{
				// DEM file contains Universal Transverse Mercator projection coordinates
				result = this.FillUniversalTransverseMercator( ref dem, incrementalRead );
			}  // test for DEM projection type

			if ( this.mFirstTime ) this.mFirstTime = false;

			return result;
		}  // Read

		#endregion  // Constructors



		#region Informational Methods
		//   ==================
		//   Informational Methods

		/// <summary>
		/// DEM Header Object
		/// </summary>
		public DEMHeader Header
		{
			get
			{
				return this.mHeader;
			}

			set
			{
				this.mHeader = value;
			}
		}  // Header



		/// <summary>
		/// The number of profiles read in for this DEM.
		/// </summary>
		public long Width
		{
			get 
			{
				return this.mWidth;
			}
			set
			{
				this.mWidth = value;
			}
		}  // Width
		

		/// <summary>
		/// The number of elevations in each profile.
		/// </summary>
		public long Height
		{
			get 
			{
				return this.mHeight;
			}
			set
			{
				this.mHeight = value;
			}
		}  // Height


		/// <summary>
		/// The special value denoting a non-existing elevation.
		/// </summary>
		public float MissingDataValue
		{
			get 
			{
				return this.mMissingDataValue;
			}
			set
			{
				this.mMissingDataValue = value;
			}
		}  // MissingDataValue

		#endregion  // Informational Methods


		#region  Access Methods
		//   ==================
		//   Access Methods for Read-Write data storage

		/// <summary>
		/// Sets the elevation value at the grid point indicated by x and y.
		/// 
		/// The array contains width * height elements, stored row by row;
		/// the offset of the point x, y is (width * y) + x.
		/// </summary>
		/// <param name="x">Grid x-coordinate value, which is actually the profile number</param>
		/// <param name="y">Grid y-coordinate value, which is the elevation point number along a profile (row)</param>
		/// <param name="inValue">The elevation value</param>
		public void SetElevation( long x, long y, long inValue )
		{
			if ( this.mGrid.Length == 0)
			{
				return;
			}
			if ( x < 0 || y < 0 || x >= this.mWidth || y >= this.mHeight )
			{
				return;
			}
			// the DEMGrid is stored as a contiguous array of floats 
			// the width and height of the array are (width * height)
			// The offset of the desired value is (width * yvalue) + xvalue
			this.mGrid[ this.mWidth * y + x ] = inValue;

		}  // SetElevation


		/// <summary>
		/// Returns the elevation value at the indicated grid point.
		/// </summary>
		/// <param name="x">Grid profile (column; profiles are stored as columns, Easting across)</param>
		/// <param name="y">Grid row, Northing or Latitude (another way to look at it)</param>
		/// <returns>The Elevation value stored at point x, y.</returns>
		public float GetElevation( long x, long y )
		{
			if ( this.mGrid.Length == 0)
			{
				return this.mMissingDataValue;
			}
			if ( x < 0 || y < 0 || x >= this.mWidth || y >= this.mHeight )
			{
				return this.mMissingDataValue;
			}
			return this.mGrid[ y * this.mWidth + x ];

		}  // GetElevation


		/// <summary>
		/// Read in and convert elevation values from file DEM to this[,]
		/// </summary>
		/// <param name="dem">DEM input file stream</param>
		/// <param name="incrementalRead">True to return the number of unread profiles after each profile</param>
		/// <returns>The number of profiles not yet read</returns>
		public long FillGeographic( ref StreamReader dem, bool incrementalRead )
		{
			// following GetHeader
			DEMProfile profile;
			long result;

			if ( this.mFirstTime )
			{
				this.mCurProfile = 0;
				this.mWidth = this.mHeader.ProfileColumns;
			}  // first time

			// read the DEM Profiles
			
			while ( this.mCurProfile < this.mWidth )
			{
				// read a profile
				profile = new DEMProfile();
				profile.ReadProfile( ref dem );
				this.mProfileList.Add( profile );
				this.mCurProfile += 1;
				if( incrementalRead )
				{
					result = this.mWidth - this.mCurProfile + 1;
					return result;
				}
			}
		
			DEMProfile newProfile;
			newProfile = this.mProfileList[0] as DEMProfile;
			this.mHeight = newProfile.NumberOfElevations;
							
			long areaSize;
			areaSize = this.mWidth * this.mHeight;
			this.mGrid = new float[areaSize];
							
			long x;
			for ( x = 0; x < areaSize; x++ )
			{
				this.mGrid[x] = this.mMissingDataValue;
			}

			// set the Northwest corner
			DEMPoint pt;
			pt = newProfile.ProfileLocation;
			this.mNorthwestX = pt.X;
			this.mNorthwestY = pt.Y;

			this.mNorthwestY = this.mNorthwestY + ( (newProfile.NumberOfElevations - 1) * this.mHeader.SpatialResolutionY );


			long col;	// column of DEM data cube
			long row;	// elevation point along the profile
			
			for ( col = 0; col < this.mWidth; col++)
			{
				ArrayList elvs;
				elvs = ( this.mProfileList[(int) col] as DEMProfile ).Elevations;
				row = 0;
				
				foreach ( long elevation in elvs )
				{
					// SetElevation - sets elevation (value) at row (top to bottom), col (left to right)
					this.SetElevation( col, this.mHeight - row - 1 , elevation );
					row += 1;
				}
			}  // for 
			
			
			// clear the ProfileList
			this.mProfileList.Clear();

			return 0;		// 0 left to read - we have read the entire DEM into this[,]
							// denoted by Width=#profiles;  Height=number of vertical points in the DEM
			
		}  // FillGeographic


		public long FillUniversalTransverseMercator( ref StreamReader dem, bool incrementalRead )
		{
			DEMProfile profile;
			long result;

			// read the DEM Profiles

			if ( this.mFirstTime )
			{
				this.mCurProfile = 0;
				this.mWidth = this.mHeader.ProfileColumns;
			}  // first time


			while ( this.mCurProfile < this.mWidth )
			{
				// read a profile
				profile = new DEMProfile();
				profile.ReadProfile( ref dem );
				this.mProfileList.Add( profile );

				this.mCurProfile += 1;
				if( incrementalRead )
				{
					result = this.mWidth - this.mCurProfile + 1;
					return result;
				}
			}
		
			// At this point we have the entire DEM read into memory, at least all profiles
			// expanded in memory.

			// Expand this[,] to the maximum height (number of elevations) of all 
			// profiles
			double spatialY = this.mHeader.SpatialResolutionY;

			DEMPoint pt2 = new DEMPoint();
			int i = 0;
			while( i < this.mProfileList.Count && ( this.mProfileList[i] as DEMProfile ).NumberOfElevations == 0 )
			{
				i++;
			}
            if( i < this.mProfileList.Count )
            {
                pt2 = ( this.mProfileList[i] as DEMProfile ).ProfileLocation;
            }
            else
            {
                return 0;
            }
			double lowNorthing = pt2.Y;
			double highNorthing = lowNorthing;

			double northing;
			double elevNorthing;
			
			foreach ( DEMProfile profile2 in this.mProfileList )
			{
				if ( profile2.NumberOfElevations > 0 )
				{
					// then it is not an empty profile
					DEMPoint pt1 = profile2.ProfileLocation;
					northing = pt1.Y;
					elevNorthing = northing + ( (profile2.NumberOfElevations - 1) * spatialY );
					if ( northing < lowNorthing )
					{
						lowNorthing = northing;
					}  // if testing for lowNorthing

					if ( elevNorthing > highNorthing )
					{
						highNorthing = elevNorthing;
					}  // if testing for highNorthing
				}  // if not an empty profile
			}  // loop through profile collection		
			
			// calculate the maximum grid height as (highest northing - lowest northing) / spacing
			//  add 1 to ensure that we have enough room in our 2-d array
			this.mHeight = (long)( (highNorthing - lowNorthing) / spatialY + 1);
			
			long areaSize = this.mWidth * this.mHeight;
			this.mGrid = new float[areaSize];
			
			// initialize this[,] to missing data value
		
			long ix;
			for ( ix = 0; ix < areaSize; ix++ )
			{
				this.mGrid[ix] = this.mMissingDataValue;
			}
			
			// set the Northwest corner
			DEMPoint pt3;
			pt3 = ( this.mProfileList[0] as DEMProfile ).ProfileLocation;
			this.mNorthwestX = pt3.X;
            // Use the highest northing found above rather than the first profile's value
            this.mNorthwestY = highNorthing;

			long col;	// offset of the profile start from the lowest northing
			long row;   // row of cube
			
			int index = 0;	// iterate through the profiles
			foreach ( DEMProfile profile2 in this.mProfileList )
			{
				ArrayList elvs;
				elvs = profile2.Elevations;
				DEMPoint pt1;
				pt1 = profile2.ProfileLocation;
				col = (long)( (  pt1.Y - lowNorthing) / spatialY );
				
				row = 0;
				
				foreach ( long elevation in elvs )
				{
					// SetElevation - sets elevation (value) at row (top to bottom), col (left to right)
					this.SetElevation( index, this.mHeight - col - row - 1, elevation );
					row += 1;
				}
				index++;
			}  // for 
			
			
			// clear the ProfileList
			this.mProfileList.Clear();

			return 0;		// 0 left to read - we have read the entire DEM into this[,]
			// denoted by mWidth = #profiles;  mHeight = number of vertical points in the DEM
			
		}  // FillUniversalTransverseMercator

		/// <summary>
		/// Returns the geographic coordinates (Easting, Northing) of the indicated grid point.
		/// </summary>
		/// <param name="x">Grid column (profile number)</param>
		/// <param name="y">Grid row</param>
		/// <param name="groundX">Receives the Easting</param>
		/// <param name="groundY">Receives the Northing</param>
		public void GetGroundCoordinates(long x, long y, ref double groundX, ref double groundY  )
		{
			// Calculate the Easting
			groundX = this.mNorthwestX + (x *  this.mHeader.SpatialResolutionX);
			// Calculate the Northing
			groundY = this.mNorthwestY - (y * this.mHeader.SpatialResolutionY );

		}  // GetGroundCoordinates

		#endregion  // Write Access

		#region private fields and methods

		#region private fields

        DEMHeader			mHeader;		// stores the DEM file's Header

        // holds the original raw data from the DEM.  All further methods operate against the
        // actual grid read
		
        float             []  mGrid;

        float					mMissingDataValue;

        private ArrayList		mProfileList = new ArrayList();		
				// stores the profiles read in one by one until all have been read

        long					mWidth;		// the number of profiles
        long					mHeight;	// the number of points along each profile (vertical max of model)
		
        bool					mFirstTime;	// this is the first Read call
		
        long					mCurProfile;	// Profile currently being read

        // Northwest corner of DEM data
        double					mNorthwestX;
        double					mNorthwestY;


		#endregion // private fields

		#endregion  // private fields and methods

	}  // class DEMGrid
}  // namespace Bentley.Civil.Geospatial
