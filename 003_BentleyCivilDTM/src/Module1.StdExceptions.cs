/*
 * Binds constructors and the destructor of C++ std::exception, and a std::string constructor, from
 * the C++ standard library DLL by decorated name. Each is thiscall, so the object being built or
 * destroyed comes first and the caller supplies its memory.
 */
using c;
using d;
using std;

internal unsafe partial class Module1
{
    /// <summary>
    /// ??0 marks a constructor, and ABV01 makes this the copy constructor, taking a const reference
    /// to another exception, passed here as a pointer.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("stdc++-6d.dll", EntryPoint = "??0exception@std@@QAE@ABV01@@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern std.exception* ConstructException(std.exception* p0, std.exception* p1);

    /// <summary>
    /// ??1 marks the destructor; UAE shows it is virtual, but this export is called directly.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("stdc++-6d.dll", EntryPoint = "??1exception@std@@UAE@XZ", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern void DestructException(std.exception* p0);

    /// <summary>
    /// Builds the exception from a reference to its message and an int, as the decorated name
    /// gives them.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("stdc++-6d.dll", EntryPoint = "??0exception@std@@QAE@ABQBDH@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern std.exception* ConstructException(std.exception* p0, sbyte** p1, int p2);

    /// <summary>
    /// std::string constructor from a const char pointer (PBD): the sbyte pointer carries the 8-bit
    /// text, and p0 must point at storage for the string object.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("stdc++-6d.dll", EntryPoint = "??0?$basic_string@DU?$char_traits@D@std@@V?$allocator@D@2@@std@@QAE@PBD@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern std.f* ConstructString(std.f* p0, sbyte* p1);

    /// <summary>
    /// Builds the exception from a reference to its message.
    /// </summary>
    [global::System.Runtime.InteropServices.DllImportAttribute("stdc++-6d.dll", EntryPoint = "??0exception@std@@QAE@ABQBD@Z", CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall, SetLastError = true), global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [global::System.Security.SuppressUnmanagedCodeSecurityAttribute()]
    public static extern std.exception* ConstructException(std.exception* p0, sbyte** p1);
}
