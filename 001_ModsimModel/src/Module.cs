/*
 * Binds seven C runtime functions from msvcrt.dll: file open, line read, rewind and close, plus
 * string length, comparison and number parsing. They work on raw NUL-terminated byte strings and
 * FILE pointers, so callers need unsafe code. Two static helpers sit beside them: one packs node
 * and fraction arrays, one trims a string.
 */
using Melvorix.Modsim.ModsimModel;

internal class Module
{
    /// <summary>
    /// Each import keeps the C signature and entry name exactly, and skips the runtime security
    /// stack walk on every call.
    /// </summary>
    [System.Security.SuppressUnmanagedCodeSecurity]
    [System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, ExactSpelling = true, EntryPoint = "fclose")]
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I4)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    public static extern unsafe int fclose(_iobuf* _File);
    [System.Security.SuppressUnmanagedCodeSecurity]
    [System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, ExactSpelling = true, EntryPoint = "fgets")]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    public static extern unsafe sbyte* fgets(sbyte* _Buf, int _MaxCount, _iobuf* _File);
    [System.Security.SuppressUnmanagedCodeSecurity]
    [System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, ExactSpelling = true, EntryPoint = "rewind")]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    public static extern unsafe void rewind(_iobuf* _File);
    [System.Security.SuppressUnmanagedCodeSecurity]
    [System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, ExactSpelling = true, EntryPoint = "fopen")]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    public static extern unsafe _iobuf* fopen(sbyte* _FileName, sbyte* _Mode);
    [System.Security.SuppressUnmanagedCodeSecurity]
    [System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, ExactSpelling = true, EntryPoint = "atof")]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    public static extern unsafe double atof(sbyte* _Str);
    [System.Security.SuppressUnmanagedCodeSecurity]
    [System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, ExactSpelling = true, EntryPoint = "strcmp")]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    public static extern unsafe int strcmp(sbyte* _Str1, sbyte* _Str2);
    [System.Security.SuppressUnmanagedCodeSecurity]
    [System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, ExactSpelling = true, EntryPoint = "strlen")]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    public static extern unsafe uint strlen(sbyte* _Str);
    /// <summary>
    /// Moves every non-null node in the first 10 slots toward the front, keeping their order, and
    /// moves the matching fraction with it so index pairs stay aligned. Both arrays must hold at
    /// least 10 elements. Slots after the moved ones keep their previous contents. For example,
    /// nodes [A, null, B] with fractions [0.5, 0.2, 0.3] become [A, B, B] and [0.5, 0.3, 0.3].
    /// </summary>
    public static void compactNodes(Node[] nptrs, float[] frac)
    {
        int m;
        int l;
        // m is the next free slot, so it never passes l and a write never overwrites a node not
        // yet visited.
        m = 0;
        for (l = 0; l < 10; l++)
        {
            if (nptrs[l] != null)
            {
                nptrs[m] = nptrs[l];
                frac[m] = frac[l];
                m = m + 1;
            }
        }
    }
    /// <summary>
    /// Shortens a NUL-terminated string in place by writing a terminator over its final byte. It
    /// expects a non-empty string. For example, "abc\n" has length 4, so index 3 becomes 0 and the
    /// string reads "abc".
    /// </summary>
    public static unsafe void removeLastChar(sbyte* strng)
    {
        uint l;
        l = strlen(strng);
        strng[(int)l - 1] = 0;
    }
}

/// <summary>
/// The C runtime's FILE record, only ever passed by pointer to the functions above.
/// </summary>
internal struct _iobuf { }
