/*
 * Binds std::string members and the global new and delete operators exported by the engine
 * library, plus one vector cleanup member, all for direct use from managed code. The vector
 * helpers of Module1 free their blocks through delete here, and GetLogicErrorMessage reads a
 * string's text through StringCStr.
 */
using c;
using d;

internal unsafe partial class Module1
{
    /// <summary>
    /// Copy constructor (ABV01: a const reference to another basic_string), with the new string's
    /// storage as the first argument.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "??0?$basic_string@DU?$char_traits@D@std@@V?$allocator@D@2@@std@@QAE@ABV01@@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern std.f* ConstructString(std.f* p0, std.f* p1);

    /// <summary>
    /// ThisCall passes the first pointer as the native object, so the string being destroyed must
    /// always be the first argument.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "??1?$basic_string@DU?$char_traits@D@std@@V?$allocator@D@2@@std@@QAE@XZ", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern void DestructString(std.f* p0);

    /// <summary>
    /// c_str is a const member (QBE); the returned pointer points into the string's own buffer, so
    /// it is valid only while that string lives unchanged.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?c_str@?$basic_string@DU?$char_traits@D@std@@V?$allocator@D@2@@std@@QBEPBDXZ", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern sbyte* StringCStr(std.f* p0);

    /// <summary>
    /// ??3 is global operator delete; TidyStringVector, TidyPointVector, DeallocatePoints and
    /// DestroyDtmString free through it, so every block passed here must come from the matching
    /// operator new.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "??3@YAXPAX@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern void delete(void* p0);

    /// <summary>
    /// ThisCall, as for the other vector members: the decorated name marks a member function.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "?_Tidy_deallocate@?$vector@PAVDtmObject@@V?$allocator@PAVDtmObject@@@std@@@std@@IAEXXZ", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern void TidyDeallocate(void* p0);

    /// <summary>
    /// ??2 is global operator new, taking an unsigned int byte count (I) and returning the block as
    /// a void pointer.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("MicroStationDgnDTM.dll", EntryPoint = "??2@YAPAXI@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern void* AllocateMemory(uint p0);
}
