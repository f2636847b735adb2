/*
 * Manages a 28-byte native string record through raw pointers. AssignFrom resets the destination
 * to empty and then copies from a source. Release frees any heap block and restores the same empty
 * state.
 */
namespace StandardLibrary;

[System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Size = 28)]
[System.Runtime.CompilerServices.UnsafeValueType]
[Microsoft.VisualC.MiscellaneousBits(64)]
[Microsoft.VisualC.DebugInfoInPDB]
[System.Runtime.CompilerServices.NativeCppClass]
internal unsafe struct BasicString
{
    [System.Runtime.CompilerServices.SpecialName]
    public static void AssignFrom(BasicString* dest, BasicString* src)
    {
        *(int*)((nint)dest + 20) = 15;
        *(int*)((nint)dest + 16) = 0;
        *(sbyte*)dest = 0;
        Module1.AssignStringPart(dest, src, 0u, uint.MaxValue);
    }

    [System.Runtime.CompilerServices.SpecialName]
    public static void Release(BasicString* str)
    {
        // When the int at offset 20 is 16 or more, the first four bytes are taken as a pointer to
        // a heap block and deleted. Below 16, nothing is freed.
        if (16u <= (uint)(*(int*)((nint)str + 20)))
        {
            Module1.delete((void*)(*(int*)str));
        }

        *(int*)((nint)str + 20) = 15;
        *(int*)((nint)str + 16) = 0;
        *(sbyte*)str = 0;
    }
}
