/*
 * Declares the pinvoke surface to the native DTM engine library and to a few C and C++ runtime
 * helpers, all as static externs on Module1 that take and return raw pointers. The EntryPoint
 * string, not the managed name, picks each export, so several managed overloads reach distinct
 * native overloads of one function, and some managed names reach exports with other names. Global
 * functions use cdecl; members of the engine's DTM and draped-line classes use thiscall, where the
 * first pointer is the object. The code that shares Module1 calls some of these: malloc and
 * ImportFromHandles build a DTM from handle arrays, and the load-failure, unload, _cexit and
 * _encode_pointer helpers serve module startup and shutdown.
 */
using System;
using c;
using d;
using std;

internal unsafe partial class Module1
{
    /// <summary>
    /// Every engine import below is bound by decorated name, and its parameters and calling
    /// convention are those that the name gives: YA marks a global cdecl function.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?destroyMemoryOnBentleyDtmForPoints@@YAHPAPAU_dPoint3d@@HH@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int DestroyPointsMemory(_dPoint3d** p0, int p1, int p2);

    /// <summary>
    /// The index is a 32-bit long in the decorated name (J), so it is an int here.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?addPointToDtm@@YAHPAUDtmObject@@JPAU_dPoint3d@@H@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int AddPointToDtm(IBcDTM* p0, int p1, _dPoint3d* p2, int p3);

    /// <summary>
    /// Returns an int. After the DTM and an int pointer come eight doubles by value, then the
    /// address of a DTMDynamicFeature pointer and an int pointer, so the caller supplies storage
    /// for both.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?addStringToDtmFeatureCache@@YAHPAHNNNNNNPAN1PAUDTMFeatureCache@@PAH@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int AddStringToFeatureCache(IBcDTM* p0, int* p1, double p2, double p3, double p4, double p5, double p6, double p7, double p8, double p9, double p10, DTMDynamicFeature** p11, int* p12);

    /// <summary>
    /// The flag crosses as a bool pointer aimed at a one-byte managed bool, with no conversion; the
    /// six doubles go by value after it.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getPointFromDTM@@YAXPAUDtmObject@@NNNAAN1PAU_dPoint3d@@PAH2@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetPointFromDtm(IBcDTM* p0, bool* p1, double p2, double p3, double p4, double p5, double p6, double p7);

    /// <summary>
    /// Shares the native name addStringToDtmFeatureCache with AddStringToFeatureCache but binds a
    /// different decorated export, so the two managed methods never reach the same function; this
    /// one takes three doubles.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?addStringToDtmFeatureCache@@YAHPAHNNPAN2PAUDTMFeatureCache@@PAH@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int AddPointStringToFeatureCache(IBcDTM* p0, double p1, double p2, double p3, DTMDynamicFeature** p4, int* p5);

    /// <summary>
    /// After the DTM and two doubles every argument is a pointer, so the caller provides storage
    /// for a bool, four doubles, a feature pointer and an int, the last two in the same form
    /// AddStringToFeatureCache takes.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?queryDtmSlopeAndAspect@@YAXPAUDtmObject@@NNAANPA_NAAN33333PAPAUDTMFeatureCache@@PAH@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int QuerySlopeAndAspect(IBcDTM* p0, double p1, double p2, bool* p3, double* p4, double* p5, double* p6, double* p7, DTMDynamicFeature** p8, int* p9);

    /// <summary>
    /// Two further DTM pointers follow the int and the double, then two int pointers; as single
    /// pointers, the two DTMs must already exist when the call is made.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?splitDtm@@YAHPAUDtmObject@@HNPAU1@1PAH3@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int SplitDtm(IBcDTM* p0, int p1, double p2, IBcDTM* p3, IBcDTM* p4, int* p5, int* p6);

    /// <summary>
    /// Two ints follow the DTM pointer, as HH in the decorated name gives, and the result comes
    /// back as an int.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?addDtmFeatureByPointIndicesToDtmObject@@YAHPAUDtmObject@@HH@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int AddFeatureByPointIndices(IBcDTM* p0, int p1, int p2);

    /// <summary>
    /// Only the object's address crosses; the native DtmObject type is seen here as IBcDTM, which
    /// changes nothing in the call.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?DTMTriangulateDtmObject@@YAHPAUDtmObject@@@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int TriangulateDtm(IBcDTM* p0);

    /// <summary>
    /// PAH in the name is a pointer to a non-const int, so the callee may write through the int
    /// pointer passed here.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getDtmObjectTriangles@@YAHPAUDtmObject@@PAH@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetTriangles(IBcDTM* p0, int* p1);

    /// <summary>
    /// Each _dPoint3d takes 24 bytes, the stride the point-vector helpers of Module1 use, so a
    /// buffer for 10 points is 240 bytes.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getDtmObjectPointsArray@@YAHPAUDtmObject@@PAU_dPoint3d@@HH@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetPointsArray(IBcDTM* p0, _dPoint3d* p1, int p2, int p3);

    /// <summary>
    /// The order differs from GetPointsArray: the int comes before the point buffer, as
    /// HPAU_dPoint3d in the decorated name gives.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getDtmObjectBoundaryPntsArray@@YAHPAUDtmObject@@HPAU_dPoint3d@@@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetBoundaryPointsArray(IBcDTM* p0, int p1, _dPoint3d* p2);

    /// <summary>
    /// This overload writes the count through the pointer, while the next one takes a second pointer.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getDtmObjectPointsCount@@YAHPAUDtmObject@@PAK@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetPointsCount(IBcDTM* p0, uint* p1);

    /// <summary>
    /// Second overload of getDtmObjectPointsCount: the 1 in its name repeats the earlier PAK type,
    /// so two unsigned long pointers become two uint pointers here.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getDtmObjectPointsCount@@YAHPAUDtmObject@@PAK1@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetPointsCounts(IBcDTM* p0, uint* p1, uint* p2);

    /// <summary>
    /// One of four managed methods bound to separate decorated overloads of getDtmMinimumMaximumZ;
    /// the managed name chosen decides which native overload runs.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getDtmMinimumMaximumZ@@YAHPAUDtmObject@@HHNNAH00AN@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetMinMaxZInRange(IBcDTM* p0, int p1, int p2, double p3, double p4, int* p5, int* p6, double* p7);

    /// <summary>
    /// Differs from GetMinMaxZInRange by taking one double instead of two before the two int
    /// pointers and the double pointer.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getDtmMinimumMaximumZ@@YAHPAUDtmObject@@HHHDAH0AN@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetMinMaxZForCount(IBcDTM* p0, int p1, int p2, double p3, int* p4, int* p5, double* p6);

    /// <summary>
    /// Has the same managed parameter list as GetMinMaxZInRange yet binds another decorated export,
    /// so only the managed name tells the two apart at a call site.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getDtmMinimumMaximumZ@@YAHPAUDtmObject@@HJJNDAH0AN@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetMinMaxZForIndexRange(IBcDTM* p0, int p1, int p2, double p3, double p4, int* p5, int* p6, double* p7);

    /// <summary>
    /// Same managed shape as GetMinMaxZForCount but bound to the fourth export of
    /// getDtmMinimumMaximumZ.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getDtmMinimumMaximumZ@@YAHPAUDtmObject@@HPAHH1DA6AX_N@Z0AN@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetMinMaxZForIndices(IBcDTM* p0, int p1, int p2, double p3, int* p4, int* p5, double* p6);

    /// <summary>
    /// Takes the object alone and returns an int; UnfixDtm below has the same one-pointer cdecl
    /// shape but binds its own export.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?DTMFix@@YAHPAUDtmObject@@@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int FixDtm(IBcDTM* p0);

    /// <summary>
    /// Same single-pointer shape as FixDtm; the two are separate exports and neither depends on the
    /// other's declaration.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?DTMUnFix@@YAHPAUDtmObject@@@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int UnfixDtm(IBcDTM* p0);

    /// <summary>
    /// Takes an IBcDTMInput pointer, while the export names its parameter a DtmObject; only the
    /// address crosses, so the managed pointer type does not change the call.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?DTM_Release@@YAHPAUDtmObject@@@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int ReleaseInput(IBcDTMInput* p0);

    /// <summary>
    /// The decorated name gives an int, an int pointer, a repeat of that int pointer (the 1) and a
    /// double, which this declaration follows in order.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?interpolatePointZUsingXY@@YAHPAUDtmObject@@HPAH1N@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int InterpolatePointZ(IBcDTMInput* p0, int p1, int* p2, int* p3, double p4);

    /// <summary>
    /// Takes the IBcDTMInput pointer type that GetDtmInput returns, plus an int, and returns an
    /// int.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getDtmLoadedFlag@@YAHPAUDtmObject@@@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetLoadedFlag(IBcDTMInput* p0, int p1);

    /// <summary>
    /// The decorated name gives the index as J, a 32-bit long on Windows, so an int carries it.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?deletePointFromDtmObject@@YAHPAUDtmObject@@J@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int DeletePointFromInput(IBcDTMInput* p0, int p1);

    /// <summary>
    /// One of four managed methods bound to overloads of addPointToDtmPtr; this one has an int
    /// before the point buffer. J and PAJ map to int and int pointer because long is 32 bits on
    /// Windows.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?addPointToDtmPtr@@YAHPAUDtmObject@@HPAU_dPoint3d@@HJPAJ@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int AddTypedPoints(IBcDTMInput* p0, int p1, _dPoint3d* p2, int p3, int p4, int* p5);

    /// <summary>
    /// Buffer overload: a point pointer, an int, a 32-bit long carried as int, and a pointer to
    /// long carried as an int pointer.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?addPointToDtmPtr@@YAHPAUDtmObject@@PAU_dPoint3d@@HJPAJ@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int AddPointsToInput(IBcDTMInput* p0, _dPoint3d* p1, int p2, int p3, int* p4);

    /// <summary>
    /// Passes one _dPoint3d by value, 24 bytes copied onto the stack, and then an int pointer; C#
    /// overload resolution picks this form for a struct argument followed only by a pointer.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?addPointToDtmPtr@@YAHPAUDtmObject@@U_dPoint3d@@PAJ@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int AddPointsToInput(IBcDTMInput* p0, _dPoint3d p1, int* p2);

    /// <summary>
    /// Same by-value point as the previous overload plus an int, which the decorated name gives as
    /// a 32-bit long (J).
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?addPointToDtmPtr@@YAHPAUDtmObject@@U_dPoint3d@@JPAJ@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int AddPointsToInput(IBcDTMInput* p0, _dPoint3d p1, int p2, int* p3);

    /// <summary>
    /// The caller provides the point buffer and then an int, in the order PAU_dPoint3d and H give
    /// in the decorated name.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getDtmObjectTinErrorPoints@@YAHPAUDtmObject@@PAU_dPoint3d@@H@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetTinErrorPoints(IBcDTMInput* p0, _dPoint3d* p1, int p2);

    /// <summary>
    /// The point goes by value (U_dPoint3d, not PAU), so the callee works on a copy and the
    /// caller's struct cannot be written.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?addBreakLineToDtm@@YAHPAUDtmObject@@U_dPoint3d@@@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int AddBreakLine(IBcDTMInput* p0, _dPoint3d p1);

    /// <summary>
    /// Both doubles pass by value (NN); this one takes the IBcDTM pointer, not the IBcDTMInput
    /// pointer the imports just above use.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?addClipRegionToDtm@@YAHPAUDtmObject@@NN@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int AddClipRegion(IBcDTM* p0, double p1, double p2);

    /// <summary>
    /// The transform struct crosses by pointer without marshalling, so its managed layout must
    /// match the native one byte for byte.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?useDtmObjectUnitsFactor@@YAHPAUDtmObject@@PAUtransform@@@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int UseUnitsFactor(IBcDTM* p0, transform* p1);

    /// <summary>
    /// The decorated name returns a BcDtmEdges pointer, typed IBcDTMEdges here; whatever address
    /// the engine returns, null included, reaches the caller unchanged.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?createBcDtmEdgeObject@@YAPAUBcDtmEdges@@PAUDtmObject@@HPAU_dPoint3d@@H@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern IBcDTMEdges* CreateEdges(IBcDTM* p0, int p1, _dPoint3d* p2, int p3);

    /// <summary>
    /// Three ints, then a point buffer and an int, follow the DTM; the result is a mesh object
    /// pointer typed IBcDTMMesh.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?createMeshFromPointRange@@YAPAUBcDtmMesh@@PAUDtmObject@@HHHPAU_dPoint3d@@H@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern IBcDTMMesh* CreateMeshFromPointRange(IBcDTM* p0, int p1, int p2, int p3, _dPoint3d* p4, int p5);

    /// <summary>
    /// An int and then a double, both by value (HN), follow the DTM pointer; the result is an int.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?insertFeatureIntoDtmObject@@YAHPAUDtmObject@@HN@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int InsertFeature(IBcDTM* p0, int p1, double p2);

    /// <summary>
    /// The PAU1@ in the name reuses the DtmObject type for the second argument; a point buffer and
    /// an int follow, and a DTM pointer is returned.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?offsetDtmObject@@YAPAUDtmObject@@PAU1@PAU_dPoint3d@@H@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern IBcDTM* OffsetDtm(IBcDTM* p0, IBcDTM* p1, _dPoint3d* p2, int p3);

    /// <summary>
    /// The 1 in PAU1@ refers back to the DtmObject name, so the argument and the returned pointer
    /// share one native type, IBcDTM on this side.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?copyDtmObject@@YAPAUDtmObject@@PAU1@@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern IBcDTM* CopyDtm(IBcDTM* p0);

    /// <summary>
    /// Two DtmObject pointers, the 0 repeating the first parameter's type; nothing in the signature
    /// tells source from target, so argument order is the only guide.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?DTM_CopyProperties@@YAHPAUDtmObject@@0@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int CopyProperties(IBcDTM* p0, IBcDTM* p1);

    /// <summary>
    /// First of three managed bindings to overloads of calculateDtmVolumes; it takes a second DTM,
    /// a point buffer and a VOLRANGETAB pointer. std.ab is the vector type that
    /// ConstructStringVector sets up and DestroyStringVector tears down.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?calculateDtmVolumes@@YAHPAUDtmObject@@0NN00PAHPA_NPAMNNPAUDTMVOLRANGETAB@@H@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int CalculateVolumesBetween(IBcDTM* p0, double* p1, double* p2, double* p3, double* p4, int* p5, double* p6, std.ab* p7, IBcDTM* p8, int p9, _dPoint3d* p10, int p11, VOLRANGETAB* p12, int p13);

    /// <summary>
    /// Same as CalculateVolumesBetween except that an int and a double take the place of the second
    /// DTM pointer.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?calculateDtmVolumes@@YAHPAUDtmObject@@NNN00PAHPA_NPAMNNPAUDTMVOLRANGETAB@@H@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int CalculateVolumesToElevation(IBcDTM* p0, double* p1, double* p2, double* p3, double* p4, int* p5, double* p6, std.ab* p7, int p8, double p9, _dPoint3d* p10, int p11, VOLRANGETAB* p12, int p13);

    /// <summary>
    /// The shortest volumes overload: three double pointers, a std.ab vector pointer, a second DTM
    /// and a point buffer with its int.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?calculateDtmVolumes@@YAHPAUDtmObject@@NN0P_N1PAU1@PAU_dPoint3d@@H@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int CalculateVolumes(IBcDTM* p0, double* p1, double* p2, double* p3, std.ab* p4, IBcDTM* p5, _dPoint3d* p6, int p7);

    /// <summary>
    /// Bound by an undecorated name with ThisCall: on 32-bit x86 the first pointer goes in the ECX
    /// register, the rest go on the stack, and the callee pops them.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "DTMCalculateCutFillIncDecOld", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int CalculateCutFillIncDec(IBcDTM* p0, double* p1, double* p2, double* p3, double* p4, std.ab* p5, IBcDTM* p6, _dPoint3d* p7, int p8, VOLRANGETAB* p9, int p10);

    /// <summary>
    /// ThisCall and undecorated like the previous import; a double by value replaces the second DTM
    /// pointer.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "DTMCalculateCutFillIncDecV2", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int CalculateCutFillIncDecToElevation(IBcDTM* p0, double* p1, double* p2, double* p3, double* p4, std.ab* p5, double p6, _dPoint3d* p7, int p8, VOLRANGETAB* p9, int p10);

    /// <summary>
    /// ThisCall variant without the std.ab vector argument; it still takes the second DTM, a point
    /// buffer and a VOLRANGETAB pointer.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "DTMCalculateCutFillIncDecXY", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int CalculateCutFillIncDecXY(IBcDTM* p0, double* p1, double* p2, double* p3, double* p4, IBcDTM* p5, _dPoint3d* p6, int p7, VOLRANGETAB* p8, int p9);

    /// <summary>
    /// Cdecl, decorated counterpart of CalculateCutFillIncDecXY with a double in place of the
    /// second DTM; here the caller, not the callee, clears the stack.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?DTMCalculateCutFillIncDecXY@@YAHPAUDtmObject@@NNNNN0PAU_dPoint3d@@HPAUDTMVOLRANGETAB@@H@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int CalculateCutFillIncDecXYToElevation(IBcDTM* p0, double* p1, double* p2, double* p3, double* p4, double p5, _dPoint3d* p6, int p7, VOLRANGETAB* p8, int p9);

    /// <summary>
    /// One double by value follows the DTM, as N in the decorated name gives.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?scanFeaturesForFalseLowsHighs@@YAHPAUDtmObject@@N@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int ScanForFalseLowsHighs(IBcDTM* p0, double p1);

    /// <summary>
    /// Bound by its decorated name, with the leading question mark, so the export must
    /// carry exactly this name.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?setElevationsForDtmModification@@YAHPAUDtmObject@@NNHNN@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int SetModificationElevations(IBcDTM* p0, double p1, double p2, double p3, double p4, double p5);

    /// <summary>
    /// PAPAU1@ is a pointer to a DtmObject pointer, carried as IBcDTM**, so the caller passes the
    /// address of a pointer slot; two ints follow the point buffer.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?splitDtmUsingPointsRange@@YAHPAUDtmObject@@PAPAU1@PAU_dPoint3d@@HH@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int SplitUsingPointsRange(IBcDTM* p0, IBcDTM** p1, _dPoint3d* p2, int p3, int p4);

    /// <summary>
    /// Two DtmObject pointers, the 0 repeating the first; argument order is all that tells the two
    /// DTMs apart.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?AdjustDtmToHaveSameBoundaryAndHullAsAnotherDtm@@YAHPAUDtmObject@@0@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int MatchBoundaryAndHull(IBcDTM* p0, IBcDTM* p1);

    /// <summary>
    /// Same two-DTM cdecl shape as MatchBoundaryAndHull, bound to its own export.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?DTMDeletePoint@@YAHPAUDtmObject@@0@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int DeleteMatchingPoints(IBcDTM* p0, IBcDTM* p1);

    /// <summary>
    /// The four-argument QueryHull binds getDtmBoundaryPointsArrayFromClip; C# picks it over the
    /// two-argument form by argument count.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getDtmBoundaryPointsArrayFromClip@@YAHPAUDtmObject@@PAUtransform@@PAU_dPoint3d@@H@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int QueryHull(IBcDTM* p0, double* p1, _dPoint3d* p2, int p3);

    /// <summary>
    /// This QueryHull reaches pointInDtmHull, a different export from the four-argument overload,
    /// despite the shared managed name.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?pointInDtmHull@@YAHPAUDtmObject@@PAU_dPoint3d@@@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int QueryHull(IBcDTM* p0, double* p1);

    /// <summary>
    /// Takes the address of a feature pointer and a pointer to a C# long, which is 64 bits.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?countDtmFeaturesWithString@@YAHPAUDtmObject@@PAVDtmString@@@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int CountFeaturesWithString(IBcDTM* p0, IBcDTMFeature** p1, long* p2);

    /// <summary>
    /// Every argument after the DTM is a pointer: three doubles, a point buffer, an int and a
    /// second point buffer.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getDtmObjectTriangle@@YAHPAUDtmObject@@NNNPAU_dPoint3d@@PAHPAU2@@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetTriangleAtPoint(IBcDTM* p0, double* p1, double* p2, double* p3, _dPoint3d* p4, int* p5, _dPoint3d* p6);

    /// <summary>
    /// PAPAU_dPoint3d and PAH: the callee receives the address of the caller's point-pointer slot
    /// and of an int; DestroyPointsMemory takes the same _dPoint3d** type.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getDtmObjectTinVoidPoints@@YAHPAUDtmObject@@PAPAU_dPoint3d@@PAH@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetTinVoidPoints(IBcDTM* p0, _dPoint3d** p1, int* p2);

    /// <summary>
    /// A single-pointer cdecl call returning int, like the group of object queries that follows.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?deleteAllPointsFromDtmObject@@YAHPAUDtmObject@@@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int DeleteAllPoints(IBcDTM* p0);

    /// <summary>
    /// Its only output is the int return value; GetPointsCount, by contrast, takes a pointer to
    /// write into.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getDtmNumberOfFeatures@@YAHPAUDtmObject@@@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetNumberOfFeatures(IBcDTM* p0);

    /// <summary>
    /// Same one-argument shape as GetNumberOfFeatures, with the result as a plain int.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getDtmObjectMemorySize@@YAHPAUDtmObject@@@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetMemorySize(IBcDTM* p0);

    /// <summary>
    /// Takes only the object pointer; any state it affects lives on the native side of that
    /// pointer.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?resetDtm@@YAHPAUDtmObject@@@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int ResetDtm(IBcDTM* p0);

    /// <summary>
    /// One argument, int result, like GetNumberOfFeatures.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getNumberOfDTMElements@@YAHPAUDtmObject@@@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetNumberOfElements(IBcDTM* p0);

    /// <summary>
    /// Pairs by name with IsValid below; both take the object alone and return int.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?markDtmInvalid@@YAHPAUDtmObject@@@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int MarkInvalid(IBcDTM* p0);

    /// <summary>
    /// Returns an int, not a bool, so callers test the value themselves.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?isDtmValid@@YAHPAUDtmObject@@@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int IsValid(IBcDTM* p0);

    /// <summary>
    /// Also an int result rather than bool, with the same one-pointer shape as IsValid.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?isDtmDataModified@@YAHPAUDtmObject@@@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int IsDataModified(IBcDTM* p0);

    /// <summary>
    /// Two point pointers after the DTM; the 1 in the decorated name repeats the first one's type.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getDtmHullAndBoundingCube@@YAHPAUDtmObject@@PAU_dPoint3d@@1@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetHullAndBoundingCube(IBcDTM* p0, _dPoint3d* p1, _dPoint3d* p2);

    /// <summary>
    /// All three buffers go as raw char pointers, with no string conversion on the way.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getDtmObjectResolution@@YAHPAUDtmObject@@PADH@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetResolution(IBcDTM* p0, char* p1, char* p2, char* p3);

    /// <summary>
    /// The buffer pointer passes through as is; no marshalling copies text in or out.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getDtmObjectTemplate@@YAHPAUDtmObject@@PAD@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetTemplate(IBcDTM* p0, char* p1);

    /// <summary>
    /// Same shape as GetTemplate: the DTM and one char pointer.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getDtmObjectOffsetIdentifier@@YAHPAUDtmObject@@PAD@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetOffsetIdentifier(IBcDTM* p0, char* p1);

    /// <summary>
    /// The stream object pointer crosses untouched, next to the DTM it targets.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?DTMLoadFromStream@@YAHPAUDtmObject@@PAPD@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int LoadFromStream(IBcDTM* p0, IBcDtmStream* p1);

    /// <summary>
    /// PADK: a char pointer and an unsigned long, carried as an sbyte pointer and a uint.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?loadTinTemplateFromFile@@YAHPAUDtmObject@@PADK@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int LoadTinTemplate(IBcDTM* p0, sbyte* p1, uint p2);

    /// <summary>
    /// Single-pointer query returning int.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getDtmObjectCalculateCutFillIncDecFlag@@YAHPAUDtmObject@@@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetCutFillIncDecFlag(IBcDTM* p0);

    /// <summary>
    /// Single-pointer call returning int; it takes no mode argument.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?DTMUnsetQuickPointMode@@YAHPAUDtmObject@@@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int UnsetQuickPointMode(IBcDTM* p0);

    /// <summary>
    /// NNHN: two doubles, an int and a double, in that order after the DTM.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?addGridResFromStToDtmPtr@@YAHPAUDtmObject@@NNHN@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int AddGridResolution(IBcDTM* p0, double p1, double p2, int p3, double p4);

    /// <summary>
    /// The parameterless CreateDtm binds an undecorated export, bcDTM_loadDtm; the (int, int)
    /// overload below binds DTM_Create instead.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "bcDTM_loadDtm", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern IBcDTM* CreateDtm();

    /// <summary>
    /// Two ints (HH); the new object's address comes back typed IBcDTM.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?DTM_Create@@YAPAUDtmObject@@HH@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern IBcDTM* CreateDtm(int p0, int p1);

    /// <summary>
    /// Returns the IBcDTMInput pointer type that ReleaseInput, InterpolatePointZ and the
    /// AddPointsToInput overloads take.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?addPointToDTMinput@@YAHPAUDtmObject@@J@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern IBcDTMInput* GetDtmInput(IBcDTM* p0);

    /// <summary>
    /// No EntryPoint, so the export is looked up by the managed name ImportFromHandles.
    /// CreateDtmFromHandles calls it with the header and five pointer tables it built with malloc,
    /// any of which may be null.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern IBcDTM* ImportFromHandles(void* p0, void* p1, void* p2, void* p3, void* p4, void* p5);

    /// <summary>
    /// All eight native parameters are passed; the shared-data structures are untyped pointers here.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?bcDTM_importFromMemory@@YAPAUBC_DTM_OBJ@@PAUDTMSHARED_DATA@@PAXH1PAUDTMSHARED_DATA_FLIST@@PAU4@PAPAX1@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern IBcDTM* ImportFromMemory(void* p0, void* p1, int p2, void* p3, void* p4, void* p5, void** p6, void* p7);

    /// <summary>
    /// The managed name equals the native one; it takes an 8-bit path, the address of a point-array
    /// pointer and an int pointer.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?bcDTM_importXYZFileToPointArray@@YAHPADPAPAU_dPoint3d@@PAH@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int bcDTM_importXYZFileToPointArray(sbyte* p0, _dPoint3d** p1, int* p2);

    /// <summary>
    /// PAPAD and PAK: the address of a char pointer and of an unsigned long, carried as sbyte** and
    /// uint*.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getDtmMemoryPointer@@YAHPAUDtmObject@@PAPADPAK@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetMemoryPointer(IBcDTM* p0, sbyte** p1, uint* p2);

    /// <summary>
    /// Takes a byte pointer and a uint length (PADK) and returns a DTM pointer; the pair has the
    /// same types that GetMemoryPointer writes.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?loadCompressedDtmFromMemory@@YAPAUDtmObject@@PADK@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern IBcDTM* LoadCompressedFromMemory(sbyte* p0, uint p1);

    /// <summary>
    /// The path is an sbyte pointer matching the native char pointer; no string marshalling
    /// happens, so callers turn managed strings into 8-bit bytes themselves.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?DTM_LoadFromFile@@YAPAUDtmObject@@PAD@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern IBcDTM* LoadFromFile(sbyte* p0);

    /// <summary>
    /// Same 8-bit path argument as LoadFromFile, returning a DTM pointer.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?loadEmptyTinFile@@YAPAUDtmObject@@PAD@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern IBcDTM* LoadEmptyTin(sbyte* p0);

    /// <summary>
    /// Takes a C# char pointer, passed without conversion.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?loadDtmCreateTemplate@@YAPAUDtmObject@@PAD@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern IBcDTM* LoadCreateTemplate(char* p0);

    /// <summary>
    /// Same single char-pointer argument as LoadCreateTemplate.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?loadSparsedPointDrape@@YAPAUDtmObject@@PAD@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern IBcDTM* LoadSparsePointDrape(char* p0);

    /// <summary>
    /// The V in PAVDtmStream marks a class type; only its address crosses, typed IBcDtmStream here.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?DTM_Load@@YAPAUDtmObject@@PAVDtmStream@@@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern IBcDTM* LoadFromDtmStream(IBcDtmStream* p0);

    /// <summary>
    /// The managed name free binds the engine's DTM_Free, while the managed malloc binds
    /// bcMem_malloc and bcMem_free is a separate import.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?DTM_Free@@YAXPAD@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern void free(void* p0);

    /// <summary>
    /// An 8-bit path in, a DTM pointer out, like LoadFromFile but through its own export.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?DTM_Open@@YAPAUDtmObject@@PAD@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern IBcDTM* OpenDtm(sbyte* p0);

    /// <summary>
    /// Binds bcMem_malloc, the same export as bcMem_malloc below; CreateDtmFromHandles uses this
    /// name for its pointer tables, four bytes per entry.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?bcMem_malloc@@YAPAXI@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern void* malloc(uint p0);

    /// <summary>
    /// Frees one pointer and returns int; bcMem_freeAndClear below takes the pointer's address
    /// instead.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?bcMem_free@@YAHPAX@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int bcMem_free(void* p0);

    /// <summary>
    /// Takes two int pointers and the address of an sbyte pointer, so the caller supplies storage
    /// for all three.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?bcdtmUtility_getLastDtmErrorMessage@@YAHPAH0PAPADPAD@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int bcdtmUtility_getLastDtmErrorMessage(int* p0, int* p1, sbyte** p2);

    /// <summary>
    /// QAE marks a public thiscall member of the draped-line point class; it takes nothing but the
    /// object and returns a double.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getElevation@BcDtmDrapedLinePoint@@QAENXZ", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern double GetDrapedPointElevation(IBcDTMDrapedLinePoint* p0);

    /// <summary>
    /// Takes an int and returns a 32-bit long (J), carried as int.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getIndex@BcDtmDrapedLinePoint@@QAEJH@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetDrapedPointIndex(IBcDTMDrapedLinePoint* p0, int p1);

    /// <summary>
    /// No arguments besides the object; thiscall puts the point pointer in ECX.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getPointType@BcDtmDrapedLinePoint@@QAEHXZ", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetDrapedPointType(IBcDTMDrapedLinePoint* p0);

    /// <summary>
    /// QBE marks a const member; the caller passes the _dPoint3d to fill as the second pointer.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getCoordinates@BcDtmDrapedLinePoint@@QBEXPAU_dPoint3d@@@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetDrapedPointCoordinates(IBcDTMDrapedLinePoint* p0, _dPoint3d* p1);

    /// <summary>
    /// Same argument-free member shape as GetDrapedPointType.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getDimension@BcDtmDrapedLinePoint@@QAEHXZ", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetDrapedPointDimension(IBcDTMDrapedLinePoint* p0);

    /// <summary>
    /// UAE marks a public virtual member; calling it through the export runs exactly this function,
    /// not an override the object's vtable might hold.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getPointsCount@BcDtmDrapedLine@@UAEHXZ", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetDrapedLinePointsCount(IBcDTMDrapedLine* p0);

    /// <summary>
    /// UBE: virtual and const. Takes a pointer to an array of point pointers and an int.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getPoints@BcDtmDrapedLine@@UBEHPAPAVBcDtmDrapedLinePoint@@H@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetDrapedLinePoints(IBcDTMDrapedLine* p0, IBcDTMDrapedLinePoint** p1, int p2);

    /// <summary>
    /// The runtime helper behind C++ dynamic_cast: object pointer, vftable offset, source and
    /// target type descriptors, and a flag that is nonzero for a reference cast. A failed pointer
    /// cast returns null.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("vcruntime140.dll", EntryPoint = "__RTDynamicCast", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern void* __RTDynamicCast(void* p0, int p1, void* p2, void* p3, int p4);

    /// <summary>
    /// Same export as malloc above, reachable under its own name; both managed names reach one
    /// function.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?bcMem_malloc@@YAPAXI@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern void* bcMem_malloc(uint p0);

    /// <summary>
    /// Takes the address of the pointer to free (PAPAX), not the pointer itself.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?bcMem_freeAndClear@@YAHPAPAX@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int bcMem_freeAndClear(void** p0);

    /// <summary>
    /// Fifteen arguments: the first is the address of a side-slope table pointer, and the last two
    /// are a triple pointer to BC_DTM_OBJ and an int pointer.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?bcDTM_calculateSideSlopes@@YAHPAPAUDTM_SIDE_SLOPE_TABLE@@PAHHPAUDTM_SLOPE_TABLE@@HHHNN0HJJPAPAPAUBC_DTM_OBJ@@0@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int bcDTM_calculateSideSlopes(DTM_SIDE_SLOPE_TABLE** p0, int* p1, int p2, DTM_SLOPE_TABLE* p3, int p4, int p5, int p6, double p7, double p8, _dPoint3d* p9, int p10, int p11, int p12, BC_DTM_OBJ*** p13, int* p14);

    /// <summary>
    /// Virtual member Export with no arguments, returning a BC_DTM_OBJ pointer; ExportToFile binds
    /// another overload of the same member.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?Export@BcDTM@@UAEPAUBC_DTM_OBJ@@XZ", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern BC_DTM_OBJ* ExportDtmObject(IBcDTM* p0);

    /// <summary>
    /// Two uints (II) in, a void pointer out.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?bcMem_calloc@@YAPAXII@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern void* bcMem_calloc(uint p0, uint p1);

    /// <summary>
    /// A virtual member with no arguments besides the DTM in ECX.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getNumPoints@BcDTM@@UAEHXZ", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetNumPoints(IBcDTM* p0);

    /// <summary>
    /// After the DTM: an int, a point by value, an int pointer, the address of a point pointer and
    /// another int pointer.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getPointsOfInterestAlongFeatures@BcDTM@@UAEHHU_dPoint3d@@PAHPA2@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetPointsOfInterestAlongFeatures(IBcDTM* p0, int p1, _dPoint3d p2, int* p3, _dPoint3d** p4, int* p5);

    /// <summary>
    /// An 8-bit file name and two int pointers (PAD, PAH, then 1 repeating PAH).
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?bcDTM_getLasFileFeatureTypes@@YAHPADPAH1@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int bcDTM_getLasFileFeatureTypes(sbyte* p0, int* p1, int* p2);

    /// <summary>
    /// Export overload taking a char pointer and an int (PADH) and returning int.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?Export@BcDTM@@UAEHPADH@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int ExportToFile(IBcDTM* p0, sbyte* p1, int p2);

    /// <summary>
    /// A thiscall member: the DTM, a char pointer and two int pointers.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?getPointsOfInterestAlongBreaklines@BcDTM@@UAEHPAUTIN_ANNOTATION_NODE@@PAU_dPoint3d@@PAH2@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int GetPointsOfInterestAlongBreaklines(IBcDTM* p0, char* p1, int* p2, int* p3);

    /// <summary>
    /// First of five C++ exception-handling helpers bound from the C runtime library; this one
    /// takes no arguments and returns an int.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("ucrtbased.dll", EntryPoint = "__CxxQueryExceptionSize", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int __CxxQueryExceptionSize();

    /// <summary>
    /// Takes two untyped pointers and returns an int.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("ucrtbased.dll", EntryPoint = "__CxxRegisterExceptionObject", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int __CxxRegisterExceptionObject(void* p0, void* p1);

    /// <summary>
    /// Three pointers and an int, returning int.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("ucrtbased.dll", EntryPoint = "__CxxExceptionFilter", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int __CxxExceptionFilter(void* p0, void* p1, int p2, void* p3);

    /// <summary>
    /// One pointer in, an int out.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("ucrtbased.dll", EntryPoint = "__CxxDetectRethrow", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int __CxxDetectRethrow(void* p0);

    /// <summary>
    /// Returns nothing; takes a pointer and an int.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("ucrtbased.dll", EntryPoint = "__CxxUnregisterExceptionObject", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern void __CxxUnregisterExceptionObject(void* p0, int p1);

    /// <summary>
    /// Carries no DllImport attribute: only the MethodImpl flags, with PreserveSig keeping the
    /// signature exactly as written.
    /// </summary>
    [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | global::System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern void* _getFiberPtrId();

    /// <summary>
    /// Cdecl, one int argument, no result.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern void _amsg_exit(int p0);

    /// <summary>
    /// Like _getFiberPtrId: no DllImport, only Unmanaged and PreserveSig.
    /// </summary>
    [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | global::System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern void __security_init_cookie();

    /// <summary>
    /// StdCall with a single uint, the shape of the Win32 Sleep function, unlike the cdecl helpers
    /// around it.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.StdCall, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern void Sleep(uint p0);

    /// <summary>
    /// Initialize calls this in its catch blocks with the message held in the support object's
    /// message root and the caught exception, or null when the throw was not a System.Exception.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern void ThrowLoadFailure(string p0, System.Exception p1);

    /// <summary>
    /// Message-only form, with no inner exception.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern void ThrowLoadFailure(string p0);

    /// <summary>
    /// Takes no arguments and returns nothing.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern void RaiseLoadFailure();

    /// <summary>
    /// Cleanup calls this when undoing a failed Initialize throws again, passing the original
    /// exception first and the new one second, or null for the second when the new throw is not a
    /// System.Exception.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern void ThrowNestedFailure(System.Exception p0, System.Exception p1);

    /// <summary>
    /// RegisterDomainUnload passes an EventHandler for DomainUnload through this.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern void RegisterUnloadHandler(System.EventHandler p0);

    /// <summary>
    /// UninitializeNative calls this only when eu is set, and then marks native startup
    /// uninitialized.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern void _cexit();

    /// <summary>
    /// Takes a pointer to the exception-pointers record and returns an int.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern int __FrameUnwindFilter(_EXCEPTION_POINTERS* p0);

    /// <summary>
    /// The managed name terminate binds __std_terminate in the C++ runtime library.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("vcruntime140d.dll", EntryPoint = "__std_terminate", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern void terminate();

    /// <summary>
    /// _initatexit_m and _initatexit_app_domain store their exit-list start through this, so the
    /// stored begin pointers are encoded and must go through _decode_pointer before use.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("vcruntime140d.dll", EntryPoint = "_encode_pointer", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern void* _encode_pointer(void* p0);

    /// <summary>
    /// Inverse of _encode_pointer: turns a stored encoded value back into the usable pointer.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("vcruntime140d.dll", EntryPoint = "_decode_pointer", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern void* _decode_pointer(void* p0);

    /// <summary>
    /// Returns what _encode_pointer gives for a null pointer, for comparing against encoded slots.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("vcruntime140d.dll", EntryPoint = "_encoded_null", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern void* _encoded_null();
}
