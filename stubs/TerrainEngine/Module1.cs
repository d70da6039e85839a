// Stand-in for the terrain engine's exports that 003's decompiled import table (Module1*.cs, left
// out of the build) declared and that DTMHelpers and DTMSideSlopeInput call: the engine's memory
// allocator and the 32-bit handle of a terrain model.
using System;
using System.Runtime.InteropServices;

public static unsafe class Module1
{
    public static void* bcMem_malloc(uint size)
    {
        return Marshal.AllocHGlobal((int)Math.Max(size, 1u)).ToPointer();
    }

    public static void* bcMem_calloc(uint count, uint size)
    {
        uint total = count * size;
        byte* block = (byte*)bcMem_malloc(total);
        for (uint i = 0; i < total; i++)
        {
            block[i] = 0;
        }
        return block;
    }

    public static int bcMem_free(void* block)
    {
        Marshal.FreeHGlobal(new IntPtr(block));
        return 0;
    }

    public static int rw(IBcDTM* dtm)
    {
        return (int)(long)dtm;
    }
}
