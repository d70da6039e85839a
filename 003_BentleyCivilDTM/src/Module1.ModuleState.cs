/*
 * Holds the module's pinned startup and shutdown state and the glue between native callbacks and
 * managed code. Native engine code receives a void pointer to a forwarder struct; each Callback
 * method rejects a null pointer and passes it on, and the forwarders shown here read a GCHandle to
 * a delegate at offset 8 and one to a user object at offset 4, invoke the delegate and return 1
 * when it answers false. The Create, Set, Get and Free families manage those GCHandles through a
 * struct's first word. Below them sit helpers over a three-pointer vector layout, and the load,
 * exit-list and unload steps that count domains in er.
 */
using System;
using c;
using d;
using std;

internal unsafe partial class Module1
{
    /// <summary>
    /// The first DomainUnload sets this to 1 through Interlocked.Exchange, so later unload events
    /// do nothing; ResetUnloadStarted puts it back to 0. FixedAddressValueType keeps this and the
    /// statics below at a fixed address.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static int unloadStarted;
    /// <summary>
    /// ResetAppDomainProgress sets it back to NotStarted.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static d.Progress.State appDomainProgress;
    /// <summary>
    /// ResetIsInitialized clears it to false.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static bool isInitialized;
    /// <summary>
    /// ResetProcessProgress sets it back to NotStarted.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static d.Progress.State processProgress;
    /// <summary>
    /// DomainUnload does nothing while this is 0; ResetModuleInitialized sets it to 0.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static int moduleInitialized;
    /// <summary>
    /// ResetVtablesProgress sets it back to NotStarted.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static d.Progress.State vtablesProgress;
    /// <summary>
    /// ResetNativeProgress sets it back to NotStarted.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static d.Progress.State nativeProgress;
    /// <summary>
    /// The slot count of the app-domain exit list: _initatexit_app_domain sets 32, the number of
    /// four-byte entries in its 128-byte block.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static uint __exit_list_size_app_domain;
    /// <summary>
    /// Typed d.bh, the same type GetRootHandle reads a handle from.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static d.bh moduleRoot;
    /// <summary>
    /// The encoded start of the app-domain exit list, written by _initatexit_app_domain through
    /// _encode_pointer.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static delegate*<void>* __onexitbegin_app_domain;
    /// <summary>
    /// The encoded end of that list; it is set equal to the start when the list is created, so the
    /// list begins empty.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static delegate*<void>* __onexitend_app_domain;

    /// <summary>
    /// Treats the bytes 12 into the logic_error as a std::string and returns its c_str pointer,
    /// which stays valid only while the error and its string live.
    /// </summary>
    internal static sbyte* GetLogicErrorMessage(std.logic_error* error)
    { return StringCStr((std.f*)((int)error + 12));
    }

    /// <summary>
    /// The word at offset 4 of the stream struct is a GCHandle whose target is a System.IO.Stream,
    /// the same word DestroyManagedStream frees.
    /// </summary>
    internal static int GetStreamPosition(ManagedBcDTMStream* stream)
    { System.IntPtr handlePointer = new System.IntPtr(*(int*)((int)stream + 4));
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        // The long position is narrowed to int unchecked, so a position of 2^31 comes back as
        // int.MinValue.
        return (int)((System.IO.Stream)handle.Target).Position;
    }

    /// <summary>
    /// Maps a C-style origin code to SeekOrigin and seeks the managed stream held at offset 4,
    /// returning the new position cast to int.
    /// </summary>
    internal static int SeekStream(ManagedBcDTMStream* stream, int offset, int origin)
    { System.IO.SeekOrigin seekOrigin;
        switch (origin)
        {
            // 0, 1 and 2 map to Begin, Current and End, the same order as C's SEEK_SET, SEEK_CUR
            // and SEEK_END.
            case 0:
                seekOrigin = System.IO.SeekOrigin.Begin;
                break;
            case 1:
                seekOrigin = System.IO.SeekOrigin.Current;
                break;
            case 2:
                seekOrigin = System.IO.SeekOrigin.End;
                break;
            // Any other origin returns -1 before the stream is touched.
            default:
                return -1;
        }
        System.IntPtr handlePointer = new System.IntPtr(*(int*)((int)stream + 4));
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        // The int offset widens to long, and the long result is narrowed back as in
        // GetStreamPosition.
        return (int)((System.IO.Stream)handle.Target).Seek((long)offset, seekOrigin);
    }

    /// <summary>
    /// Copies the native duplicate-point records into a managed array, then invokes the delegate at
    /// offset 8 with X, Y, the array and the object at offset 4. Returns 1 when the delegate
    /// answers false, 0 when it answers true.
    /// </summary>
    internal static int ForwardDuplicatePoints(Bentley.Civil.DTM.DTMDuplicatePointsBrowsingCallbackForwarder* forwarder, double X, double Y, DTM_DUPLICATE_POINT_ERROR* dupErrorsP, int numDupErrors, void* userP)
    { int index;
        DTM_DUPLICATE_POINT_ERROR* error;
        // The array is sized before the loop, so a count of 0 yields an empty array and the
        // delegate still runs once; a negative count throws OverflowException here.
        Bentley.Civil.DTM.DTMDuplicatePointError[] errors = new Bentley.Civil.DTM.DTMDuplicatePointError[numDupErrors];
        index = 0;
        if (0 < numDupErrors)
        {
            error = dupErrorsP;
            do
            {
                errors[index] = new Bentley.Civil.DTM.DTMDuplicatePointError(error);
                index = index + 1;
                // Records lie 48 bytes apart: with three errors the reads start at dupErrorsP, +48
                // and +96.
                error = (DTM_DUPLICATE_POINT_ERROR*)((int)error + 48);
            }
            while (index < numDupErrors);
        }
        // userP plays no part here; the object handed to the delegate comes from the forwarder
        // itself.
        return (!GetDuplicatePointsRoot((aj*)((int)forwarder + 8)).Invoke(X, Y, errors, GetObjectRoot((ai*)((int)forwarder + 4)))) ? 1 : 0;
    }

    /// <summary>
    /// Reinterprets userP as the duplicate-points forwarder; a null userP throws
    /// ArgumentNullException through ThrowingPolicy.Apply before any record is read.
    /// </summary>
    internal static int DuplicatePointsCallback(double X, double Y, DTM_DUPLICATE_POINT_ERROR* dupErrorsP, int numDupErrors, void* userP)
    { if (userP == null)
        {
            throw Bentley.Exceptions.ThrowingPolicy.Apply((System.Exception)new global::System.ArgumentNullException("userP"));
        }
        // The native userP is not passed on; the forwarder gets null in its place.
        return ForwardDuplicatePoints((Bentley.Civil.DTM.DTMDuplicatePointsBrowsingCallbackForwarder*)userP, X, Y, dupErrorsP, numDupErrors, null);
    }

    /// <summary>
    /// Wraps the native record in a DTMCrossingFeatureError and calls the crossing-features
    /// delegate at offset 8 with the object at offset 4; false from the delegate becomes 1.
    /// </summary>
    internal static int ForwardCrossingFeature(Bentley.Civil.DTM.DTMCrossingFeaturesBrowsingCallbackForwarder* forwarder, DTM_CROSSING_FEATURE_ERROR* crossError, void* userP)
    { return (!GetCrossingFeaturesRoot((ak*)((int)forwarder + 8)).Invoke(new Bentley.Civil.DTM.DTMCrossingFeatureError(crossError), GetObjectRoot((ai*)((int)forwarder + 4)))) ? 1 : 0;
    }

    /// <summary>
    /// Same null check and cast as DuplicatePointsCallback, for the crossing-features forwarder.
    /// </summary>
    internal static int CrossingFeaturesCallback(DTM_CROSSING_FEATURE_ERROR* crossError, void* userP)
    { if (userP == null)
        {
            throw Bentley.Exceptions.ThrowingPolicy.Apply((System.Exception)new global::System.ArgumentNullException("userP"));
        }
        return ForwardCrossingFeature((Bentley.Civil.DTM.DTMCrossingFeaturesBrowsingCallbackForwarder*)userP, crossError, null);
    }

    /// <summary>
    /// Walks the cache's feature records and passes each to gc with its type, tag, id, point
    /// pointer and point count, stopping at the first nonzero result and returning it; 0 means
    /// every record was passed on.
    /// </summary>
    internal static int ForwardDynamicFeatureCache(Bentley.Civil.DTM.DTMDynamicFeaturesBrowsingCallbackForwarder* forwarder, DTMFeatureCache* cache)
    {
        DTMFeatureCache.feature* feature;
        int index = 0, offset = 0;
        while (true)
        { int count;
            // The first int picks the layout: in mode 1 the count comes from the list at offset 12
            // and records start at the pointer at 16; otherwise the count is the int at 44 and
            // records start at the pointer at 56.
            int mode = *(int*)cache;
            if (mode == 1)
            { count = (int)FeatureCacheCount((std.h*)((int)cache + 12));
            }
            else
            { count = *(int*)((int)cache + 44);
            }
            // An empty cache returns 0 without calling gc; mode, count and base are read again on
            // every pass.
            if (index >= count)
            { break;
            }
            if (mode == 1)
            { feature = (DTMFeatureCache.feature*)(*(int*)((int)cache + 16) + offset);
            }
            else
            { feature = (DTMFeatureCache.feature*)(*(int*)((int)cache + 56) + offset);
            }
            // Each 32-byte record holds the type int at 0, a 64-bit tag at 8, a 64-bit id at 16,
            // the point pointer at 24 and the point count at 28.
            int result = gc(forwarder, *(int*)feature, *(long*)((int)feature + 8), *(long*)((int)feature + 16), *(_dPoint3d**)((int)feature + 24), *(int*)((int)feature + 28), null);
            if (result != 0)
            { return result;
            }
            index = index + 1;
            // Offset grows by 32 per record, so the third record starts 64 bytes past the base,
            // matching FeatureCacheCount's shift by 5.
            offset = offset + 32;
        }
        return 0;
    }

    /// <summary>
    /// Same walk as ForwardDynamicFeatureCache, passing each record to gf instead and stopping at
    /// its first nonzero result.
    /// </summary>
    internal static int ForwardFeatureCache(Bentley.Civil.DTM.DTMFeaturesBrowsingCallbackForwarder* forwarder, DTMFeatureCache* cache)
    {
        DTMFeatureCache.feature* feature;
        int index = 0, offset = 0;
        while (true)
        { int count;
            int mode = *(int*)cache;
            if (mode == 1)
            { count = (int)FeatureCacheCount((std.h*)((int)cache + 12));
            }
            else
            { count = *(int*)((int)cache + 44);
            }
            if (index >= count)
            { break;
            }
            if (mode == 1)
            { feature = (DTMFeatureCache.feature*)(*(int*)((int)cache + 16) + offset);
            }
            else
            { feature = (DTMFeatureCache.feature*)(*(int*)((int)cache + 56) + offset);
            }
            int result = gf(forwarder, *(int*)feature, *(long*)((int)feature + 8), *(long*)((int)feature + 16), *(_dPoint3d**)((int)feature + 24), *(int*)((int)feature + 28), null);
            if (result != 0)
            { return result;
            }
            index = index + 1;
            offset = offset + 32;
        }
        return 0;
    }

    /// <summary>
    /// The same walk once more, this time passing each record to gk.
    /// </summary>
    internal static int ForwardContourCache(Bentley.Civil.DTM.DTMContoursBrowsingCallbackForwarder* forwarder, DTMFeatureCache* cache)
    {
        DTMFeatureCache.feature* feature;
        int index = 0, offset = 0;
        while (true)
        { int count;
            int mode = *(int*)cache;
            if (mode == 1)
            { count = (int)FeatureCacheCount((std.h*)((int)cache + 12));
            }
            else
            { count = *(int*)((int)cache + 44);
            }
            if (index >= count)
            { break;
            }
            if (mode == 1)
            { feature = (DTMFeatureCache.feature*)(*(int*)((int)cache + 16) + offset);
            }
            else
            { feature = (DTMFeatureCache.feature*)(*(int*)((int)cache + 56) + offset);
            }
            int result = gk(forwarder, *(int*)feature, *(long*)((int)feature + 8), *(long*)((int)feature + 16), *(_dPoint3d**)((int)feature + 24), *(int*)((int)feature + 28), null);
            if (result != 0)
            { return result;
            }
            index = index + 1;
            offset = offset + 32;
        }
        return 0;
    }

    /// <summary>
    /// Per-feature form of the dynamic-features path: after the null check, the native arguments go
    /// straight to gc with null in place of userP.
    /// </summary>
    internal static int DynamicFeaturesCallback(int featureType, long featureTag, long featureId, _dPoint3d* tPoint, int nPoint, void* userP)
    { if (userP == null)
        {
            throw Bentley.Exceptions.ThrowingPolicy.Apply((System.Exception)new global::System.ArgumentNullException("userP"));
        }
        return gc((Bentley.Civil.DTM.DTMDynamicFeaturesBrowsingCallbackForwarder*)userP, featureType, featureTag, featureId, tPoint, nPoint, null);
    }

    /// <summary>
    /// Cache form: the whole cache goes to ForwardDynamicFeatureCache, which calls gc once per
    /// record.
    /// </summary>
    internal static int DynamicFeatureCacheCallback(DTMFeatureCache* cache, void* userP)
    { if (userP == null)
        {
            throw Bentley.Exceptions.ThrowingPolicy.Apply((System.Exception)new global::System.ArgumentNullException("userP"));
        }
        return ForwardDynamicFeatureCache((Bentley.Civil.DTM.DTMDynamicFeaturesBrowsingCallbackForwarder*)userP, cache);
    }

    /// <summary>
    /// Per-feature counterpart of FeatureCacheCallback, passing each feature to gf.
    /// </summary>
    internal static int FeaturesCallback(int featureType, long featureTag, long featureId, _dPoint3d* tPoint, int nPoint, void* userP)
    { if (userP == null)
        {
            throw Bentley.Exceptions.ThrowingPolicy.Apply((System.Exception)new global::System.ArgumentNullException("userP"));
        }
        return gf((Bentley.Civil.DTM.DTMFeaturesBrowsingCallbackForwarder*)userP, featureType, featureTag, featureId, tPoint, nPoint, null);
    }

    /// <summary>
    /// Same null check, then the arguments go to gm with the forwarder cast from userP.
    /// </summary>
    internal static int PointsCallback(int featureType, long featureTag, long featureId, _dPoint3d* tPoint, int nPoint, void* userP)
    { if (userP == null)
        {
            throw Bentley.Exceptions.ThrowingPolicy.Apply((System.Exception)new global::System.ArgumentNullException("userP"));
        }
        return gm((Bentley.Civil.DTM.DTMPointsCallbackForwarder*)userP, featureType, featureTag, featureId, tPoint, nPoint, null);
    }

    /// <summary>
    /// Same pattern, handing the arguments to go.
    /// </summary>
    internal static int PointFeaturesCallback(int featureType, long featureTag, long featureId, _dPoint3d* tPoint, int nPoint, void* userP)
    { if (userP == null)
        {
            throw Bentley.Exceptions.ThrowingPolicy.Apply((System.Exception)new global::System.ArgumentNullException("userP"));
        }
        return go((Bentley.Civil.DTM.DTMPointFeaturesCallbackForwarder*)userP, featureType, featureTag, featureId, tPoint, nPoint, null);
    }

    /// <summary>
    /// Mesh variant with seven arguments; the mesh points and faces pass through to gh unchanged.
    /// </summary>
    internal static int TriangleMeshCallback(int featureType, int numTriangles, int numMeshPoints, _dPoint3d* meshPointsP, int numMeshFaces, int* meshFacesP, void* userP)
    { if (userP == null)
        {
            throw Bentley.Exceptions.ThrowingPolicy.Apply((System.Exception)new global::System.ArgumentNullException("userP"));
        }
        return gh((Bentley.Civil.DTM.DTMTriangleMeshBrowsingCallbackForwarder*)userP, featureType, numTriangles, numMeshPoints, meshPointsP, numMeshFaces, meshFacesP, null);
    }

    /// <summary>
    /// Cache form for the features forwarder; ForwardFeatureCache does the per-record walk.
    /// </summary>
    internal static int FeatureCacheCallback(DTMFeatureCache* cache, void* userP)
    { if (userP == null)
        {
            throw Bentley.Exceptions.ThrowingPolicy.Apply((System.Exception)new global::System.ArgumentNullException("userP"));
        }
        return ForwardFeatureCache((Bentley.Civil.DTM.DTMFeaturesBrowsingCallbackForwarder*)userP, cache);
    }

    /// <summary>
    /// Per-feature contour form, passing to gk.
    /// </summary>
    internal static int ContoursCallback(int featureType, long featureTag, long featureId, _dPoint3d* tPoint, int nPoint, void* userP)
    { if (userP == null)
        {
            throw Bentley.Exceptions.ThrowingPolicy.Apply((System.Exception)new global::System.ArgumentNullException("userP"));
        }
        return gk((Bentley.Civil.DTM.DTMContoursBrowsingCallbackForwarder*)userP, featureType, featureTag, featureId, tPoint, nPoint, null);
    }

    /// <summary>
    /// Cache form for contours; ForwardContourCache does the walk.
    /// </summary>
    internal static int ContourCacheCallback(DTMFeatureCache* cache, void* userP)
    { if (userP == null)
        {
            throw Bentley.Exceptions.ThrowingPolicy.Apply((System.Exception)new global::System.ArgumentNullException("userP"));
        }
        return ForwardContourCache((Bentley.Civil.DTM.DTMContoursBrowsingCallbackForwarder*)userP, cache);
    }

    /// <summary>
    /// Trace-point form, passing to gp with null for userP.
    /// </summary>
    internal static int TracePointCallback(int featureType, long featureTag, long featureId, _dPoint3d* tPoint, int nPoint, void* userP)
    { if (userP == null)
        {
            throw Bentley.Exceptions.ThrowingPolicy.Apply((System.Exception)new global::System.ArgumentNullException("userP"));
        }
        return gp((Bentley.Civil.DTM.DTMTracePointCallbackForwarder*)userP, featureType, featureTag, featureId, tPoint, nPoint, null);
    }

    /// <summary>
    /// Single-point form with three arguments; the point pointer goes to hb unchanged.
    /// </summary>
    internal static int SinglePointFeaturesCallback(int featureType, _dPoint3d* point, void* userP)
    { if (userP == null)
        {
            throw Bentley.Exceptions.ThrowingPolicy.Apply((System.Exception)new global::System.ArgumentNullException("userP"));
        }
        return hb((Bentley.Civil.DTM.DTMSinglePointFeaturesBrowsingCallbackForwarder*)userP, featureType, point);
    }

    /// <summary>
    /// Copies both native points into managed DPoint3d values, then calls the slope-indicator
    /// delegate at offset 8 with major, the two points and the object at offset 4; false from the
    /// delegate becomes 1.
    /// </summary>
    internal static int ForwardSlopeIndicator(Bentley.Civil.DTM.DTMSlopeIndicatorCallbackForwarder* forwarder, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool major, _dPoint3d* startPointP, _dPoint3d* endPointP)
    { Bentley.Geometry.DPoint3d endPoint, startPoint;
        startPoint = default(Bentley.Geometry.DPoint3d);
        endPoint = default(Bentley.Geometry.DPoint3d);
        // The copies are taken before the delegate runs, so it never sees the native point memory.
        Bentley.Civil.DTM.DTMHelpers.Copy(ref startPoint, startPointP);
        Bentley.Civil.DTM.DTMHelpers.Copy(ref endPoint, endPointP);
        return (!GetSlopeIndicatorsRoot((au*)((int)forwarder + 8)).Invoke(major, startPoint, endPoint, GetObjectRoot((ai*)((int)forwarder + 4)))) ? 1 : 0;
    }

    /// <summary>
    /// major arrives as a one-byte native bool, per the U1 marshalling on both this method and the
    /// forwarder.
    /// </summary>
    internal static int SlopeIndicatorsCallback([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool major, _dPoint3d* startPointP, _dPoint3d* endPointP, void* userP)
    { if (userP == null)
        {
            throw Bentley.Exceptions.ThrowingPolicy.Apply((System.Exception)new global::System.ArgumentNullException("userP"));
        }
        return ForwardSlopeIndicator((Bentley.Civil.DTM.DTMSlopeIndicatorCallbackForwarder*)userP, major, startPointP, endPointP);
    }

    /// <summary>
    /// Frees the GCHandle at offset 4 of the stream struct, the one GetStreamPosition and
    /// SeekStream read, and zeroes that word; the Stream itself is not disposed here.
    /// </summary>
    internal static void DestroyManagedStream(ManagedBcDTMStream* stream)
    { FreeStreamRoot((ag*)((int)stream + 4));
    }

    /// <summary>
    /// Turns the managed handle set into native pointer tables and passes them, with the header, to
    /// ImportFromHandles, returning its DTM pointer. A null handles throws ArgumentNullException.
    /// </summary>
    internal static IBcDTM* CreateDtmFromHandles(Bentley.Civil.DTM.DTMHandles handles)
    {
        if (handles == null)
        { throw Bentley.Exceptions.ThrowingPolicy.Apply((System.Exception)new global::System.ArgumentNullException("handles"));
        }
        void** featureArrays = null;
        // Each table comes from the engine's malloc at four bytes per pointer (Length << 2), so
        // five point arrays take 20 bytes; a null array leaves its table null. The tables are not
        // freed in this method.
        if (handles.FeatureArrays != null)
        { featureArrays = (void**)malloc((uint)(handles.FeatureArrays.Length << 2));
            System.IntPtr[] source = handles.FeatureArrays;
            for (int index = 0; index < source.Length; index++)
            {
                // Each IntPtr is stored as a raw pointer; PointArrays, NodeArrays, FListArrays and
                // CListArrays are copied the same way below.
                featureArrays[index] = source[index].ToPointer();
            }
        }
        void** pointArrays = null;
        if (handles.PointArrays != null)
        { pointArrays = (void**)malloc((uint)(handles.PointArrays.Length << 2));
            System.IntPtr[] source = handles.PointArrays;
            for (int index = 0; index < source.Length; index++)
            {
                pointArrays[index] = source[index].ToPointer();
            }
        }
        void** nodeArrays = null;
        if (handles.NodeArrays != null)
        { nodeArrays = (void**)malloc((uint)(handles.NodeArrays.Length << 2));
            System.IntPtr[] source = handles.NodeArrays;
            for (int index = 0; index < source.Length; index++)
            {
                nodeArrays[index] = source[index].ToPointer();
            }
        }
        void** fListArrays = null;
        if (handles.FListArrays != null)
        { fListArrays = (void**)malloc((uint)(handles.FListArrays.Length << 2));
            System.IntPtr[] source = handles.FListArrays;
            for (int index = 0; index < source.Length; index++)
            {
                fListArrays[index] = source[index].ToPointer();
            }
        }
        void** cListArrays = null;
        if (handles.CListArrays != null)
        { cListArrays = (void**)malloc((uint)(handles.CListArrays.Length << 2));
            System.IntPtr[] source = handles.CListArrays;
            for (int index = 0; index < source.Length; index++)
            {
                cListArrays[index] = source[index].ToPointer();
            }
        }
        // The five tables follow the header in the order feature, point, node, FList, CList.
        return ImportFromHandles(((System.IntPtr)handles.Header).ToPointer(), (void*)featureArrays, (void*)pointArrays, (void*)nodeArrays, (void*)fListArrays, (void*)cListArrays);
    }

    /// <summary>
    /// Creates the point-array GCHandle in the forwarder's first word and returns the same pointer;
    /// DestroyTracePointForwarder frees it.
    /// </summary>
    internal static Bentley.Civil.DTM.DTMTracePointCallbackForwarder* ConstructTracePointForwarder(Bentley.Civil.DTM.DTMTracePointCallbackForwarder* forwarder)
    { CreatePointArrayRoot((am*)forwarder);
        return forwarder;
    }

    /// <summary>
    /// Frees that handle and zeroes the forwarder's first word.
    /// </summary>
    internal static void DestroyTracePointForwarder(Bentley.Civil.DTM.DTMTracePointCallbackForwarder* forwarder)
    { FreePointArrayRoot((am*)forwarder);
    }

    /// <summary>
    /// Starts an empty string vector: capacity 0 makes AllocateStringVector zero all three pointers
    /// and allocate nothing.
    /// </summary>
    internal static std.ab* ConstructStringVector(std.ab* vector)
    { AllocateStringVector(vector, 0u);
        return vector;
    }

    /// <summary>
    /// Destroys any strings and frees the block through TidyStringVector, leaving the vector empty.
    /// </summary>
    internal static void DestroyStringVector(std.ab* vector)
    { TidyStringVector(vector);
    }

    /// <summary>
    /// Frees the point block through TidyPointVector and zeroes the three pointers.
    /// </summary>
    internal static void DestroyPointVector(std.ae* vector)
    { TidyPointVector(vector);
    }

    /// <summary>
    /// The words at +4, +8 and +12 are the first, last and end pointers, and size is (last − first)
    /// / 24, so 72 bytes in use give 3 points.
    /// </summary>
    internal static uint PointVectorSize(std.ae* vector)
    { uint first = (uint)(*(int*)((int)vector + 4));
        int size;
        // A null first pointer means an empty vector, size 0.
        if (first == 0u)
        { size = 0;
        }
        else
        { size = (*(int*)((int)vector + 8) - (int)first) / 24;
        }
        return (uint)size;
    }

    /// <summary>
    /// Allocates a normal GCHandle with no target and writes its IntPtr into root's first word,
    /// giving native code a slot that can later name a Stream; FreeStreamRoot releases it.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static ag* CreateStreamRoot(ag* root)
    {
        System.IntPtr handle = (System.IntPtr)System.Runtime.InteropServices.GCHandle.Alloc((object)null);
        *(void**)root = handle.ToPointer();
        return root;
    }

    /// <summary>
    /// Frees the handle and then zeroes the word it came from.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static void FreeStreamRoot(ag* root)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Free();
        *(int*)root = 0;
    }

    /// <summary>
    /// Replaces the handle's target without a new allocation; the stream stays reachable until the
    /// handle is freed or retargeted.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static ag* SetStreamRoot(ag* root, System.IO.Stream t)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Target = (object)t;
        return root;
    }

    /// <summary>
    /// Same slot creation as CreateStreamRoot, for a DTM target.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static ah* CreateDtmRoot(ah* root)
    {
        System.IntPtr handle = (System.IntPtr)System.Runtime.InteropServices.GCHandle.Alloc((object)null);
        *(void**)root = handle.ToPointer();
        return root;
    }

    /// <summary>
    /// Frees the DTM handle and zeroes its word.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static void FreeDtmRoot(ah* root)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Free();
        *(int*)root = 0;
    }

    /// <summary>
    /// Points the existing handle at the given DTM.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static ah* SetDtmRoot(ah* root, Bentley.Civil.DTM.DTM t)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Target = (object)t;
        return root;
    }

    /// <summary>
    /// Creates the object slot that forwarders read at offset 4.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static ai* CreateObjectRoot(ai* root)
    {
        System.IntPtr handle = (System.IntPtr)System.Runtime.InteropServices.GCHandle.Alloc((object)null);
        *(void**)root = handle.ToPointer();
        return root;
    }

    /// <summary>
    /// Frees the object handle and zeroes the word.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static void FreeObjectRoot(ai* root)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Free();
        *(int*)root = 0;
    }

    /// <summary>
    /// Sets the user object later passed as each delegate's last argument.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static ai* SetObjectRoot(ai* root, object t)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Target = t;
        return root;
    }

    /// <summary>
    /// Reads the target back; the forwarders pass it to their delegates.
    /// </summary>
    internal static object GetObjectRoot(ai* root)
    { System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        return handle.Target;
    }

    /// <summary>
    /// Creates the delegate slot that ForwardDuplicatePoints reads at offset 8.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static aj* CreateDuplicatePointsRoot(aj* root)
    {
        System.IntPtr handle = (System.IntPtr)System.Runtime.InteropServices.GCHandle.Alloc((object)null);
        *(void**)root = handle.ToPointer();
        return root;
    }

    /// <summary>
    /// Frees the duplicate-points handle and zeroes the word.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static void FreeDuplicatePointsRoot(aj* root)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Free();
        *(int*)root = 0;
    }

    /// <summary>
    /// Points the slot at the duplicate-points delegate.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static aj* SetDuplicatePointsRoot(aj* root, Bentley.Civil.DTM.DuplicatePointsBrowsingDelegate t)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Target = (object)t;
        return root;
    }

    /// <summary>
    /// The cast throws InvalidCastException if the target is some other type; a null target comes
    /// back as null.
    /// </summary>
    internal static Bentley.Civil.DTM.DuplicatePointsBrowsingDelegate GetDuplicatePointsRoot(aj* root)
    { System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        return (Bentley.Civil.DTM.DuplicatePointsBrowsingDelegate)handle.Target;
    }

    /// <summary>
    /// Creates the slot ForwardCrossingFeature reads at offset 8.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static ak* CreateCrossingFeaturesRoot(ak* root)
    {
        System.IntPtr handle = (System.IntPtr)System.Runtime.InteropServices.GCHandle.Alloc((object)null);
        *(void**)root = handle.ToPointer();
        return root;
    }

    /// <summary>
    /// Frees the crossing-features handle and zeroes the word.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static void FreeCrossingFeaturesRoot(ak* root)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Free();
        *(int*)root = 0;
    }

    /// <summary>
    /// Points the slot at the crossing-features delegate.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static ak* SetCrossingFeaturesRoot(ak* root, Bentley.Civil.DTM.CrossingFeaturesBrowsingDelegate t)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Target = (object)t;
        return root;
    }

    /// <summary>
    /// Returns the delegate cast from the handle's target.
    /// </summary>
    internal static Bentley.Civil.DTM.CrossingFeaturesBrowsingDelegate GetCrossingFeaturesRoot(ak* root)
    { System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        return (Bentley.Civil.DTM.CrossingFeaturesBrowsingDelegate)handle.Target;
    }

    /// <summary>
    /// Same slot creation, for a dynamic-features delegate.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static al* CreateDynamicFeaturesRoot(al* root)
    {
        System.IntPtr handle = (System.IntPtr)System.Runtime.InteropServices.GCHandle.Alloc((object)null);
        *(void**)root = handle.ToPointer();
        return root;
    }

    /// <summary>
    /// Frees that handle and zeroes the word.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static void FreeDynamicFeaturesRoot(al* root)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Free();
        *(int*)root = 0;
    }

    /// <summary>
    /// Points the slot at the dynamic-features delegate.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static al* SetDynamicFeaturesRoot(al* root, Bentley.Civil.DTM.DynamicFeaturesBrowsingDelegate t)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Target = (object)t;
        return root;
    }

    /// <summary>
    /// Returns it cast to the dynamic-features delegate type.
    /// </summary>
    internal static Bentley.Civil.DTM.DynamicFeaturesBrowsingDelegate GetDynamicFeaturesRoot(al* root)
    { System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        return (Bentley.Civil.DTM.DynamicFeaturesBrowsingDelegate)handle.Target;
    }

    /// <summary>
    /// Same slot creation, for a managed point array; ConstructTracePointForwarder uses it.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static am* CreatePointArrayRoot(am* root)
    {
        System.IntPtr handle = (System.IntPtr)System.Runtime.InteropServices.GCHandle.Alloc((object)null);
        *(void**)root = handle.ToPointer();
        return root;
    }

    /// <summary>
    /// Frees the point-array handle and zeroes the word.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static void FreePointArrayRoot(am* root)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Free();
        *(int*)root = 0;
    }

    /// <summary>
    /// The handle keeps the managed array alive but does not pin it, so its address can still move.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static am* SetPointArrayRoot(am* root, Bentley.Geometry.DPoint3d[] t)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Target = (object)t;
        return root;
    }

    /// <summary>
    /// Returns the array cast from the handle's target.
    /// </summary>
    internal static Bentley.Geometry.DPoint3d[] GetPointArrayRoot(am* root)
    { System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        return (Bentley.Geometry.DPoint3d[])handle.Target;
    }

    /// <summary>
    /// Same slot creation, for a linear-features delegate.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static an* CreateLinearFeaturesRoot(an* root)
    {
        System.IntPtr handle = (System.IntPtr)System.Runtime.InteropServices.GCHandle.Alloc((object)null);
        *(void**)root = handle.ToPointer();
        return root;
    }

    /// <summary>
    /// Frees that handle and zeroes the word.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static void FreeLinearFeaturesRoot(an* root)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Free();
        *(int*)root = 0;
    }

    /// <summary>
    /// Points the slot at the linear-features delegate.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static an* SetLinearFeaturesRoot(an* root, Bentley.Civil.DTM.LinearFeaturesBrowsingDelegate t)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Target = (object)t;
        return root;
    }

    /// <summary>
    /// Returns the target cast to that delegate type.
    /// </summary>
    internal static Bentley.Civil.DTM.LinearFeaturesBrowsingDelegate GetLinearFeaturesRoot(an* root)
    { System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        return (Bentley.Civil.DTM.LinearFeaturesBrowsingDelegate)handle.Target;
    }

    /// <summary>
    /// Same slot creation, for a triangle-mesh delegate.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static ao* CreateTriangleMeshRoot(ao* root)
    {
        System.IntPtr handle = (System.IntPtr)System.Runtime.InteropServices.GCHandle.Alloc((object)null);
        *(void**)root = handle.ToPointer();
        return root;
    }

    /// <summary>
    /// Frees that handle and zeroes the word.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static void FreeTriangleMeshRoot(ao* root)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Free();
        *(int*)root = 0;
    }

    /// <summary>
    /// Points the slot at the triangle-mesh delegate.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static ao* SetTriangleMeshRoot(ao* root, Bentley.Civil.DTM.TriangleMeshBrowsingDelegate t)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Target = (object)t;
        return root;
    }

    /// <summary>
    /// Returns the target cast to the mesh delegate type.
    /// </summary>
    internal static Bentley.Civil.DTM.TriangleMeshBrowsingDelegate GetTriangleMeshRoot(ao* root)
    { System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        return (Bentley.Civil.DTM.TriangleMeshBrowsingDelegate)handle.Target;
    }

    /// <summary>
    /// Same slot creation, for a contours delegate.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static ap* CreateContoursRoot(ap* root)
    {
        System.IntPtr handle = (System.IntPtr)System.Runtime.InteropServices.GCHandle.Alloc((object)null);
        *(void**)root = handle.ToPointer();
        return root;
    }

    /// <summary>
    /// Frees that handle and zeroes the word.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static void FreeContoursRoot(ap* root)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Free();
        *(int*)root = 0;
    }

    /// <summary>
    /// Points the slot at the contours delegate.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static ap* SetContoursRoot(ap* root, Bentley.Civil.DTM.ContoursBrowsingDelegate t)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Target = (object)t;
        return root;
    }

    /// <summary>
    /// Returns the target cast to the contours delegate type.
    /// </summary>
    internal static Bentley.Civil.DTM.ContoursBrowsingDelegate GetContoursRoot(ap* root)
    { System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        return (Bentley.Civil.DTM.ContoursBrowsingDelegate)handle.Target;
    }

    /// <summary>
    /// Same slot creation, for a points delegate.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static aq* CreatePointsRoot(aq* root)
    {
        System.IntPtr handle = (System.IntPtr)System.Runtime.InteropServices.GCHandle.Alloc((object)null);
        *(void**)root = handle.ToPointer();
        return root;
    }

    /// <summary>
    /// Frees that handle and zeroes the word.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static void FreePointsRoot(aq* root)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Free();
        *(int*)root = 0;
    }

    /// <summary>
    /// Points the slot at the points delegate.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static aq* SetPointsRoot(aq* root, Bentley.Civil.DTM.PointsBrowsingDelegate t)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Target = (object)t;
        return root;
    }

    /// <summary>
    /// Returns the target cast to the points delegate type.
    /// </summary>
    internal static Bentley.Civil.DTM.PointsBrowsingDelegate GetPointsRoot(aq* root)
    { System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        return (Bentley.Civil.DTM.PointsBrowsingDelegate)handle.Target;
    }

    /// <summary>
    /// Same slot creation, for a point-features delegate.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static ar* CreatePointFeaturesRoot(ar* root)
    {
        System.IntPtr handle = (System.IntPtr)System.Runtime.InteropServices.GCHandle.Alloc((object)null);
        *(void**)root = handle.ToPointer();
        return root;
    }

    /// <summary>
    /// Frees that handle and zeroes the word.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static void FreePointFeaturesRoot(ar* root)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Free();
        *(int*)root = 0;
    }

    /// <summary>
    /// Points the slot at the point-features delegate.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static ar* SetPointFeaturesRoot(ar* root, Bentley.Civil.DTM.PointFeaturesBrowsingDelegate t)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Target = (object)t;
        return root;
    }

    /// <summary>
    /// Returns the target cast to that delegate type.
    /// </summary>
    internal static Bentley.Civil.DTM.PointFeaturesBrowsingDelegate GetPointFeaturesRoot(ar* root)
    { System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        return (Bentley.Civil.DTM.PointFeaturesBrowsingDelegate)handle.Target;
    }

    /// <summary>
    /// Same slot creation, for a single-point-features delegate.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static at* CreateSinglePointFeaturesRoot(at* root)
    {
        System.IntPtr handle = (System.IntPtr)System.Runtime.InteropServices.GCHandle.Alloc((object)null);
        *(void**)root = handle.ToPointer();
        return root;
    }

    /// <summary>
    /// Frees that handle and zeroes the word.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static void FreeSinglePointFeaturesRoot(at* root)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Free();
        *(int*)root = 0;
    }

    /// <summary>
    /// Points the slot at the single-point-features delegate.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static at* SetSinglePointFeaturesRoot(at* root, Bentley.Civil.DTM.SinglePointFeaturesBrowsingDelegate t)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Target = (object)t;
        return root;
    }

    /// <summary>
    /// Returns the target cast to that delegate type.
    /// </summary>
    internal static Bentley.Civil.DTM.SinglePointFeaturesBrowsingDelegate GetSinglePointFeaturesRoot(at* root)
    { System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        return (Bentley.Civil.DTM.SinglePointFeaturesBrowsingDelegate)handle.Target;
    }

    /// <summary>
    /// Creates the slot ForwardSlopeIndicator reads at offset 8.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static au* CreateSlopeIndicatorsRoot(au* root)
    {
        System.IntPtr handle = (System.IntPtr)System.Runtime.InteropServices.GCHandle.Alloc((object)null);
        *(void**)root = handle.ToPointer();
        return root;
    }

    /// <summary>
    /// Frees that handle and zeroes the word.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static void FreeSlopeIndicatorsRoot(au* root)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Free();
        *(int*)root = 0;
    }

    /// <summary>
    /// Points the slot at the slope-indicators delegate.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static au* SetSlopeIndicatorsRoot(au* root, Bentley.Civil.DTM.SlopeIndicatorsBrowsingDelegate t)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Target = (object)t;
        return root;
    }

    /// <summary>
    /// Returns the target cast to the slope-indicators delegate type.
    /// </summary>
    internal static Bentley.Civil.DTM.SlopeIndicatorsBrowsingDelegate GetSlopeIndicatorsRoot(au* root)
    { System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        return (Bentley.Civil.DTM.SlopeIndicatorsBrowsingDelegate)handle.Target;
    }

    internal static uint StringVectorSize(std.ab* vector)
    { uint first = (uint)(*(int*)((int)vector + 4));
        int size;
        // String elements are 8 bytes, so the byte span is shifted right by 3: 40 bytes give 5
        // strings.
        if (first == 0u)
        { size = 0;
        }
        else
        { size = (*(int*)((int)vector + 8) - (int)first) >> 3;
        }
        return (uint)size;
    }

    /// <summary>
    /// Zeroes the three pointers first, so a zero capacity leaves an empty vector and returns
    /// false; otherwise it allocates through ku and sets first, last and end.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool AllocateStringVector(std.ab* vector, uint _Capacity)
    { *(int*)((int)vector + 4) = 0;
        *(int*)((int)vector + 8) = 0;
        *(int*)((int)vector + 12) = 0;
        if (_Capacity == 0u)
        {
            return false;
        }
        // 536870911 × 8 = 4294967288, so this is the largest count whose byte size fits in 32
        // bits; a larger count calls kn before allocating.
        if (536870911u < _Capacity)
        {
            kn();
        }
        // last starts equal to first, so the vector has size 0 and capacity _Capacity: a capacity
        // of 4 puts end 32 bytes past first.
        DtmString* storage = ku(_Capacity, null);
        *(DtmString**)((int)vector + 4) = storage;
        *(DtmString**)((int)vector + 8) = storage;
        *(int*)((int)vector + 12) = ((int)_Capacity * 8 + (int)storage);
        return true;
    }

    /// <summary>
    /// Runs DestroyStrings over [first, last), frees the block with operator delete, then zeroes
    /// all three pointers; a second call finds first null and only zeroes again.
    /// </summary>
    internal static void TidyStringVector(std.ab* vector)
    { uint first = (uint)(*(int*)((int)vector + 4));
        if (first != 0u)
        { DestroyStrings((DtmString*)first, (DtmString*)(*(int*)((int)vector + 8)), (std.av*)vector);
            // The block is freed after its strings, because DestroyStrings still reads the
            // elements.
            delete((void*)(*(int*)((int)vector + 4)));
        }
        *(int*)((int)vector + 4) = 0;
        *(int*)((int)vector + 8) = 0;
        *(int*)((int)vector + 12) = 0;
    }

    /// <summary>
    /// (end − first) / 24 gives the capacity: a 240-byte block holds 10 points.
    /// </summary>
    internal static uint PointVectorCapacity(std.ae* vector)
    { uint first = (uint)(*(int*)((int)vector + 4));
        int capacity;
        // A null first pointer gives capacity 0.
        if (first == 0u)
        { capacity = 0;
        }
        else
        { capacity = (*(int*)((int)vector + 12) - (int)first) / 24;
        }
        return (uint)capacity;
    }

    /// <summary>
    /// The same steps as AllocateStringVector, with 24-byte points; a zero capacity returns false
    /// with every pointer zero.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool AllocatePointVector(std.ae* vector, uint _Capacity)
    { *(int*)((int)vector + 4) = 0;
        *(int*)((int)vector + 8) = 0;
        *(int*)((int)vector + 12) = 0;
        if (_Capacity == 0u)
        {
            return false;
        }
        // 178956970 × 24 = 4294967280 fits in 32 bits and one more would not; a larger count calls
        // kp before allocating.
        if (178956970u < _Capacity)
        {
            kp();
        }
        // As with strings, last starts equal to first, and end is 24 bytes per slot past it.
        _dPoint3d* storage = ky(_Capacity, null);
        *(_dPoint3d**)((int)vector + 4) = storage;
        *(_dPoint3d**)((int)vector + 8) = storage;
        *(int*)((int)vector + 12) = ((int)_Capacity * 24 + (int)storage);
        return true;
    }

    /// <summary>
    /// Points need no per-element teardown, so only the block is freed; the pointers are zeroed
    /// either way.
    /// </summary>
    internal static void TidyPointVector(std.ae* vector)
    { uint first = (uint)(*(int*)((int)vector + 4));
        if (first != 0u)
        {
            // Only a non-null first pointer is passed to delete.
            delete((void*)first);
        }
        *(int*)((int)vector + 4) = 0;
        *(int*)((int)vector + 8) = 0;
        *(int*)((int)vector + 12) = 0;
    }

    /// <summary>
    /// Has ks fill _Count points from _Ptr with _Val, passing the vector as allocator, and returns
    /// the pointer just past them.
    /// </summary>
    internal static _dPoint3d* FillPoints(std.ae* vector, _dPoint3d* _Ptr, uint _Count, _dPoint3d* _Val)
    { ks(_Ptr, _Count, _Val, (std.ax*)vector);
        // _Ptr + 24 × _Count: 2 points from 0x2000 end at 0x2030.
        return (_dPoint3d*)((int)(_Count * 24u) + (int)_Ptr);
    }

    /// <summary>
    /// count is ignored; the whole block goes to operator delete.
    /// </summary>
    internal static void DeallocatePoints(std.ax* allocator, _dPoint3d* _Ptr, uint count)
    { delete((void*)_Ptr);
    }

    /// <summary>
    /// Passes the vector as the allocator argument to kz and returns kz's result.
    /// </summary>
    internal static DtmString* CopyStrings(std.ab* vector, std.ac _First, std.ac _Last, DtmString* _Ptr)
    { return kz(_First, _Last, _Ptr, (std.av*)vector);
    }

    /// <summary>
    /// Runs DestroyDtmString with flags 0 on each 8-byte element in [_First, _Last), freeing each
    /// string's text but not the element itself.
    /// </summary>
    internal static void DestroyStrings(DtmString* _First, DtmString* _Last, std.av* _Al)
    {
        DtmString* current = _First;
        // An empty range, where _First equals _Last, does nothing.
        if (_First != _Last)
        { do
            { DestroyDtmString(current, 0u);
                current = (DtmString*)((int)current + 8);
            }
            while (current != _Last);
        }
    }

    /// <summary>
    /// Passes the vector as the allocator argument to lf and returns lf's result.
    /// </summary>
    internal static _dPoint3d* CopyPoints(std.ae* vector, _dPoint3d* _First, _dPoint3d* _Last, _dPoint3d* _Ptr)
    { return lf(_First, _Last, _Ptr, (std.ax*)vector);
    }

    /// <summary>
    /// Frees the text pointer held in the string's first word when it is nonzero, and returns the
    /// original pointer in every case.
    /// </summary>
    internal static void* DestroyDtmString(DtmString* value, uint _Flags)
    { uint text = (uint)(*(int*)value);
        if (text != 0u)
        {
            delete((void*)text);
        }
        // Bit 0 of _Flags also frees the DtmString itself; DestroyStrings passes 0, so elements
        // inside a vector block stay put.
        if ((_Flags & 1u) != 0u)
        {
            delete((void*)value);
        }
        return (void*)value;
    }

    /// <summary>
    /// Compares only the first word of each iterator, its position pointer.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool IteratorsDiffer(std.ac* left, std.ac* _Right)
    { return *(int*)left != *(int*)_Right;
    }

    /// <summary>
    /// Copy-builds *_Ptr from _Val through fm, skipping fm when _Ptr is null.
    /// </summary>
    internal static void ConstructDtmString(DtmString* _Ptr, DtmString* _Val)
    {
        DtmString* target = _Ptr;
        void* place = (void*)_Ptr;
        // constructed stays false only if fm throws, which sends the finally block to the
        // two-argument delete.
        bool constructed = false;
        try
        {
            if (_Ptr != null)
            {
                fm(_Ptr, _Val);
            }
            constructed = true;
        }
        finally
        {
            // That delete has an empty body, so nothing is released on this path.
            if (!constructed)
            {
                delete((void*)target, place);
            }
        }
    }

    /// <summary>
    /// Empty: this two-argument delete releases nothing.
    /// </summary>
    internal static void delete(void* value, void* place)
    {
    }

    /// <summary>
    /// List records are 32 bytes, so (last − first) &gt;&gt; 5 counts them: 96 bytes give 3.
    /// </summary>
    internal static uint FeatureCacheCount(std.h* list)
    { uint first = (uint)(*(int*)((int)list + 4));
        int count;
        // A null first pointer counts 0.
        if (first == 0u)
        { count = 0;
        }
        else
        { count = (*(int*)((int)list + 8) - (int)first) >> 5;
        }
        return (uint)count;
    }

    /// <summary>
    /// True when the DllMain reason is unset or the vcclrit reason is set; otherwise true unless
    /// the DllMain reason is 0 or 1. So reason 2 with vcclrit unset gives true, and reason 1 gives
    /// false.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool IsSafeToInitialize()
    { if (__native_dllmain_reason == uint.MaxValue)
        {
            // uint.MaxValue here means no DllMain reason has been recorded.
            return true;
        }
        // Any recorded vcclrit reason allows initialization whatever the DllMain reason.
        if (__native_vcclrit_reason != uint.MaxValue)
        {
            return true;
        }
        return __native_dllmain_reason != 1u && __native_dllmain_reason != 0u;
    }

    /// <summary>
    /// Keeps a boxed int.MaxValue reachable to this point and reports 0; cookie is not read.
    /// </summary>
    internal static int KeepAliveExitCallback(void* cookie)
    {
        System.GC.KeepAlive((object)int.MaxValue);
        return 0;
    }

    /// <summary>
    /// True when ll() holds and eo is false, or when lm() holds, eq is false and native startup is
    /// still uninitialized.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool ShouldInitialize()
    { return (ll() && !eo) || (lm() && !eq && __native_startup_state == __enative_startup_state.__uninitialized);
    }

    /// <summary>
    /// Lets the module be marked uninitialized, after which DomainUnload does nothing.
    /// </summary>
    internal static void ResetModuleInitialized()
    { moduleInitialized = 0;
    }

    /// <summary>
    /// Clears the once-only guard DomainUnload sets.
    /// </summary>
    internal static void ResetUnloadStarted()
    { unloadStarted = 0;
    }

    internal static void ResetIsInitialized()
    { isInitialized = false;
    }

    internal static void ResetVtablesProgress()
    { vtablesProgress = d.Progress.State.NotStarted;
    }

    internal static void ResetProcessProgress()
    { processProgress = d.Progress.State.NotStarted;
    }

    internal static void ResetNativeProgress()
    { nativeProgress = d.Progress.State.NotStarted;
    }

    internal static void ResetAppDomainProgress()
    { appDomainProgress = d.Progress.State.NotStarted;
    }

    /// <summary>
    /// Stores the default-domain failure text in support's message root before calling lo, so the
    /// root holds this text while lo runs.
    /// </summary>
    internal static void InitializeDefaultDomain(d.LanguageSupport* support)
    { SetMessageRoot((bd*)support, "The C++ module failed to load while attempting to initialize the default appdomain.\n");
        lo();
    }

    /// <summary>
    /// Sets the unload-registration message, then registers DomainUnload.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static void RegisterDomainUnload(d.LanguageSupport* support)
    {
        SetMessageRoot((bd*)support, "The C++ module failed to load during registration for the unload events.\n");
        // If registering throws, the root already holds this stage's message.
        RegisterUnloadHandler(new System.EventHandler(DomainUnload));
    }

    /// <summary>
    /// Runs _app_exit_callback; Cleanup uses this wrapper, and DomainUnload calls the callback
    /// directly.
    /// </summary>
    internal static void InvokeAppExitCallback()
    { _app_exit_callback();
    }

    /// <summary>
    /// Runs _exit_callback and clears eo. Only when eu is set does it call _cexit, return native
    /// startup to uninitialized and clear eu; eq is cleared in every case, and the result is always
    /// 0.
    /// </summary>
    internal static int UninitializeNative(void* cookie)
    { _exit_callback();
        eo = false;
        if (eu)
        { _cexit();
            __native_startup_state = __enative_startup_state.__uninitialized;
            eu = false;
        }
        eq = false;
        return 0;
    }

    /// <summary>
    /// Acts once, and only after initialization: Interlocked.Exchange returns the old
    /// unloadStarted, so only the first caller sees 0.
    /// </summary>
    [System.Runtime.ConstrainedExecution.ReliabilityContract(System.Runtime.ConstrainedExecution.Consistency.WillNotCorruptState, System.Runtime.ConstrainedExecution.Cer.Success)]
    [System.Runtime.ConstrainedExecution.PrePrepareMethod]
    internal static void DomainUnload(object source, System.EventArgs arguments)
    { if (moduleInitialized != 0 && System.Threading.Interlocked.Exchange(ref unloadStarted, 1) == 0)
        {
            // With er at 2, the first domain to unload leaves 1 and skips mf; the last leaves 0
            // and calls it.
            bool lastDomain = System.Threading.Interlocked.Decrement(ref er) == 0;
            _app_exit_callback();
            // mf runs only for the domain that took er to 0, after its app exit callback.
            if (lastDomain)
            {
                mf();
            }
        }
    }

    /// <summary>
    /// Undoes Initialize's count: decrements er, runs the app exit callback and calls mf if er
    /// reached 0.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    [System.Runtime.ConstrainedExecution.ReliabilityContract(System.Runtime.ConstrainedExecution.Consistency.WillNotCorruptState, System.Runtime.ConstrainedExecution.Cer.Success)]
    internal static void Cleanup(d.LanguageSupport* support, System.Exception innerException)
    {
        try
        {
            // The same countdown as DomainUnload, without the once-only guard.
            bool lastDomain = System.Threading.Interlocked.Decrement(ref er) == 0;
            InvokeAppExitCallback();
            if (lastDomain)
            {
                mf();
            }
        }
        catch (System.Exception exception)
        {
            // A throw while undoing becomes ThrowNestedFailure with the original exception first;
            // a non-System.Exception throw passes null as the second.
            ThrowNestedFailure(innerException, exception);
        }
        catch
        {
            ThrowNestedFailure(innerException, null);
        }
    }

    /// <summary>
    /// Sets the generic failure text, counts this domain in er, then runs mc. On failure it undoes
    /// the count through Cleanup, only if the count was taken, and raises ThrowLoadFailure with the
    /// message root's current text.
    /// </summary>
    [System.Runtime.ConstrainedExecution.ReliabilityContract(System.Runtime.ConstrainedExecution.Consistency.WillNotCorruptState, System.Runtime.ConstrainedExecution.Cer.Success)]
    [System.Diagnostics.DebuggerStepThrough]
    internal static void Initialize(d.LanguageSupport* support)
    { bool registered = false;
        global::System.Runtime.CompilerServices.RuntimeHelpers.PrepareConstrainedRegions();
        try
        { SetMessageRoot((bd*)support, "The C++ module failed to load.\n");
            // The increment and the registered flag sit in the finally block of a constrained
            // region, which a thread abort cannot interrupt, so er is never raised without
            // registered being set.
            global::System.Runtime.CompilerServices.RuntimeHelpers.PrepareConstrainedRegions();
            try
            {
            }
            finally
            {
                System.Threading.Interlocked.Increment(ref er);
                registered = true;
            }
            // Any failure here is caught below, and the text reported is whatever the message root
            // holds at that moment.
            mc(support);
        }
        catch (System.Exception exception)
        { if (registered)
            {
                // Cleanup runs first, so er is already back down when the load failure is raised.
                Cleanup(support, exception);
            }
            // The message root is read at this point, after any text mc may have stored.
            ThrowLoadFailure(GetMessageRoot((bd*)support), exception);
        }
        catch
        { if (registered)
            {
                Cleanup(support, null);
            }
            ThrowLoadFailure(GetMessageRoot((bd*)support), (System.Exception)null);
        }
    }

    /// <summary>
    /// Creates the message slot in support's first word, the slot that SetMessageRoot and
    /// GetMessageRoot use.
    /// </summary>
    internal static d.LanguageSupport* ConstructLanguageSupport(d.LanguageSupport* support)
    { CreateMessageRoot((bd*)support);
        return support;
    }

    /// <summary>
    /// Frees support's message handle and zeroes the word.
    /// </summary>
    internal static void DestructLanguageSupport(d.LanguageSupport* support)
    { FreeMessageRoot((bd*)support);
    }

    /// <summary>
    /// Same slot creation, with a string target.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static bd* CreateMessageRoot(bd* root)
    {
        System.IntPtr handle = (System.IntPtr)System.Runtime.InteropServices.GCHandle.Alloc((object)null);
        *(void**)root = handle.ToPointer();
        return root;
    }

    /// <summary>
    /// Frees the message handle and zeroes the word.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static void FreeMessageRoot(bd* root)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Free();
        *(int*)root = 0;
    }

    /// <summary>
    /// Replaces the stored message text.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static bd* SetMessageRoot(bd* root, string t)
    {
        System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Target = (object)t;
        return root;
    }

    /// <summary>
    /// Returns the stored text cast to string, or null if none was set.
    /// </summary>
    internal static string GetMessageRoot(bd* root)
    { System.IntPtr handlePointer = new System.IntPtr(*(int*)root);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        return (string)handle.Target;
    }

    /// <summary>
    /// Registers mt's address with _atexit_m_appdomain.
    /// </summary>
    internal static void RegisterAppDomainExit()
    {
        _atexit_m_appdomain((delegate*<void>)(&mt));
    }

    /// <summary>
    /// Calls mq only when mr is false, then returns a fresh mr result, so it reports false if mq
    /// did not make mr true.
    /// </summary>
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [return: global::System.Runtime.InteropServices.MarshalAsAttribute(global::System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool EnsureExitListReady()
    { if (!mr())
        {
            // mq runs at most once per call.
            mq();
        }
        return mr();
    }

    /// <summary>
    /// When the exit list is ready, allocates 128 bytes of unmanaged memory for 32 four-byte
    /// entries, sets fb to the encoded start, fc to the same value and fa to 32, and returns 1;
    /// otherwise returns 0 and leaves them unchanged.
    /// </summary>
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    internal static int _initatexit_m()
    { bool expected = true;
        int result = 0;
        if (EnsureExitListReady() == expected)
        { System.IntPtr list = global::System.Runtime.InteropServices.Marshal.AllocHGlobal(128);
            // fb holds the encoded pointer, so readers must decode it before use.
            fb = (delegate*<void>*)_encode_pointer(list.ToPointer());
            fc = fb;
            // 128 bytes / 4 bytes per entry = 32 slots; with begin equal to end, the list starts
            // empty.
            fa = 32u;
            result = 1;
        }
        return result;
    }

    /// <summary>
    /// The same allocation for the app-domain list, filling the three app-domain statics.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static int _initatexit_app_domain()
    { bool expected = true;
        if (EnsureExitListReady() == expected)
        { System.IntPtr list = global::System.Runtime.InteropServices.Marshal.AllocHGlobal(128);
            __onexitbegin_app_domain = (delegate*<void>*)_encode_pointer(list.ToPointer());
            __onexitend_app_domain = __onexitbegin_app_domain;
            __exit_list_size_app_domain = 32u;
        }
        // Returns 1 even when EnsureExitListReady is false and nothing was set up.
        return 1;
    }

    /// <summary>
    /// Reads the first word; a nonzero value is rebuilt into a GCHandle and returned boxed.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static System.ValueType GetRootHandle(d.bh* root)
    { uint value = (uint)(*(int*)root);
        // A zero word returns null rather than a handle.
        if (value != 0u)
        { System.IntPtr handlePointer = new System.IntPtr((void*)value);
            return (System.ValueType)System.Runtime.InteropServices.GCHandle.FromIntPtr(handlePointer);
        }
        return null;
    }

    /// <summary>
    /// Returns the handle of the module that declares d.ThisModule.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static System.ModuleHandle GetThisModuleHandle()
    {
        return typeof(d.ThisModule).Module.ModuleHandle;
    }

    /// <summary>
    /// Treats the pointer's value as a metadata method token, resolves it in this module and
    /// returns the method's native entry point; the token must name a method of this module.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static delegate*<void*> ResolveMethodPointer(delegate*<void*> methodToken)
    { System.ModuleHandle module = GetThisModuleHandle();
        // The cast keeps only the low 32 bits of the pointer, which is where the token lies.
        System.RuntimeMethodHandle method = module.ResolveMethodHandle((int)(void*)methodToken);
        System.IntPtr pointer = method.GetFunctionPointer();
        return (delegate*<void*>)pointer.ToPointer();
    }
}
