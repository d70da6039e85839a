using System;
using System.IO;

namespace Bentley.Civil.Geospatial
{
	/// <summary>
	/// The DEMRead class provides services to read a DEM file.
	/// 
	/// Pass the name of a DEM file to the Load method.
	/// The entire DEM file is read and copied into a DEMGrid object.
	/// Call Build to produce a DTM object from the grid so it can 
	/// be contoured, has a slope table produced, etc.
	/// </summary>
	public class DEMRead
	{
		/// <summary>
		/// Constructor.
		/// </summary>
		public DEMRead()
		{
			
		}  //  DEMRead
		/// <summary>
		/// Get the DEM's header information without bringing in the whole DEM.
		/// </summary>
		/// <param name="demFile">The name of the DEM disk file</param>
		/// <returns>HdLoad - A DEMHeader instance</returns>
		public DEMHeader GetHeader( string demFile )
		{
			try
			{
				if ( File.Exists( demFile ) )
				{
					// open the DEM file for read access
					StreamReader dem = new StreamReader( demFile );

					// read in the DEM's header block
					DEMHeader HdLoad = new DEMHeader();
					HdLoad.SetHeaderInfo( ref dem ); 

					// don't leave open
					dem.Close();
					// finished read
					return HdLoad;
					

				}  // file exists
			}  // try
			catch (Exception e)
			{
				Console.WriteLine("The file {0} could not be read:", demFile);
				Console.WriteLine(e.Message);
				throw;
			}  // catch
			return null;
		}  // GetHeader

		/// <summary>
		/// Opens the DEM file whose name is passed as an argument and reads in the entire
		/// DEM.  
		/// 
		/// The DEM file's Header, Grid and Projection information is kept
		/// for use by the Build method.
		/// </summary>
		/// <param name="demFile">String containing the file name of a DEM file</param>
		/// <returns>The number of profiles read (not including the header).</returns>
		public int Load(string demFile)
		{
			// Now it is time to read the DEM grid and convert the units to DTM coordinate
			// system related units.  
			
			int outValue = 0;	// the number of profiles read

			try
			{
				if ( File.Exists( demFile ) )
				{
					// open the DEM file for read access
					StreamReader dem = new StreamReader( demFile );

					// read in the DEM's header block
					this.mHeader = new DEMHeader();
					this.mHeader.SetHeaderInfo( ref dem ); 

					// at this point the DEM Header object is available

					// Read in the entire DEM grid.
					// We will copy the DEM into a new DEMGrid object

					this.mGrid = new DEMGrid();
					this.mGrid.Header = this.mHeader;
					
					// read the DEM
					while ( this.mGrid.Read( ref dem, true ) > 0 )
					{
						// Now we increment the read DEM Profile Count
						outValue += 1;
					}  // while

					// at this point we have complete data from the DEM in our 2-D array
					
					// Now that we have complete data from the DEM, we get the ground
					// reference system projection and unit definition read into memory.
					this.mProjection = new DEMProjection();
					this.mProjection.SetDemVerticalDatum( this.mHeader.VerticalDatum );
					this.mProjection.SetDemVerticalUnits( this.mHeader.ElevationUnits );
					this.mProjection.SetDemHorizontalDatum( this.mHeader.HorizontalDatum );

					// the following two method calls are the correct and complete ones -
					// this is when the MicroStation file defines the DEM units and the projection
					// system
					this.mProjection.SetDemGroundRefSysUnits ( this.mHeader.GroundReferenceSystemUnits );
					this.mProjection.SetDemProjection(this.mHeader.GroundReferenceSystemCode, 
						this.mHeader.GroundReferenceSystemZone );

					// evaluate the coordinate system name and description
					string spatialReferenceName = this.mProjection.SpatialReferenceName;
					string spatialReferenceDesc = this.mProjection.SpatialReferenceDesc;

					// we are done reading in the DEM
					dem.Close();
					
					// at this point we have a DEMGrid object.
					// More information and methods are supported from there.

				}  // if(DemFile.Exists)
			}  // try
			catch (Exception e)
			{
				Console.WriteLine("The file {0} could not be read:", demFile);
				Console.WriteLine(e.Message);
				throw;
			}  // catch
			return outValue;
		
		}  // Load method


		//------------------------------------
		//	                			Methods
		//------------------------------------

		/// <summary>
		/// Build - build a DTM from the DEMGrid (returned from method Load()) object
		/// </summary>
		/// <param name="targetKeyName">Target coordinate system key name, e.g., "UTM13-84-M-ORANGE-COUNTY"</param>
		/// <param name="filter">Use every filter-th grid point in each direction</param>
		/// <returns>DTM</returns>
		public Bentley.Civil.DTM.DTM Build( string targetKeyName, int filter )
		{
			Bentley.Civil.DTM.DTM outDTM = null;

			// Create a DTM from the grid produced by the DEM

			if ( targetKeyName.Length < 1 )
			{
				return outDTM;
			}

			if ( filter < 1)
			{
				filter = 1;
			}
			try
			{
				// Convert to target DTM units/coordinate system

				string sourceKeyName = this.mProjection.SpatialReferenceName;
				CoordinateSystem dem2DTM = new CoordinateSystem();
				dem2DTM.SetSourceAndTarget( sourceKeyName, targetKeyName );
                                
				Bentley.Geometry.DPoint3d ntPoint = new Bentley.Geometry.DPoint3d( 0, 0, 0 );
				Bentley.Geometry.DPoint3d utPoint = ntPoint;							// unit transformed point

				// create spot contour points in ArrayList
				System.Collections.ArrayList spotPoints = new System.Collections.ArrayList();

				long gridWidth = this.mGrid.Width;
				long gridHeight = this.mGrid.Height;

				for ( long gridX = 0; gridX < gridWidth; gridX += filter )
				{
					for ( long gridY = 0; gridY < gridHeight; gridY += filter )
					{
						// Get the elevation and check "void" flag
						// Get the ground coordinates from (GroundX, GroundY)

						ntPoint.Z = this.mGrid.GetElevation( gridX, gridY );  // DEM reference technical units, e.g., feet, decimeter
						if ( ntPoint.Z != DEMConst.MissingDataValue )
						{
							// Convert the elevation to ground units
							
							ntPoint.Z = ntPoint.Z * this.mHeader.SpatialResolutionZ;

							// Get the grid point's Easting and Northing
							this.mGrid.GetGroundCoordinates( gridX, gridY, ref ntPoint.x, ref ntPoint.y );

							// Convert the DEM technical units to ground units
							// horizontal
							ntPoint.X = ntPoint.X * this.mProjection.GroundUnitsMultiplier;
							ntPoint.Y = ntPoint.Y * this.mProjection.GroundUnitsMultiplier;
							
							// Depress NGVD datum here - for NAVD28 or NAVD88(assumed) datum the depress 
							// datum becomes 0.0
							if ( (this.mProjection.VerticalDatum == VDATUM.NGVD29 ) &&
								(this.mHeader.VerticalDatumShift != DEMConst.MissingDataValue ) )
							{
								// then do it
								ntPoint.Z = ntPoint.Z + this.mHeader.VerticalDatumShift;
							}
							//  Now do the Elevations
							// Convert the DEM elevations to meters to feed to coordinate transformation
							ntPoint.Z = ntPoint.Z * this.mProjection.ElevationMultiplier;
							
							// Transform from DEM Datum to target Datum
							dem2DTM.TransformPoint( ref utPoint, ref ntPoint, true);

							spotPoints.Add( utPoint );

						}  // if not void
					}  // for gridY
				}  // for gridX

				// now that we have all the spotpoints, produce DTM from them
				outDTM = this.BuildFromArrayList( ref spotPoints );
                
				spotPoints.Clear();

				return outDTM;
			}  // try to build DTM
			catch (Exception e)
			{
				Console.WriteLine("The DEM Grid could not be Converted/Transformed");
				Console.WriteLine(e.Message);
				throw;
			}  // catch
		}  // Build


		// Create a DTM and Insert the spot points into it from ArrayList

		private Bentley.Civil.DTM.DTM BuildFromArrayList(ref System.Collections.ArrayList spotPoints)
		{
			Bentley.Civil.DTM.DTM outDTM = null;

			// outDTM is set to nothing in this routine if there are not at least 3 points in spotPoints
			// because the DTM object must have three points to be valid
			try
			{
				int count = spotPoints.Count;
				// Bail if there are not at least 3 points
				if (count < 3)
				{
					return outDTM;
				}

				Bentley.Geometry.DPoint3d[] outDTMpoints = new Bentley.Geometry.DPoint3d[count];
				
				for (int i=0; i < count; i++)
				{
					outDTMpoints[i] = (Bentley.Geometry.DPoint3d) spotPoints[i];
				}

				// Create the DTM and insert the spot points
				outDTM = new Bentley.Civil.DTM.DTM();
				outDTM.AddPoints( outDTMpoints );
				outDTM.Triangulate();

				return outDTM;

			}
			catch (Exception e)
			{
				Console.WriteLine("The DTM could not be built");
				Console.WriteLine(e.Message);
				throw;
			}  // catch
		}  // BuildFromArrayList

		private DEMHeader		mHeader;
		private DEMGrid			mGrid;
		private DEMProjection	mProjection;
        
	}  // class DemRead
}
