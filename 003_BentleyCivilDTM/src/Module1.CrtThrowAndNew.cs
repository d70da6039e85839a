/*
 * Declares two C runtime entry points: the C++ throw helper, which takes the thrown object and its
 * throw-info descriptor, and an allocator that the managed name @new binds to malloc.
 */
using c;
using d;

internal unsafe partial class Module1
{
    /// <summary>
    /// StdCall, unlike the cdecl malloc binding below; both pointers cross unchanged, since pointer
    /// arguments are never marshalled.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("ucrtbased.dll", EntryPoint = "_CxxThrowException", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.StdCall, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern void _CxxThrowException(void* p0, _s__ThrowInfo* p1);

    /// <summary>
    /// The @ prefix lets the C# keyword new serve as the method name; the uint is the byte count
    /// handed to malloc.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("ucrtbased.dll", EntryPoint = "malloc", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern void* @new(uint p0);
}
