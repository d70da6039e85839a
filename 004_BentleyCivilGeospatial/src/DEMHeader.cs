using System;
using System.Collections;
using System.IO;

namespace Bentley.Civil.Geospatial
{
  /// <summary>
  /// The header block of a DEM file.
  /// </summary>
  public class DEMHeader
  {

    #region Public Fields and Methods
    #region DEM Header Informational Methods

    /// <summary>
    /// DEM Quadrangle name
    /// </summary>
    public string QuadName
    {
      get
      {
        return this.quadName;
      }
      set
      {
        this.quadName = value;
      }
    }  // QuadName Method


    /// <summary>
    /// DEM Process information
    /// </summary>
    public string ProcessInfo
    {
      get
      {
        return this.processInfo;
      }
      set
      {
        this.processInfo = value;
      }
    }  // ProcessInfo Method


    /// <summary>
    /// South/East corner projection/geographic x-coordinate
    /// </summary>
    public double SEGeoCornerX
    {
      get
      {
        return this.seGeoCornerX;
      }
      set
      {
        this.seGeoCornerX = value;
      }
    }  // SEGeoCornerX


    /// <summary>
    /// South/East corner projection/geographic y-coordinate
    /// </summary>
    public double SEGeoCornerY
    {
      get
      {
        return this.seGeoCornerY;
      }
      set
      {
        this.seGeoCornerY = value;
      }
    }  // SEGeoCornerY


    /// <summary>
    /// DEM Process code
    /// 
    /// This is a single character when reading the DEM
    /// </summary>
    public long ProcessCode
    {
      get
      {
        return this.processCode;
      }
      set
      {
        this.processCode = value;
      }
    }  // ProcessCode


    /// <summary>
    /// DEM Section indicator
    /// </summary>
    public string SectionIndicator
    {
      get
      {
        return this.sectionIndicator;
      }
      set
      {
        this.sectionIndicator = value;
      }
    }  // SectionIndicator


    /// <summary>
    /// DEM Mapping/Centering code
    /// </summary>
    public string MappingCenterCode
    {
      get
      {
        return this.mapCenterCode;
      }
      set
      {
        this.mapCenterCode = value;
      }
    }  // MappingCenterCode


    /// <summary>
    /// DEM Level code
    /// </summary>
    public long LevelCode
    {
      get
      {
        return this.levelCode;
      }
      set
      {
        this.levelCode = value;
      }
    }  // LevelCode


    /// <summary>
    /// DEM Elevation/Pattern code
    /// </summary>
    public long ElevationPattern
    {
      get
      {
        return this.elevPattern;
      }
      set
      {
        this.elevPattern = value;
      }
    }  // ElevationPattern


    /// <summary>
    /// DEM Ground reference system code
    /// </summary>
    public long GroundReferenceSystemCode
    {
      get
      {
        return this.groundRefSysCode;
      }
      set
      {
        this.groundRefSysCode = value;
      }
    }  // GroundReferenceSystemCode



    /// <summary>
    /// DEM Ground reference system zone
    /// </summary>
    public long GroundReferenceSystemZone
    {
      get
      {
        return this.groundRefSysZone;
      }
      set
      {
        this.groundRefSysZone = value;
      }
    }  // GroundReferenceSystemZone


    /// <summary>
    /// DEM Ground reference system unit of measure
    /// </summary>
    public long GroundReferenceSystemUnits
    {
      get
      {
        return this.groundRefSysUnits;
      }
      set
      {
        this.groundRefSysUnits = value;
      }
    }  // GroundReferenceSystemUnits


    /// <summary>
    /// DEM Elevation system unit of measure
    /// </summary>
    public long ElevationUnits
    {
      get
      {
        return this.elevUnits;
      }
      set
      {
        this.elevUnits = value;
      }
    }  // ElevationUnits


    /// <summary>
    /// DEM Number of polygonal sides for this DEM
    /// </summary>
    public long NumberPolySides
    {
      get
      {
        return this.numPolySides;
      }
      set
      {
        this.numPolySides = value;
      }
    }  // NumberPolySides




    /// <summary>
    /// The four corner points of the DEM area (expandable with polygonal areas)
    /// </summary>
    public ArrayList DemCorners
    {
      get
      {
        return this.demCorners;
      }
    }  // DemCorners


    /// <summary>
    /// DEM Counterclockwise angle between data x-axis and primary angle of
    /// the primary axis (east/west)
    /// </summary>
    public double CounterClockAngle
    {
      get
      {
        return this.counterClockAngle;
      }
      set
      {
        this.counterClockAngle = value;
      }
    }  // CounterClockAngle


    /// <summary>
    /// DEM Elevation accuracy code
    /// </summary>
    public long ElevationAccuracyCode
    {
      get
      {
        return this.elevAccuracyCode;
      }
      set
      {
        this.elevAccuracyCode = value;
      }
    }  // ElevationAccuracyCode


    /// <summary>
    /// DEM Minimum elevation in the DEM data
    /// </summary>
    public double MinimumElevation
    {
      get
      {
        return this.minElevation;
      }
      set
      {
        this.minElevation = value;
      }
    }  // MinimumElevaton


    /// <summary>
    /// DEM Maximum elevation in the DEM data
    /// </summary>
    public double MaximumElevation
    {
      get
      {
        return this.maxElevation;
      }
      set
      {
        this.maxElevation = value;
      }
    }  // MaximumElevation


    /// <summary>
    /// DEM Spatial resolution in the x-axis data
    /// </summary>
    public double SpatialResolutionX
    {
      get
      {
        return this.spatialResX;
      }
      set
      {
        this.spatialResX = value;
      }
    }  // SpatialResolutionX


    /// <summary>
    /// DEM Spatial resolution in the y-axis data
    /// </summary>
    public double SpatialResolutionY
    {
      get
      {
        return this.spatialResY;
      }
      set
      {
        this.spatialResY = value;
      }
    }  // SpatialResolutionY



    /// <summary>
    /// DEM Spatial resolution in the z-axis data
    /// </summary>
    public double SpatialResolutionZ
    {
      get
      {
        return this.spatialResZ;
      }
      set
      {
        this.spatialResZ = value;
      }
    }  // SpatialResolutionZ


    /// <summary>
    /// DEM Number of blocks and valid elevation rows in a profile
    /// </summary>
    public long ProfileRows
    {
      get
      {
        return this.profileRows;
      }
      set
      {
        this.profileRows = value;
      }
    }  // ProfileRows


    /// <summary>
    /// DEM Number of blocks and valid elevation columns in a profile
    /// </summary>
    public long ProfileColumns
    {
      get
      {
        return this.profileColumns;
      }
      set
      {
        this.profileColumns = value;
      }
    }  // ProfileColumns


    /// <summary>
    /// DEM Large contour interval to aid in contour line generation
    /// </summary>
    public long LargeContourInterval
    {
      get
      {
        return this.largeContInt;
      }
      set
      {
        this.largeContInt = value;
      }
    }  // LargeContInt



    /// <summary>
    /// DEM Maximum source units multiplier for source elevations
    /// </summary>
    public long MaxSourceUnits
    {
      get
      {
        return this.maxSourceUnits;
      }
      set
      {
        this.maxSourceUnits = value;
      }
    }  // MaxSourceUnits


    /// <summary>
    /// DEM Small contour interval to aid in contour line generation
    /// </summary>
    public long SmallContourInterval
    {
      get
      {
        return this.smallContInt;
      }
      set
      {
        this.smallContInt = value;
      }
    }  // SmallContInt


    /// <summary>
    /// DEM Minimum source elevation units for source elevations
    /// </summary>
    public long MinSourceUnits
    {
      get
      {
        return this.minSourceUnits;
      }
      set
      {
        this.minSourceUnits = value;
      }
    }  // MinSourceUnits


    /// <summary>
    /// DEM Source date of elevations
    /// </summary>
    public long SourceDate
    {
      get
      {
        return this.sourceDate;
      }
      set
      {
        this.sourceDate = value;
      }
    }  // SourceDate


    /// <summary>
    /// DEM Inspected / Revision date of elevations
    /// </summary>
    public long InspectedRevisionDate
    {
      get
      {
        return this.inspRevDate;
      }
      set
      {
        this.inspRevDate = value;
      }
    }  // InspRevDate


    /// <summary>
    /// DEM Inspected flag
    /// </summary>
    public string InspectedFlag
    {
      get
      {
        return this.inspFlag;
      }
      set
      {
        this.inspFlag = value;
      }
    }  // InspFlag


    /// <summary>
    /// DEM Data valid flag
    /// </summary>
    public long DataValidFlag
    {
      get
      {
        return this.valFlag;
      }
      set
      {
        this.valFlag = value;
      }
    }  // ValFlag


    /// <summary>
    /// DEM Suspected "void" flag to denote areas without adequate information
    /// </summary>
    public long SuspectVoidFlag
    {
      get
      {
        return this.suspectVoidFlg;
      }
      set
      {
        this.suspectVoidFlg = value;
      }
    }  // SuspectVoidFlg


    /// <summary>
    /// DEM Vertical datum
    /// </summary>
    public long VerticalDatum
    {
      get
      {
        return this.vertDatum;
      }
      set
      {
        this.vertDatum = value;
      }
    }  // VertDatum


    /// <summary>
    /// DEM Horizontal datum, defaults to NAD27 if data read from file
    /// is zero or missing data flag
    /// </summary>
    public long HorizontalDatum
    {
      get
      {
        return this.horizDatum;
      }
      set
      {
        this.horizDatum = value;
      }
    }  // HorizDatum


    /// <summary>
    /// DEM Data edition storing larger of spatial datasets as needed
    /// </summary>
    public long DataEdition
    {
      get
      {
        return this.dataEdition;
      }
      set
      {
        this.dataEdition = value;
      }
    }  // DataEdition


    /// <summary>
    /// DEM Percent void of data
    /// If Suspected Void flag is true, void is 01%-90%; 
    /// otherwise void is 00%-01%
    /// </summary>
    public long PercentVoid
    {
      get
      {
        return this.perctVoid;
      }
      set
      {
        this.perctVoid = value;
      }
    }  // PerctVoid


    /// <summary>
    /// DEM West edge flag
    /// </summary>
    public long WestEdgeFlag
    {
      get
      {
        return this.westEdgeFlag;
      }
      set
      {
        this.westEdgeFlag = value;
      }
    }  // WestEdgeFlag


    /// <summary>
    /// DEM North edge flag
    /// </summary>
    public long NorthEdgeFlag
    {
      get
      {
        return this.northEdgeFlag;
      }
      set
      {
        this.northEdgeFlag = value;
      }
    }  // NorthEdgeFlag


    /// <summary>
    /// DEM East edge flag
    /// </summary>
    public long EastEdgeFlag
    {
      get
      {
        return this.eastEdgeFlag;
      }
      set
      {
        this.eastEdgeFlag = value;
      }
    }  // EastEdgeFlag


    /// <summary>
    /// DEM South edge flag
    /// </summary>
    public long SouthEdgeFlag
    {
      get
      {
        return this.southEdgeFlag;
      }
      set
      {
        this.southEdgeFlag = value;
      }
    }  // SouthEdgeFlag



    /// <summary>
    /// DEM vertical datum shift used in new NGVD28 to NAVD88 conversions for the lower 48 states
    /// </summary>
    public double VerticalDatumShift
    {
      get
      {
        return this.vertDatumShift;
      }
      set
      {
        this.vertDatumShift = value;
      }
    }  // VertDatumShift



    /// <summary>
    /// Read in the DEM's header block (version 1.1) from USGS
    /// </summary>
    public long SetHeaderInfo(ref StreamReader s)
    {
      string buffer = string.Empty;

      // Read the header line(s) of the DEM into the buffer
      DEMUtility.GetRecord( ref s, ref buffer, 1024 );


      // Only the following values are read in if they are needed
      // the following are omitted
      // 40 ASCII char buffer quadrangle
      // 408 more ASCII char buffer quadrangle information
      // ASCII D reserved
      // ASCII 306 reserved 

      // save the out-of-scope information
      this.quadName = buffer.Substring( 0, 40 );
      this.processInfo = buffer.Substring( 40, 40 );

      //  First actual Header fields


      DEMUtility.GetDouble(buffer, 109,13, ref this.seGeoCornerX);
      DEMUtility.GetDouble(buffer, 122,13, ref this.seGeoCornerY);
      this.processCode = DEMUtility.GetLong(buffer, 135,1);
      this.sectionIndicator = buffer.Substring(137, 3);
      this.mapCenterCode = buffer.Substring(140, 4);
      this.levelCode = DEMUtility.GetLong(buffer, 144,6);
      this.elevPattern = DEMUtility.GetLong(buffer, 150,6);


      this.groundRefSysCode = DEMUtility.GetLong(buffer, 156,6);
      this.groundRefSysZone = DEMUtility.GetLong(buffer, 162,6);
      this.groundRefSysUnits = DEMUtility.GetLong(buffer, 512+16,6);	// 0 geographic, 1 feet, 2 meters, 3 arc seconds
      this.elevUnits = DEMUtility.GetLong(buffer, 512+22,6);			// 1 feet, 2 meters		
      this.numPolySides = DEMUtility.GetLong(buffer, 512+28,6);


      // there are 4 corner coordinates with corresponding x and y values
      for ( long i = 0; i < 4; i++ )
      {
        double easting = 0.0;
        double northing = 0.0;
        long j = 512+34 + (i * 48);
        DEMUtility.GetDouble(buffer, j, 24, ref easting);
        DEMUtility.GetDouble(buffer, j + 24, 24, ref northing);
        DEMPoint tempPoint = new DEMPoint();
        tempPoint.SetXY(easting, northing);
        this.demCorners.Add(tempPoint);
      }  // loop through each DEM area corner

      DEMUtility.GetDouble(buffer, 512+226, 24, ref this.minElevation);
      DEMUtility.GetDouble(buffer, 512+250, 24, ref this.maxElevation);
      DEMUtility.GetDouble(buffer, 512+274, 24, ref this.counterClockAngle);
      this.elevAccuracyCode = DEMUtility.GetLong(buffer, 512+298, 6);
      DEMUtility.GetDouble(buffer, 512+304, 12, ref this.spatialResX);
      DEMUtility.GetDouble(buffer, 512+316, 12, ref this.spatialResY);
      DEMUtility.GetDouble(buffer, 512+328, 12, ref this.spatialResZ);
      this.profileRows = DEMUtility.GetLong(buffer, 512+340, 6);
      this.profileColumns = DEMUtility.GetLong(buffer, 512+346, 6);
      this.largeContInt = DEMUtility.GetLong(buffer, 512+352, 5);
      this.maxSourceUnits = DEMUtility.GetLong(buffer, 512+357, 1);
      this.smallContInt = DEMUtility.GetLong(buffer, 512+358, 5);
      this.minSourceUnits = DEMUtility.GetLong(buffer, 512+363, 1);
      this.sourceDate = DEMUtility.GetLong(buffer, 512+364, 4);
      this.inspRevDate = DEMUtility.GetLong(buffer, 512+368, 4);

      this.inspFlag = buffer.Substring(512+372, 1);

      this.valFlag = DEMUtility.GetLong(buffer, 512+373, 1);
      this.suspectVoidFlg = DEMUtility.GetLong(buffer, 512+374, 2);
      this.vertDatum = DEMUtility.GetLong(buffer, 512+376, 2);

      this.horizDatum = DEMUtility.GetLong(buffer, 512+378, 2);
      if (this.horizDatum == 0 || this.horizDatum == DEMConst.MissingDataValue)
      {
        // set to NAD(UTM)1927
        this.horizDatum = 1;
      }

      this.dataEdition = DEMUtility.GetLong(buffer, 512+380, 4);
      this.perctVoid = DEMUtility.GetLong(buffer, 512+384, 4);
      this.westEdgeFlag = DEMUtility.GetLong(buffer, 512+388, 2);
      this.northEdgeFlag = DEMUtility.GetLong(buffer, 512+390, 2);
      this.eastEdgeFlag = DEMUtility.GetLong(buffer, 512+392, 2);
      this.southEdgeFlag = DEMUtility.GetLong(buffer, 512+394, 2);

      DEMUtility.GetDouble(buffer, 512+396, 7, ref this.vertDatumShift);
      // done with reads


      return 0;
    }  // SetHeaderInfo


    #endregion  // DEM Header Informational Methods

    #endregion  // Public Fields and Methods


    #region Private Fields and Methods
    #region Private Access Fields

    private string			quadName;
    private string			processInfo;
    private double			seGeoCornerX;
    private double			seGeoCornerY;
    private long			processCode;
    private string			sectionIndicator;
    private string			mapCenterCode;
    private long			levelCode;
    private long			elevPattern;
    private long			groundRefSysCode;

    private long			groundRefSysZone;
    private long			groundRefSysUnits;
    private long			elevUnits;
    private long			numPolySides;
    private double			counterClockAngle;
    private long			elevAccuracyCode;
    private double			minElevation;
    private double			maxElevation;
    private double			spatialResX;
    private double			spatialResY;
    private double			spatialResZ;
    private long			profileRows;
    private long			profileColumns;
    private long			largeContInt;
    private long			maxSourceUnits;
    private long			smallContInt;
    private long			minSourceUnits;
    private long			sourceDate;
    private long			inspRevDate;
    private string			inspFlag;
    private long			valFlag;
    private long			suspectVoidFlg;
    private long			vertDatum;
    private long			horizDatum;
    private long			dataEdition;
    private long			perctVoid;
    private long			westEdgeFlag;

    private long			northEdgeFlag;
    private long			eastEdgeFlag;
    private long			southEdgeFlag;
    private ArrayList		demCorners = new ArrayList();
    private double			vertDatumShift;

    #endregion  // Private Access Fields

    #endregion // Private Fields and Methods

  }  // class DEMHeader
}  // namespace Bentley.Civil.Geospatial
