using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using Bentley.Exceptions;
using Bentley.Geometry;

namespace Bentley.Civil.DTM
{
    /// <summary>
    /// Represents the bases for the general DTM class.
    /// </summary>
    public partial class DTM : IDisposable
    {

        unsafe private IBcDTM* m_nativeDtm;
        unsafe private IBcDTMInput* m_nativeDtmInput;
        /// <summary>
        /// Every constructor sets this to zero before the first memory pressure check.
        /// </summary>
        uint m_memoryUsed;
        bool m_disposed;



        /// <summary>
        /// This is true from construction onward in every constructor. It changes only through
        /// AutoUpdateMemoryPressure.
        /// </summary>
        private bool m_autoUpdateMemoryPressure;

     

        /// <summary>
        /// Initializes a new instance of the <see cref="Bentley.Civil.DTM.DTM"/> class.
        /// 
        /// </summary>
        /// <param name="iniPoint">The approximated number of point used for internal memory allocation.</param>
        /// <param name="incPoint">The approximated number of point for incremental memory allocation.</param>
        /// <remarks>If <paramref name="iniPoint"/> and <paramref name="incPoint"/> are 0 default values will be applied.
        /// If <paramref name="incPoint"/> is set to 1 the incremental memory allocation will be by blocks of 5 points.
        /// recommended value for incPoint is 25000.</remarks>
        unsafe public DTM (int iniPoint, int incPoint)
        {
            // The flag and the memory counter are set before CheckMemoryPressure runs at the end
            // of the constructor. Every constructor follows this same order.
            this.m_autoUpdateMemoryPressure = true;
            this.m_memoryUsed = 0;
            this.m_nativeDtm = Bentley.Civil.DTM.NativeDTMInterop.DTMCreateWithMemoryPreAllocation (iniPoint, incPoint);
            // The input wrapper is built from BcDTM, so the native DTM must already be created at
            // this point. If the two assignments were swapped, the BcDTM getter would see a null
            // pointer and throw before any input object exists.
            this.m_nativeDtmInput = Bentley.Civil.DTM.NativeDTMInputInterop.DTMInputCreate (BcDTM);
            // This runs after native allocation so the memory of the new DTM is taken into
            // account. Operations that can grow or shrink the native model make the same call
            // after they succeed.
            this.CheckMemoryPressure ();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="Bentley.Civil.DTM.DTM"/> class.
        /// </summary>
        unsafe public DTM ()
        {
            this.m_memoryUsed = 0;
            this.m_autoUpdateMemoryPressure = true;
            this.m_nativeDtm = Bentley.Civil.DTM.NativeDTMInterop.DTMCreate ();
            this.m_nativeDtmInput = Bentley.Civil.DTM.NativeDTMInputInterop.DTMInputCreate (BcDTM);
            this.CheckMemoryPressure ();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="Bentley.Civil.DTM.DTM"/> class
        /// from the <see cref="Bentley.Civil.DTM.DTMHandles"/> object.
        /// </summary>
        /// <param name="handles">The source handles.</param>
        unsafe protected DTM (DTMHandles handles)
        {
            this.m_autoUpdateMemoryPressure = true;
            this.m_memoryUsed = 0;
            this.m_nativeDtm = Bentley.Civil.DTM.NativeDTMInterop.DTMImportFromHandles (handles);
            this.m_nativeDtmInput = Bentley.Civil.DTM.NativeDTMInputInterop.DTMInputCreate (BcDTM);
            this.CheckMemoryPressure ();
        }


        /// <summary>
        /// Feature deletion and hull removal go through this input object rather than BcDTM. It
        /// gets the same null guard, so a missing input object fails before the native call.
        /// </summary>
        virtual unsafe protected IBcDTMInput* NativeDTMInput
        {
            get
            {
                IBcDTMInput* nativeDtmInput = this.m_nativeDtmInput;
                if (nativeDtmInput == null)
                {
                    throw ThrowingPolicy.Apply(new ArgumentNullException ("m_nativeDtmInput"));
                }
                return nativeDtmInput;
            }
        }

        /// <summary>
        /// Every native call in this class reads the pointer through this getter. A missing native
        /// DTM therefore becomes a managed exception instead of a null pointer passed to native
        /// code.
        /// </summary>
        virtual unsafe internal IBcDTM* BcDTM
        {
            get
            {
                IBcDTM* nativeDtm = this.m_nativeDtm;
                if (nativeDtm == null)
                {
                    throw ThrowingPolicy.Apply(new ArgumentNullException("This doesn't support this method"));
                }
                return nativeDtm;
            }
        }
        
        /// <summary>
        /// Releases all resource used by the <see cref="Bentley.Civil.DTM.DTM"/> object.
        /// </summary>
        /// <remarks>Call <see cref="Dispose()"/> when you are finished using the Bentley.Civil.DTM.DTM. The
        /// <see cref="Dispose()"/> method leaves the <see cref="Bentley.Civil.DTM.DTM"/> in an unusable state.
        /// After calling <see cref="Dispose()"/>, you must release all references to the
        /// <see cref="Bentley.Civil.DTM.DTM"/> so the garbage collector can reclaim the memory that the<see cref="Bentley.Civil.DTM.DTM"/>
        /// was occupying.
        /// </remarks>
        private void NotStatic ()
        {
            this.ReleaseNativeDtm();
            System.GC.SuppressFinalize(this);
        }
        
        /// <summary>
        /// Gets the native handle of the <see cref="Bentley.Civil.DTM.DTM"/>.
        /// </summary>
        /// <remarks>This property allows a <see cref="Bentley.Civil.DTM.DTM"/> to be passed and used directly
        /// as an unmanaged DTM (as a BcDTM *).</remarks>
        unsafe internal IBcDTM* Handle
        {
            // Unlike BcDTM, this getter has no null check and can return a null pointer. Callers
            // that pass it to native code must test it first.
            get { return this.m_nativeDtm; }
        }



        /// <summary>
        /// This method is mainly used internally.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        unsafe public void CheckIsTriangulated()
        {
            // This is the guard run before merging, refining catchments and browsing triangles or
            // edges. Any tin state other than 3 stops those operations with a DTMException.
            if (NativeDTMInterop.DTMGetTinState (BcDTM) != 3)
            {
                throw ThrowingPolicy.Apply(new DTMException(0, 0, "Method Requires Triangulated DTM."));
            }
        }

        /// <summary>
        /// Gets a handle to the native DTM allocated on heap.
        /// </summary>
        /// <remarks>The handle contains a pointer to the native heap which is released when the <see cref="Bentley.Civil.DTM.DTM"/> is disposed. 
        /// </remarks>
        unsafe public System.IntPtr ExternalHandle
        {
            get
            {
                // This only wraps the pointer and does not hand over ownership. The value is
                // IntPtr.Zero when no native DTM is held, and it stays valid only as long as this
                // object keeps its native DTM.
                System.IntPtr handle = new System.IntPtr(this.m_nativeDtm);
                return handle;
            }
        }

        /// <summary>
        /// Triangulates the DTM from the features it contains
        /// </summary>
        /// <returns>Returns a TriangulationReport</returns>
        unsafe public TriangulationReport Triangulate()
        {
            // Failure never shows up in the report. DTMException.CheckForErrorStatus throws on a
            // bad status, so a report that is returned always has Success set to true.
            TriangulationReport triangulation = new TriangulationReport();
            triangulation.Success = true;

            DTMException.CheckForErrorStatus (NativeDTMInterop.DTMTriangulate (BcDTM));
            this.CheckMemoryPressure ();

            return triangulation;
        }

        /// <summary>
        /// Checks the DTM to see if has been triangulated.
        /// </summary>
        /// <returns>True if DTM has been triangulated. Otherwise false.</returns>
        [return: MarshalAs (UnmanagedType.U1)]
        unsafe public bool CheckTriangulation()
        {
            bool isTrg;
            // Only a status of 0 counts as a valid triangulation. Any other status returns false
            // rather than throwing, which is how this method differs from CheckIsTriangulated.
            if (NativeDTMInterop.DTMValidateTriangulation (BcDTM) == 0)
            {
                isTrg = true;
            }
            else
            {
                isTrg = false;
            }

            return isTrg;
        }

        /// <summary>
        /// Set Triangulation DTM parameter.
        /// </summary>
        /// <param name="pointTol">Defines the point snap tolerance. Setting it to 0.0 will invoke default value.</param>
        /// <param name="lineTol">Defines the point snap tolerance. Setting it to 0.0 will invoke default value</param>
        /// <param name="edgeOption">Specifies the edge filtering method to apply</param>
        /// <param name="maxSide">The maxside value applied when the edgeOption is Maximum.<para/> Otherwise this value can be 0.0.</param>
        /// <returns>>True. Raises a DTMException in in case of failure.</returns>
        [return: MarshalAs (UnmanagedType.U1)]
        unsafe public bool SetTriangulationParameters(double pointTol, double lineTol, DTMEdgeOption edgeOption, double maxSide)
        {
            // The return value is always true. Failure is reported only by the exception from
            // CheckForErrorStatus.
            DTMException.CheckForErrorStatus (NativeDTMInterop.DTMSetTriangulationParameters (BcDTM, pointTol, lineTol, (int)edgeOption, maxSide));
            return true;
        }

        /// <summary>
        /// Gets the points count in this <see cref="Bentley.Civil.DTM.DTM"/> object (including all feature vertex points).
        /// </summary>
        unsafe public int VerticesCount
        {
            get
            {
                return (int)NativeDTMInterop.DTMGetPointsCount (BcDTM);
            }
        }

        /// <summary>
        /// Gets the lines count in this <see cref="Bentley.Civil.DTM.DTM"/> object.
        /// </summary>
        unsafe public int LinesCount
        {
            get
            {
                return (int)NativeDTMInterop.DTMGetLinesCount (BcDTM);
            }
        }

        /// <summary>
        /// Gets the Triangles count in this <see cref="Bentley.Civil.DTM.DTM"/>  object.
        /// </summary>
        unsafe public int TrianglesCount
        {
            get
            {
                return (int)NativeDTMInterop.DTMGetTrianglesCount (BcDTM);
            }
        }

        /// <summary>
        /// Gets the <see cref="DTMFeature"/> count in this <see cref="Bentley.Civil.DTM.DTM"/> object.
        /// </summary>
        unsafe public int FeaturesCount
        {
            get
            {
                return (int)NativeDTMInterop.DTMGetFeaturesCount (BcDTM);
            }
        }

        /// <summary>
        /// Gets the breaklines count in this <see cref="Bentley.Civil.DTM.DTM"/> object.
        /// </summary>
        unsafe public int BreakLinesCount
        {
            get
            {
                return (int)NativeDTMInterop.DTMGetBreakLinesCount (BcDTM);
            }
        }

        /// <summary>
        /// Gets the Voids count in this <see cref="Bentley.Civil.DTM.DTM"/> object.
        /// </summary>
        unsafe public int VoidsCount
        {
            get
            {
                return (int)NativeDTMInterop.DTMGetVoidsCount (BcDTM);
            }
        }

        /// <summary>
        /// Gets the islands count in this <see cref="Bentley.Civil.DTM.DTM"/> object.
        /// </summary>
        unsafe public int IslandsCount
        {
            get
            {
                return (int)NativeDTMInterop.DTMGetIslandsCount (BcDTM);
            }
        }

        /// <summary>
        /// Gets the holes count in this <see cref="Bentley.Civil.DTM.DTM"/> object.
        /// </summary>
        unsafe public int HolesCount
        {
            get
            {
                return (int)NativeDTMInterop.DTMGetHolesCount (BcDTM);
            }
        }


        /// <summary>
        /// Export the content of the DTM to an object.
        /// </summary>
        /// <param name="object">Implementation of IDTMExportProvider to use.</param>
        public void ExportToObject(IDTMExportProvider @object)
        {
            // There is no null guard on the provider here. A null argument raises
            // NullReferenceException.
            @object.DTMExport (this);
        }

        /// <summary>
        /// Deletes a feature from a DTM.
        /// </summary>
        /// <param name="id">Feature id of the feature.</param>
        unsafe public void DeleteFeatureById(DTMFeatureId id)
        {
            // The feature is removed through the input object using the numeric ID carried by
            // DTMFeatureId.
            DTMException.CheckForErrorStatus (NativeDTMInputInterop.DTMInputDeleteFeatureById (NativeDTMInput, id.ID));
            this.CheckMemoryPressure ();
        }

        /// <summary>
        /// Removes the DTM hullline 
        /// </summary>
        unsafe public void RemoveHull()
        {
            DTMException.CheckForErrorStatus (NativeDTMInputInterop.DTMInputRemoveHull (NativeDTMInput));
            this.CheckMemoryPressure ();
        }

        /// <summary>
        /// Removes any lines that comprise the hull of the DTM (and is not a feature line). 
        /// </summary>
        unsafe public void RemoveNoneFeatureHullLines()
        {
            DTMException.CheckForErrorStatus (NativeDTMInterop.DTMRemoveNonFeatureHullLines (BcDTM));
            this.CheckMemoryPressure ();
        }

        /// <summary>
        ///  Merges the DTM of this DTM object with this DTM object. The information from the <paramref name="dtm"/> is added
        /// to this DTM. 
        /// The DTMs must be triangulated and the merge must not overlap.
        /// </summary>
        /// <param name="dtm">The DTM object to merge with this DTM.</param>
        unsafe public void Merge(DTM dtm)
        {
            // The null argument is checked before triangulation, so a null dtm gets
            // ArgumentNullException even when this DTM is not triangulated.
            if (dtm == null)
            {
                throw ThrowingPolicy.Apply(new ArgumentNullException("dtm"));
            }
            // Only this DTM's state is checked here. The other DTM is reached through its own
            // BcDTM getter, which throws if it holds no native DTM.
            CheckIsTriangulated();
            DTMException.CheckForErrorStatus (NativeDTMInterop.DTMMerge (BcDTM, dtm.BcDTM));
            this.CheckMemoryPressure ();
        }

        /// <summary>
        /// Merges the DTM of this DTM object with this DTM of this DTM object. The information from the <paramref name="dtm"/> is added
        /// to this DTM.
        /// The DTMs must be triangulated and the merge must not overlap. 
        /// </summary>
        /// <param name="dtm">The DTM object to mege with this DTM.</param>
        unsafe public void MergeAdjacent(DTM dtm)
        {
            if (dtm == null)
            {
                throw ThrowingPolicy.Apply(new ArgumentNullException("dtm"));
            }
            CheckIsTriangulated();
            DTMException.CheckForErrorStatus (NativeDTMInterop.DTMMergeAdjacent (BcDTM, dtm.BcDTM));
            this.CheckMemoryPressure ();
        }

        /// <summary>
        ///  Offsets the DTM z values by the offset value.
        /// </summary>
        /// <param name="elevation">Defines the elevation offset. </param>
        unsafe public void OffsetDeltaElevation(double elevation)
        {
            DTMException.CheckForErrorStatus (NativeDTMInterop.DTMTransform (BcDTM, 2, elevation));
        }

        /// <summary>
        /// Refines a ponding analysis DTM.
        /// </summary>
        /// <param name="minLowPointDepth"> Specifies the smallest ponding depth of interest for a low point analysis. 
        /// If set to zero then all catchements areas calculated in the low point analyis will be reported.</param>
        /// <param name="range">Specifies the range of the X and Y data points of interest. If the range of
        /// interest is the entire DTM then use the origin rngPt1 and rngPt2 values in Bentley.Civil.DTM.DTMPondingStatistics</param>
        unsafe public void RefineCatchments(double minLowPointDepth, Bentley.Geometry.DRange3d range)
        {
            CheckIsTriangulated();
            // Only the x and y limits of the range reach native code. The z limits of the range
            // are ignored.
            DTMException.CheckForErrorStatus (NativeDTMInterop.DTMRefineCatchments (BcDTM, minLowPointDepth, range.low.x, range.low.y, range.high.x, range.high.y));
            this.CheckMemoryPressure ();
        }

        /// <summary>
        ///  Refined a DTM for use in ponding analysis.
        /// </summary>
        /// <param name="minLowPointDepth"> Specifies the smallest ponding depth of interest for a low point analysis. 
        /// If set to zero then all catchements areas calculated in the low point analyis will be reported.</param>
        unsafe public void RefineForCatchmentAnalysis(double minLowPointDepth)
        {
            CheckIsTriangulated();
            DTMException.CheckForErrorStatus (NativeDTMInterop.DTMRefineForCatchments (BcDTM, minLowPointDepth));
            this.CheckMemoryPressure ();
        }

        /// <summary>
        /// Appends the input DTM to the current DTM.
        /// </summary>
        /// <param name="dtmToAppend">The DTM to append.</param>
        unsafe public void Append(DTM dtmToAppend)
        {
            // There is no null check or triangulation check here, unlike Merge. A null dtmToAppend
            // raises NullReferenceException when its BcDTM is read.
            DTMException.CheckForErrorStatus (NativeDTMInterop.DTMCopyFromExt (BcDTM, dtmToAppend.BcDTM));
            this.CheckMemoryPressure ();
        }

        /// <summary>
        /// Creates a DTM object that acts as a shallow copy of another DTM.
        /// </summary>
        /// <remarks> This operation only works on DTM and not on <see cref="Bentley.Civil.DTM.Microstation.DTMMicrostationDgnAsMdl"/>
        /// and <see cref="Bentley.Civil.DTM.Microstation.DTMMicrostationDgnAsV8"/>. Valid type BcDTMClass_Tin BcDTMClass_Model BcDTMClass_Data.
        /// 
        /// valid cloned object:
        /// Bentley.Civil.DTM.DTM
        /// Bentley.Civil.DTM.DTMDataFile
        /// Bentley.Civil.DTM.Microstation.DTMMicrostationDgnAsMdl
        /// Bentley.Civil.DTM.Microstation.DTMMicrostationDgnAsV8
        /// 
        /// cloned object that cause an inconsistenty of the datas:
        /// 
        /// Bentley.Civil.DTM.DTMPondView 
        /// Bentley.Civil.DTM.DTMPondCatchment
        /// Bentley.Civil.DTM.DTMPondSumpArea :
        /// Bentley.Civil.DTM.DTMTinEditor
        /// 
        /// </remarks>
        /// <returns>DTM</returns>
        virtual unsafe public DTM CloneNotDeep()
        {
            // The same native pointer is handed to the new instance, so both objects work on one
            // native DTM. Per the remarks, cloning pond or editor types this way leaves their data
            // inconsistent.
            return new DTM (BcDTM);
        }



        /// <summary>
        /// Browses the triangles of this DTM.
        /// </summary>
        /// <param name="criteria">Browsing criteria.</param>
        /// <param name="hdlP">Function to request better this functionality <see cref="TrianglesBrowsingCriteria"/></param>
        /// <param name="oArg">A user object to pass to the function</param>
        /// <remarks>Check <see cref="TrianglesBrowsingCriteria"/> for more information.</remarks>
        public void BrowseTriangles(TrianglesBrowsingCriteria criteria, DynamicFeaturesBrowsingDelegate hdlP, object oArg)
        {
            // Arguments are validated before the triangulation check. A null criteria or delegate
            // is reported as ArgumentNullException even on an untriangulated DTM.
            if (criteria == null)
            {
                throw ThrowingPolicy.Apply(new ArgumentNullException("criteria"));
            }
            if (hdlP == null)
            {
                throw ThrowingPolicy.Apply(new ArgumentNullException("hdlP"));
            }
            this.CheckIsTriangulated();
            BrowseDynamicFeatures(criteria, DTMDynamicFeatureType.Triangle, hdlP, oArg);
        }

        /// <summary>
        /// Browses the triangle edges of this DTM. 
        /// </summary> 
        /// <param name="criteria">Browsing criteria.</param>
        /// <param name="hdlP">Function to request better this functionality <see cref="TriangleEdgesBrowsingCriteria"/></param>
        /// <param name="oArg">A user object to pass to the function</param>
        /// <remarks>Check <see cref="TriangleEdgesBrowsingCriteria"/> for more information.</remarks>
        public void BrowseTriangleEdges(TriangleEdgesBrowsingCriteria criteria,DynamicFeaturesBrowsingDelegate hdlP, object oArg)
        {
            if (criteria == null)
            {
                throw ThrowingPolicy.Apply(new ArgumentNullException("criteria"));
            }
            if (hdlP == null)
            {
                throw ThrowingPolicy.Apply(new ArgumentNullException("hdlP"));
            }
            this.CheckIsTriangulated();
            BrowseDynamicFeatures(criteria, DTMDynamicFeatureType.TriangleEdge, hdlP, oArg);
        }
        
        /// <summary>
        /// Create an unmanaged version of the DTM.
        /// </summary>
        /// <returns>IntPtr</returns>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Obsolete("ToDo")]
        public IntPtr CopyToNativeMemoryBlock(out uint size)
        {
            size = 0;
            return IntPtr.Zero;
        }


        /// <summary>
        /// Create a DTM from an object.
        /// </summary>
        /// <param name="object">Source object.</param>
        /// <returns>New DTM.</returns>
        public static DTM ImportFromObject(IDTMImportProvider @object)
        {
            // The provider fills a newly created, empty DTM. The DTM is returned only after
            // DTMImport completes.
            DTM objectDTM = new DTM();
            @object.DTMImport(objectDTM);
            return objectDTM;
        }

        /// <summary>
        /// Gets a managed DTM instance based on the provided unmanaged DTM pointer
        /// </summary>
        /// <param name="handle">An unmanaged DTM pointer (IBcDTM *)</param>
        /// <returns>A managed DTM instance</returns>
        unsafe static public DTM FromHandle (System.IntPtr handle)
        {
            // A zero handle is rejected before it is wrapped, so a managed DTM is never built on a
            // null pointer here.
            if (handle.ToPointer() == null)
            {
                throw ThrowingPolicy.Apply(new ArgumentNullException("handle"));
            }
            // The pointer is passed to the constructor as is.
            return new DTM((IBcDTM*)handle.ToPointer());
        }

        /// <summary>
        /// Export and serializes the DTM to DTMHandles.
        /// </summary>
        /// <returns>A <see cref="Bentley.Civil.DTM.DTMHandles"/> containing features and the Geopak part of the DTM.</returns>
        public DTMHandles GetHandles()
        {
            return null;
        }

        /// <summary>
        /// Converts all x, y and z values in the DTM. 
        /// </summary>
        /// <param name="xyFactor">Specifies the conversion factor for x and y values.</param>
        /// <param name="zFactor">Specifies the conversion factor for z values.</param>
        unsafe public void ConvertUnits(double xyFactor, double zFactor)
        {
            DTMException.CheckForErrorStatus(NativeDTMInterop.DTMChangeUnit(BcDTM, xyFactor, zFactor));
        }

        unsafe public DTMTinEditor GetTinEditor()
        {
            // The editor is created on this DTM's native pointer rather than on a copy. Per the
            // CloneNotDeep remarks, a DTMTinEditor made from a shallow clone leaves the data
            // inconsistent.
            return new DTMTinEditor(BcDTM);
        }


        [Obsolete("Not needed anymore")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void StartModify([MarshalAs(UnmanagedType.U1)] bool disableUndo)
        {
        }

        [Obsolete("Not needed anymore")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void StartModify()
        {
        }
        
        /// <summary>
        /// Terminates the 'modification' transline type of operation.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Obsolete("Not needed anymore")]
        public void EndModify()
        {
        }



        /// <summary>
        /// Purges a DTM
        /// </summary>
        /// <param name="flags">Flag specifying which items to purge.</param>
        unsafe public void PurgeDTM(DTMPurgeFlags flags)
        {
            // The enum is passed as a uint, so combined flag values reach native code in a single
            // call.
            DTMException.CheckForErrorStatus (NativeDTMInterop.DTMPurgeDTMObject (BcDTM, (uint)flags));
            this.CheckMemoryPressure ();
        }

        /// <summary>
        ///  Converts the DTM to a data state.
        /// </summary>
        unsafe public void ConvertToDataState()
        {
            DTMException.CheckForErrorStatus(NativeDTMInterop.DTMChangeState (BcDTM));
        }

        /// <summary>
        /// Set memory allocation parameter.
        /// </summary>
        /// <param name="initialPointSize">The approximate total number of points for memory alocation.</param>
        /// <param name="incrementalPointSize">The approximate number of points for incremental memory alocation.</param>
        /// <remarks>incrementalPointSize specifies the incremental allocation for memory usage tracability</remarks>
        unsafe public void SetMemoryAllocationParameters(int initialPointSize, int incrementalPointSize)
        {
            // These values are applied to the existing native DTM. They play the same role as the
            // two constructor arguments of the preallocating constructor.
            DTMException.CheckForErrorStatus (NativeDTMInterop.DTMSetMemoryAllocationParams (BcDTM, initialPointSize, incrementalPointSize));
        }

        /// <summary>
        ///  Sets the rollback point in a DTM.
        /// </summary>
        unsafe public void SetRollBack()
        {
            DTMException.CheckForErrorStatus(NativeDTMInterop.DTMSetRollBack(BcDTM));
        }

        /// <summary>
        /// Gets or sets if this <see cref="Bentley.Civil.DTM.DTM"/> is using auto update of the .NET memory pressure.
        /// </summary>
        /// <value>
        ///   <c>true</c> if auto update of the memory pressure; otherwise, <c>false</c>.
        /// </value>
        public bool AutoUpdateMemoryPressure
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get { return this.m_autoUpdateMemoryPressure; }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                // Turning the setting on runs a memory pressure check at once. Turning it off runs
                // no check.
                this.m_autoUpdateMemoryPressure = value;
                if (value)
                {
                    this.CheckMemoryPressure();
                }
            }
        }

        /// <summary>
        /// Substitute for AddPointFeature
        /// </summary>
        [Obsolete("Use AddPointFeature")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public DTMFeatureId AddSpotFeature(Bentley.Geometry.DPoint3d[] point)
        {
            return AddPointFeature(point);
        }

        /// <summary>
        /// Substitute for AddPointFeature
        /// </summary>
        [Obsolete("Use AddPointFeature")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public DTMFeatureId AddSpotFeature(Bentley.Geometry.DPoint3d point)
        {
            return AddPointFeature(point);
        }

        /// <summary>
        /// Substitute for AddPointFeature
        /// </summary>
        [Obsolete("Use AddPointFeature")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public DTMFeatureId AddSpotFeature(Bentley.Geometry.DPoint3d[] point, long userTag)
        {
            return AddPointFeature(point, userTag);
        }

        /// <summary>
        /// Substitute for AddPointFeature
        /// </summary>
        [Obsolete("Use AddPointFeature")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public DTMFeatureId AddSpotFeature(Bentley.Geometry.DPoint3d point, long userTag)
        {
            return AddPointFeature(point, userTag);
        }

        /// <summary>
        /// Substitute for AddPoint
        /// </summary>
        [Obsolete("Use AddPoint")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void AddRandomSpot(Bentley.Geometry.DPoint3d point)
        {
            AddPoint(point);
        }
        /// <summary>
        /// Substitute for AddPoints
        /// </summary>
        [Obsolete("Use AddPoints")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void AddRandomSpots (Bentley.Geometry.DPoint3d[] points)
        {
            AddPoints (points);
        }
        /// <summary>
        /// Substitute for BrowseLinearFeatures
        /// </summary>
        [Obsolete("Use BrowseLinearFeatures")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void BrowseFeatures(FeaturesBrowsingCriteria criteria, DTMFeatureType featureType, FeaturesBrowsingDelegate hdlP, object oArg)
        {
            // The convertor adapts the old FeaturesBrowsingDelegate to the delegate type that
            // BrowseLinearFeatures expects, so existing callbacks keep working.
            FeatureToLinearFeatureBrowsingDelegateConvertor delegateConvertor = new FeatureToLinearFeatureBrowsingDelegateConvertor(hdlP);
            BrowseLinearFeatures(criteria, featureType, delegateConvertor.Delegate, oArg);
        }


        /// <summary>
        /// Substitute for TinFilterPoints
        /// </summary>
        [Obsolete("Use TinFilterPoints")]
        [EditorBrowsable(EditorBrowsableState.Never)]
		public FilterResult TinFilterRandomSpots(FilterCriteria criteria)
		{
            return TinFilterPoints(criteria);
		}

        /// <summary>
        /// Substitute for TileFilterPoints
        /// </summary>
        [Obsolete("Use TileFilterPoints")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public FilterResult TileFilterRandomSpots(TileFilterCriteria criteria) 
        {
            return TileFilterPoints(criteria);
		}

        /// <summary>
        /// Substitute for TinFilterSinglePointPointFeatures
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Obsolete("Use TinFilterSinglePointPointFeatures")]
        public FilterResult TinFilterSinglePointGroupSpots(FilterCriteria criteria)
        {
            return TinFilterSinglePointPointFeatures(criteria);
        }

        /// <summary>
        /// Substitute for TileFilterSinglePointPointFeatures
        /// </summary>
         [Obsolete("Use TileFilterSinglePointPointFeatures")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public FilterResult TileFilterSinglePointGroupSpots(TileFilterCriteria criteria) 
        {
            return TileFilterSinglePointPointFeatures(criteria);
        }
 
        /// <summary>
        /// Releases the unmanaged resources used by the Bentley.Civil.DTM.DTM and optionally releases
        /// the managed resources.
        /// </summary>
        /// <param name="disposing">
        /// <c>True</c> to release both managed and unmanaged resources; <c>false</c> to release
        /// only unmanaged resources.
        /// </param>
        virtual protected void Dispose ([MarshalAs (UnmanagedType.U1)] bool disposing)
        {
            // The false path only releases native memory and touches no other managed object. The
            // true path releases native memory and also suppresses finalization through NotStatic.
            if (disposing)
            {
                this.NotStatic();
            }
            else
            {
                this.ReleaseNativeDtm();
            }
        }

        public void Dispose()
        {
            this.Dispose(true);
            // NotStatic has already suppressed finalization on the disposing path, so this second
            // call has no further effect.
            System.GC.SuppressFinalize(this);
        }
        
    }
}
