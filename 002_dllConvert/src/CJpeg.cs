using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

// The codec's native state; Module1 reaches its fields by byte offsets.
[StructLayout(LayoutKind.Sequential, Size = 4704)]
[NativeCppClass]
internal struct CJpeg
{
}
