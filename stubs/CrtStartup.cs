// Stand-in for the Visual C++ run-time's start-up part (the CRT code that the
// compiler links into every mixed-mode module). It is outside code, not this
// project's own: only what Module1.cs uses, with the plainest behaviour that its
// callers imply. Nothing in a C# module starts it.
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace CrtImplementationDetails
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

// gcroot<String^>: one 32-bit GCHandle, as the Root methods use it.
[StructLayout(LayoutKind.Sequential, Size = 4)]
[NativeCppClass]
internal struct gcroot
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
    internal static bool initializedPerProcess;
    [FixedAddressValueType]
    internal static bool ba;
    [FixedAddressValueType]
    internal static bool initializedNative;
    [FixedAddressValueType]
    internal static bool ownsNativeStartup;
    [FixedAddressValueType]
    internal static int domainCount;
    [FixedAddressValueType]
    internal static unsafe delegate*<void>* __onexitbegin_m;
    [FixedAddressValueType]
    internal static unsafe delegate*<void>* __onexitend_m;
    [FixedAddressValueType]
    internal static uint __exit_list_size_m;

    // The module has vtables and native globals to initialize.
    internal static bool HasPerProcess()
    {
        return true;
    }

    internal static bool HasNative()
    {
        return true;
    }

    // Initializes the default appdomain: nothing to set up here.
    internal static void InitializeDefaultDomain()
    {
    }

    // Initializes the module for this appdomain; _UninitializeDefaultDomain undoes it.
    unsafe internal static void InitializeModule(CrtImplementationDetails.LanguageSupport* t)
    {
        if (__native_startup_state == __enative_startup_state.__uninitialized)
        {
            __native_startup_state = __enative_startup_state.__initialized;
            ownsNativeStartup = true;
        }
        initializedPerProcess = true;
        initializedNative = true;
    }

    // The last thread is leaving: the process-wide exit.
    unsafe internal static void UninitializeDefaultDomain()
    {
        _UninitializeDefaultDomain(null);
    }

    // The lock object, kept through the GCHandle in lockHandle.
    unsafe internal static void ConstructLock(object value)
    {
        lockHandle = GCHandle.ToIntPtr(GCHandle.Alloc(value)).ToPointer();
    }

    unsafe internal static object GetLock()
    {
        return lockHandle == null ? null : GCHandle.FromIntPtr(new IntPtr(lockHandle)).Target;
    }

    unsafe internal static void DestroyLock()
    {
        if (lockHandle != null)
        {
            GCHandle.FromIntPtr(new IntPtr(lockHandle)).Free();
            lockHandle = null;
        }
    }

    unsafe internal static void _app_exit_callback()
    {
        RunExitList(ref __onexitbegin_app_domain, ref __onexitend_app_domain);
    }

    unsafe internal static void _exit_callback()
    {
        RunExitList(ref __onexitbegin_m, ref __onexitend_m);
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
