// Stand-in for the Visual C++ run-time's start-up part (the CRT code that the
// compiler links into every mixed-mode module). It is outside code, not this
// project's own: only what Module1.cs uses, with the plainest behaviour that its
// callers imply. Nothing in a C# module starts it.
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace b
{
    [StructLayout(LayoutKind.Sequential, Size = 4)]
    [NativeCppClass]
    internal struct LanguageSupport
    {
    }

    internal class ThisModule
    {
    }

    internal static class Progress
    {
        internal enum State
        {
        }
    }
}

// gcroot<String^>: one 32-bit GCHandle, as dm-dq use it.
[StructLayout(LayoutKind.Sequential, Size = 4)]
[NativeCppClass]
internal struct e
{
}

[StructLayout(LayoutKind.Sequential, Size = 8)]
[NativeCppClass]
internal struct _EXCEPTION_POINTERS
{
}

internal enum __enative_startup_state
{
    __uninitialized,
    __initializing,
    __initialized
}

internal partial class Module1
{
    // uint.MaxValue: not set.
    [FixedAddressValueType]
    internal static uint __native_dllmain_reason = uint.MaxValue;
    [FixedAddressValueType]
    internal static uint __native_vcclrit_reason = uint.MaxValue;
    [FixedAddressValueType]
    internal static __enative_startup_state __native_startup_state;
    [FixedAddressValueType]
    internal static bool az;
    [FixedAddressValueType]
    internal static bool ba;
    [FixedAddressValueType]
    internal static bool bb;
    [FixedAddressValueType]
    internal static bool bk;
    [FixedAddressValueType]
    internal static int bc;
    [FixedAddressValueType]
    internal static unsafe delegate*<void>* bp;
    [FixedAddressValueType]
    internal static unsafe delegate*<void>* bq;
    [FixedAddressValueType]
    internal static uint bo;

    // The module has vtables and native globals to initialize.
    internal static bool cl()
    {
        return true;
    }

    internal static bool cm()
    {
        return true;
    }

    // Initializes the default appdomain: nothing to set up here.
    internal static void cp()
    {
    }

    // Initializes the module for this appdomain; df undoes it.
    unsafe internal static void dd(b.LanguageSupport* t)
    {
        if (__native_startup_state == __enative_startup_state.__uninitialized)
        {
            __native_startup_state = __enative_startup_state.__initialized;
            bk = true;
        }
        az = true;
        bb = true;
    }

    // The last thread is leaving: the process-wide exit.
    unsafe internal static void dg()
    {
        df(null);
    }

    // The lock object, kept through the GCHandle in br.
    unsafe internal static void du(object value)
    {
        br = GCHandle.ToIntPtr(GCHandle.Alloc(value)).ToPointer();
    }

    unsafe internal static object dv()
    {
        return br == null ? null : GCHandle.FromIntPtr(new IntPtr(br)).Target;
    }

    unsafe internal static void dw()
    {
        if (br != null)
        {
            GCHandle.FromIntPtr(new IntPtr(br)).Free();
            br = null;
        }
    }

    unsafe internal static void _app_exit_callback()
    {
        RunExitList(ref __onexitbegin_app_domain, ref __onexitend_app_domain);
    }

    unsafe internal static void _exit_callback()
    {
        RunExitList(ref bp, ref bq);
    }

    // Calls the registered exit functions, last first, then frees the list.
    unsafe static void RunExitList(ref delegate*<void>* begin, ref delegate*<void>* end)
    {
        if (begin == null)
        {
            return;
        }
        var first = (delegate*<void>*)_decode_pointer(begin);
        for (var entry = (delegate*<void>*)_decode_pointer(end); entry-- > first; )
        {
            if (*entry != null)
            {
                (*entry)();
            }
        }
        Marshal.FreeHGlobal(new IntPtr(first));
        begin = end = null;
    }
}
