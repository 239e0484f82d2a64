/*
 * Two jobs share this class: start-up and tear-down bookkeeping for a module that mixes native
 * runtime state with managed code, and a baseline JPEG codec that works on a CJpeg record through
 * raw byte offsets. Initialize counts the domain and records a failure message in a handle, and
 * DomainUnload or Cleanup later undoes the count and, for the last domain, the default-domain
 * state. Decoding runs ReadByte and ReadBit into DecodeHuffman, ReadBits and Extend, then
 * DecodeBlock dequantizes, reorders, inverse-transforms and level-shifts each block, and
 * ConvertToBgr turns the planes into bottom-up BGR rows. Encoding runs EncodeImage into
 * EncodeBlock, then WriteHuffman and WriteBits into WriteBit. Both directions share the static
 * bitBuffer, the bit count at offset 20, the stream pointer and position at offsets 0 and 4, the
 * coefficient block at 4536 and the DC predictors at 4696, so blocks must be handled one at a time
 * in stream order.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using System.Security;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Runtime.InteropServices;

using Microsoft.VisualC;

internal partial class Module1
{
    /// <summary>
    /// Set to 1 by DomainUnload through Interlocked.Exchange, so that the unload work runs at most
    /// once even if the event fires more than once; ResetUninitialized sets it back to 0.
    /// </summary>
    [FixedAddressValueType]
    internal static int uninitialized;
    [FixedAddressValueType]
    internal static CrtImplementationDetails.Progress.State aj;
    [FixedAddressValueType]
    internal static bool al;
    [FixedAddressValueType]
    internal static CrtImplementationDetails.Progress.State ao;
    /// <summary>
    /// DomainUnload does nothing while this is 0; ResetInitialized clears it.
    /// </summary>
    [FixedAddressValueType]
    internal static int initialized;
    [FixedAddressValueType]
    internal static CrtImplementationDetails.Progress.State au;
    [FixedAddressValueType]
    internal static CrtImplementationDetails.Progress.State ax;
    /// <summary>
    /// Capacity in entries of the list of exit functions that runs when the domain unloads; set to
    /// 32 when the list is first allocated.
    /// </summary>
    [FixedAddressValueType]
    internal static uint __exit_list_size_app_domain;
    [FixedAddressValueType]
    internal static unsafe delegate*<void>* __onexitbegin_app_domain;
    [FixedAddressValueType]
    internal static unsafe delegate*<void>* __onexitend_app_domain;
    /// <summary>
    /// Holds a GCHandle, stored as a raw pointer, whose target is the object that the global lock
    /// methods hand to Monitor.
    /// </summary>
    [FixedAddressValueType]
    internal static unsafe void* lockHandle;
    /// <summary>
    /// Number of holders of the global lock object; when a decrement brings it to 0, the lock is
    /// destroyed.
    /// </summary>
    [FixedAddressValueType]
    internal static int lockRefCount;
    /// <summary>
    /// Partly filled byte that the bit reader and the bit writer both use: ReadBit shifts bits out
    /// at the top, and WriteBit shifts them in at the bottom.
    /// </summary>
    [FixedAddressValueType]
    internal static byte bitBuffer;
    // Row-major position of each coefficient in zigzag order.
    internal static readonly byte[] zigzag =
    {
        0, 1, 8, 16, 9, 2, 3, 10, 17, 24, 32, 25, 18, 11, 4, 5,
        12, 19, 26, 33, 40, 48, 41, 34, 27, 20, 13, 6, 7, 14, 21, 28,
        35, 42, 49, 56, 57, 50, 43, 36, 29, 22, 15, 23, 30, 37, 44, 51,
        58, 59, 52, 45, 38, 31, 39, 46, 53, 60, 61, 54, 47, 55, 62, 63
    };
    // dctBasis[u * 8 + x]: the orthonormal DCT's weight of frequency u at sample x.
    internal static readonly double[] dctBasis = Enumerable.Range(0, 64)
        .Select(i => (i >> 3 == 0 ? Math.Sqrt(0.125) : 0.5) * Math.Cos((2 * (i & 7) + 1) * (i >> 3) * Math.PI / 16))
        .ToArray();

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* _getFiberPtrId();

    [DllImport("msvcr80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void _amsg_exit(int param0);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void __security_init_cookie();

    [DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void Sleep(uint param0);

    [DllImport("mscoree.dll", EntryPoint = "fv", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void ThrowModuleLoadException(string param0, Exception param1);

    [DllImport("mscoree.dll", EntryPoint = "fv", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void ThrowModuleLoadException(string param0);

    [DllImport("mscoree.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void fw();

    [DllImport("mscoree.dll", EntryPoint = "fx", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void ThrowNestedModuleLoadException(Exception param0, Exception param1);

    [DllImport("mscoree.dll", EntryPoint = "fy", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void RegisterModuleUninitializer(EventHandler param0);

    [DllImport("msvcr80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void _cexit();

    [DllImport("msvcr80.dll", EntryPoint = "?terminate@@YAXXZ", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern void terminate();

    [DllImport("msvcr80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* _encode_pointer(void* param0);

    [DllImport("msvcr80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* _decode_pointer(void* param0);

    [DllImport("msvcr80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* _encoded_null();

    [DllImport("msvcr80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int __FrameUnwindFilter(_EXCEPTION_POINTERS* param0);

    [DllImport("msvcr80.dll", EntryPoint = "??3@YAXPAX@Z", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void delete(void* param0);

    [DllImport("msvcr80.dll", EntryPoint = "??2@YAPAXI@Z", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* @new(uint param0);

    [DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint _lwrite(int param0, sbyte* param1, uint param2);

    [DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int _lcreat(sbyte* param0, int param1);
    
    [DllImport("msvcr80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* memset(void* param0, int param1, uint param2);

    [DllImport("msvcr80.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* memcpy(void* param0, void* param1, uint param2);

    [DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [SuppressUnmanagedCodeSecurity]
    public static extern int _lclose(int param0);

    [DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint _lread(int param0, void* param1, uint param2);

    [DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint GetFileSize(void* param0, uint* param1);

    [DllImport("kernel32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [SuppressUnmanagedCodeSecurity]
    public static extern unsafe int _lopen(sbyte* param0, int param1);

    /// <summary>
    /// uint.MaxValue in __native_dllmain_reason means no DllMain call is under way; reason 1 is
    /// process attach and reason 0 is process detach.
    /// </summary>
    internal static bool IsInDllMain()
    {
        return __native_dllmain_reason != uint.MaxValue;
    }

    internal static bool IsInProcessAttach()
    {
        return __native_dllmain_reason == 1u;
    }

    internal static bool IsInProcessDetach()
    {
        return __native_dllmain_reason == 0u;
    }

    internal static bool IsInVcclrit()
    {
        return __native_vcclrit_reason != uint.MaxValue;
    }

    /// <summary>
    /// True outside DllMain, inside the vcclrit path, or in DllMain for any reason other than
    /// process attach or process detach.
    /// </summary>
    internal static bool IsSafeForManagedCode()
    {
        return __native_dllmain_reason == uint.MaxValue
            || __native_vcclrit_reason != uint.MaxValue
            || (__native_dllmain_reason != 1u && __native_dllmain_reason != 0u);
    }

    unsafe internal static int DoNothing(void* cookie)
    {
        GC.KeepAlive(int.MaxValue);

        return 0;
    }

    /// <summary>
    /// True if the per-process part exists and has not been initialized yet, or if the native part
    /// exists, has not been initialized, and native start-up is still in its uninitialized state.
    /// </summary>
    internal static bool NeedsInitialization()
    {
        return (HasPerProcess() && !initializedPerProcess) || (HasNative() && !initializedNative && __native_startup_state == __enative_startup_state.__uninitialized);
    }

    internal static bool co()
    {
        return (ba);
    }

    internal static void ResetInitialized()
    {
        initialized = 0;
    }

    internal static void ResetUninitialized()
    {
        uninitialized = 0;
    }

    internal static void cs()
    {
        al = false;
    }

    internal static void ct()
    {
        au = 0;
    }

    internal static void cu()
    {
        ao = 0;
    }

    internal static void cv()
    {
        ax = 0;
    }

    internal static void cw()
    {
        aj = 0;
    }

    unsafe internal static void InitializeDefaultAppDomain(CrtImplementationDetails.LanguageSupport* t)
    {
        // The message stored in the root names the stage now under way, so a failure in
        // InitializeDefaultDomain is reported by Initialize with this text.
        SetRoot((gcroot*)t, "The C++ module failed to load while attempting to initialize the default appdomain.\n");
        InitializeDefaultDomain();
    }

    [DebuggerStepThrough()]
    unsafe internal static void InitializeUninitializer(CrtImplementationDetails.LanguageSupport* t)
    {
        SetRoot((gcroot*)t, "The C++ module failed to load during registration for the unload events.\n");
        RegisterModuleUninitializer(DomainUnload);
    }

    internal static void UninitializeAppDomain()
    {
        _app_exit_callback();
    }

    /// <summary>
    /// Runs the exit callback, then clears the per-process and native flags; native exit processing
    /// and the start-up state reset happen only when this module owns native start-up.
    /// </summary>
    unsafe internal static int _UninitializeDefaultDomain(void* cookie)
    {
        _exit_callback();
        initializedPerProcess = false;
        // Only the module that owns native start-up calls _cexit and gives up ownership, so that a
        // module which did not start the native runtime does not shut it down.
        if (ownsNativeStartup)
        {
            _cexit();
            __native_startup_state = __enative_startup_state.__uninitialized;
            ownsNativeStartup = false;
        }
        initializedNative = false;
        return 0;
    }

    /// <summary>
    /// Called on domain unload once InitializeUninitializer has registered it; the domain's own
    /// exit callback always runs before any default-domain tear-down.
    /// </summary>
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [PrePrepareMethod()]
    internal static void DomainUnload(object source, EventArgs arguments)
    {
        // The initialized check skips domains that never finished start-up, and the exchange lets
        // only the first caller through.
        if (initialized != 0 && Interlocked.Exchange(ref uninitialized, 1) == 0)
        {
            // domainCount is decremented here and incremented in Initialize, so it reaching 0
            // marks the last domain, which must also tear down the default domain.
            bool lastDomain = Interlocked.Decrement(ref domainCount) == 0;

            _app_exit_callback();

            if (lastDomain)
                UninitializeDefaultDomain();
        }
    }

    /// <summary>
    /// Undoes what Initialize counted when a later start-up step throws; it mirrors DomainUnload
    /// but does not check or set the flags.
    /// </summary>
    [DebuggerStepThrough()]
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    unsafe internal static void Cleanup(CrtImplementationDetails.LanguageSupport* t, Exception innerException)
    {
        try
        {
            bool lastDomain = Interlocked.Decrement(ref domainCount) == 0;

            UninitializeAppDomain();

            if (lastDomain)
                UninitializeDefaultDomain();
        }
        catch (Exception e)
        {
            // An exception thrown during clean-up is reported together with the start-up exception
            // that caused the clean-up, so neither is lost.
            ThrowNestedModuleLoadException(innerException, e);
        }
    }

    /// <summary>
    /// Sets up the root message, counts the domain, and runs InitializeModule; on any exception it
    /// undoes the count, but only if the count was taken, and rethrows as a module load exception.
    /// </summary>
    [DebuggerStepThrough()]
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    unsafe internal static void Initialize(CrtImplementationDetails.LanguageSupport* t)
    {
        bool initialized = false;

        RuntimeHelpers.PrepareConstrainedRegions();
        try
        {
            SetRoot((gcroot*)t, "The C++ module failed to load.\n");

            RuntimeHelpers.PrepareConstrainedRegions();
            // The increment and the flag are set inside a finally block of a constrained region,
            // which a thread abort does not interrupt, so the flag is true exactly when
            // domainCount was incremented.
            try {}
            finally
            {
                Interlocked.Increment(ref domainCount);
                initialized = true;
            }

            InitializeModule(t);
        }
        catch (Exception ex)
        {
            // Cleanup decrements domainCount, so it must run only when the increment above
            // happened.
            if (initialized)
                Cleanup(t, ex);

            // GetRoot returns the message of the last stage that called SetRoot, which tells the
            // caller where loading failed.
            ThrowModuleLoadException(GetRoot((gcroot*)t), ex);
        }
    }

    unsafe internal static CrtImplementationDetails.LanguageSupport* ConstructLanguageSupport(CrtImplementationDetails.LanguageSupport* t)
    {
        ConstructRoot((gcroot*)t);
        return t;
    }

    unsafe internal static void DestroyLanguageSupport(CrtImplementationDetails.LanguageSupport* t)
    {
        DestroyRoot((gcroot*)t);
    }

    /// <summary>
    /// Allocates a GCHandle with a null target and stores its value in the first four bytes of t,
    /// which SetRoot, GetRoot and DestroyRoot then read back.
    /// </summary>
    [DebuggerStepThrough()]
    unsafe internal static gcroot* ConstructRoot(gcroot* t)
    {
        // The null target keeps nothing alive until SetRoot assigns a string.
        IntPtr hHandle = (IntPtr)GCHandle.Alloc(null);
        *(int*)t = (int)hHandle.ToPointer();
        return t;
    }

    /// <summary>
    /// Frees the handle and zeroes the slot; the slot must hold a live handle from ConstructRoot.
    /// </summary>
    [DebuggerStepThrough()]
    unsafe internal static void DestroyRoot(gcroot* t)
    {
        IntPtr hHandle = new System.IntPtr(*(int*)t);
        GCHandle handle = (GCHandle)hHandle;
        handle.Free();
        *(int*)t = 0;
    }

    /// <summary>
    /// Replaces the handle's target with s and returns t so that calls can be chained.
    /// </summary>
    [DebuggerStepThrough()]
    unsafe internal static gcroot* SetRoot(gcroot* t, String s)
    {
        IntPtr hHandle = new System.IntPtr(*(int*)t);
        GCHandle handle = (GCHandle)hHandle;

        handle.Target = s;

        return t;
    }

    unsafe internal static String GetRoot(gcroot* t)
    {
        IntPtr hHandle = new System.IntPtr(*(int*)t);
        GCHandle handle = (GCHandle)hHandle;
        return (String)(handle.Target);
    }

    /// <summary>
    /// Returns the boxed GCHandle for the lock, or null when no lock handle has been set.
    /// </summary>
    [DebuggerStepThrough()]
    unsafe internal static ValueType GetLockHandle()
    {
        if (lockHandle != null)
        {
            return GCHandle.FromIntPtr(new IntPtr(lockHandle));
        }
        return null;
    }

    [DebuggerStepThrough()]
    unsafe internal static void SetLock(object value)
    {
        lockHandle = null;
        ConstructLock(value);
    }

    [DebuggerStepThrough()]
    internal static bool IsLockInitialized()
    {
        return GetLock() != null;
    }

    /// <summary>
    /// The first reference creates a fresh lock object and starts the count at 0; every call then
    /// adds one, so after the first call the count is 1.
    /// </summary>
    [DebuggerStepThrough()]
    unsafe internal static void AddLockRef()
    {
        // lockHandle is cleared before ConstructLock so that the new lock does not build on a
        // stale handle.
        if (!IsLockInitialized())
        {
            Object lockObject = new Object();

            lockHandle = null;
            ConstructLock(lockObject);
            lockRefCount = 0;
        }
        lockRefCount = lockRefCount + 1;
    }

    /// <summary>
    /// Each call must pair with an earlier AddLockRef; the call that brings the count to 0 destroys
    /// the lock.
    /// </summary>
    [DebuggerStepThrough()]
    internal static void RemoveLockRef()
    {
        lockRefCount = lockRefCount - 1;
        if (lockRefCount == 0)
        {
            DestroyLock();
        }
    }

    [DebuggerStepThrough()]
    internal static void EnterLock()
    {
        Monitor.Enter(GetLock());
    }

    [DebuggerStepThrough()]
    internal static void ExitLock()
    {
        Monitor.Exit(GetLock());
    }

    /// <summary>
    /// Returns false without blocking when no lock exists, so the caller can tell whether it must
    /// call __global_unlock.
    /// </summary>
    [DebuggerStepThrough()]
    internal static bool __global_lock()
    {
        bool r = false;
        if (IsLockInitialized())
        {
            Monitor.Enter(GetLock());
            r = true;
        }
        return r;
    }

    [DebuggerStepThrough()]
    internal static bool __global_unlock()
    {
        bool r = false;
        if (IsLockInitialized())
        {
            Monitor.Exit(GetLock());
            r = true;
        }
        return r;
    }

    [DebuggerStepThrough()]
    internal static bool __alloc_global_lock()
    {
        AddLockRef();
        return IsLockInitialized();
    }

    [DebuggerStepThrough()]
    internal static void __dealloc_global_lock()
    {
        lockRefCount = lockRefCount - 1;
        if (lockRefCount == 0)
        {
            DestroyLock();
        }
    }

    /// <summary>
    /// Returns 0 when the global lock cannot be set up; otherwise it creates an empty list of exit
    /// functions with room for 32 entries.
    /// </summary>
    [DebuggerStepThrough()]
    unsafe internal static Int32 _initatexit_m()
    {
        if (__alloc_global_lock())
        {
            // 32 entries of 4 bytes each is 128 bytes; the start pointer is stored encoded and the
            // end equals the start, which marks the list as empty.
            IntPtr p = Marshal.AllocHGlobal(32 * 4);
            __onexitbegin_m = (delegate*<void>*)_encode_pointer(p.ToPointer());

            __onexitend_m = __onexitbegin_m;
            __exit_list_size_m = 32;
            return 1;
        }
        return 0;
    }

    [DebuggerStepThrough()]
    unsafe internal static Int32 _initatexit_app_domain()
    {
        if (__alloc_global_lock())
        {
            IntPtr p = Marshal.AllocHGlobal(32 * 4);
            __onexitbegin_app_domain = (delegate*<void>*)_encode_pointer(p.ToPointer());

            __onexitend_app_domain = __onexitbegin_app_domain;
            __exit_list_size_app_domain = 32;
        }
        return 1;
    }

    [DebuggerStepThrough()]
    internal static ModuleHandle ThisModuleHandle()
    {
        return typeof(CrtImplementationDetails.ThisModule).Module.ModuleHandle;
    }

    /// <summary>
    /// Uses the pointer's numeric value as a metadata token of this module, resolves it to a
    /// method, and returns that method's native entry point.
    /// </summary>
    [DebuggerStepThrough()]
    unsafe internal static delegate*<void*> ResolveMethod(delegate*<void*> methodToken)
    {
        // The cast to int keeps the low 32 bits, so the value must be a valid method token of this
        // module.
        RuntimeMethodHandle methodHandle = ThisModuleHandle().ResolveMethodHandle((int)(void*)methodToken);
        IntPtr functionPointer = methodHandle.GetFunctionPointer();
        return (delegate*<void*>)functionPointer.ToPointer();
    }

    /// <summary>
    /// Returns the next bit of the entropy-coded data, most significant bit first, and refills
    /// bitBuffer from the stream whenever the count at offset 20 reaches 0.
    /// </summary>
    unsafe internal static ushort ReadBit(CJpeg* t)
    {
        // A count of 0 means bitBuffer is used up; a refill sets it to 8.
        while (((int*)((nint)t + 20))[0] == 0)
        {
            bitBuffer = ReadByte(t);
            ((int*)((nint)t + 20))[0] = 8;
            // Skipping the byte that follows 0xFF matches WriteBit, which writes a 0 after every
            // 0xFF data byte.
            if (bitBuffer == 255)
            {
                ReadByte(t); // the 0x00 stuffed after 0xFF
            }
        }
        // Taking the top bit and then shifting left means that, after 8 calls, the byte has been
        // read from its most to its least significant bit.
        ushort bit = (ushort)(bitBuffer >> 7);
        ((int*)((nint)t + 20))[0] = ((int*)((nint)t + 20))[0] - 1;
        bitBuffer = (byte)(bitBuffer << 1);
        return bit;
    }

    /// <summary>
    /// Reads the byte at the position stored at offset 4 from the buffer whose address is stored at
    /// offset 0, then moves the position forward by one; no bound is checked.
    /// </summary>
    unsafe internal static byte ReadByte(CJpeg* t)
    {
        byte value = ((byte*)((int*)((nint)t + 0))[0])[((int*)((nint)t + 4))[0]];
        ((int*)((nint)t + 4))[0] = ((int*)((nint)t + 4))[0] + 1;
        return value;
    }

    // Huffman table Th (class in the high nibble, id in the low bits): 16 counts, then the symbols.
    unsafe internal static byte* HuffmanTable(CJpeg* t, Int32 Th)
    {
        // Each table takes 272 bytes (16 counts and 256 symbols), and the table index is class
        // times 4 plus the id. For example, Th 0x11 gives index 5 and offset 312 + 1360 = 1672.
        return (byte*)((nint)t + 312 + ((Th >> 4) * 4 + (Th & 3)) * 272);
    }

    /// <summary>
    /// Reads one bit at a time and checks canonical code ranges by length. With counts 0 and then 2
    /// at lengths 1 and 2, the code 00 gives symbol 0, the code 01 gives symbol 1, and codes of
    /// length 3 start at 4.
    /// </summary>
    unsafe internal static byte DecodeHuffman(CJpeg* t, Int32 Th)
    {
        byte* table = HuffmanTable(t, Th);
        int code = 0;
        int first = 0;
        int index = 0;
        for (int length = 0; length < 16; length++)
        {
            code = (code << 1) + ReadBit(t);
            // code - first is the code's rank among the codes of this length; any rank below this
            // length's count is a hit.
            if (code - first < table[length])
            {
                return table[16 + index + code - first];
            }
            index = index + table[length];
            // The first code of the next length is the current first code plus this length's
            // count, shifted left by one bit.
            first = (first + table[length]) << 1;
        }
        // If no code matches within 16 bits, the result is symbol 0.
        return 0;
    }

    /// <summary>
    /// Reads SSSS bits, most significant first, into an unsigned value; an SSSS of 0 reads nothing
    /// and returns 0.
    /// </summary>
    unsafe internal static ushort ReadBits(CJpeg* t, byte SSSS)
    {
        ushort result;
        byte count = 0;
        result = 0;
        while (count != SSSS)
        {
            count = (byte)(count + 1);
            result = (ushort)(result << 1);
            result = (ushort)(result + ReadBit(t));
        }
        return result;
    }

    /// <summary>
    /// Maps a T-bit magnitude to its signed value: a value below 2^(T-1) becomes V - (2^T - 1). For
    /// example, T 3 and V 2 give threshold 4, then 0xFFF9 is added, giving 0xFFFB, which is -5.
    /// With T 0 the shift count is masked, the threshold becomes 0, and V 0 stays 0.
    /// </summary>
    unsafe internal static short Extend(CJpeg* t, ushort V, byte T)
    {
        // The shift binds after the subtraction, so this is 1 << (T - 1).
        ushort threshold = (ushort)(1 << T - 1);
        if (V < threshold)
        {
            // (all ones << T) + 1, kept to 16 bits, equals -(2^T - 1) in two's complement.
            threshold = (ushort)(uint.MaxValue << T);

            threshold = (ushort)(threshold + 1);

            V = (ushort)((uint)V + threshold);
        }
        return (short)V;
    }

    /// <summary>
    /// Decodes the DC size category from table Th, then its extra bits, and stores the signed
    /// difference in coefficient 0 at offset 4536; the predictor is added later in DecodeBlock.
    /// </summary>
    unsafe internal static void DecodeDC(CJpeg* t, Int32 Th)
    {
        byte T = DecodeHuffman(t, Th);
        ((short*)((nint)t + 4536))[0] = Extend(t, ReadBits(t, T), T);
    }

    /// <summary>
    /// Fills coefficients 1 to 63 from run/size symbols: the high nibble counts zeros to skip, the
    /// low nibble counts value bits.
    /// </summary>
    unsafe internal static void DecodeAC(CJpeg* t, Int32 Th)
    {
        int k = 1;
        // 126 bytes clears the 63 shorts after the DC coefficient, so any position the symbols
        // skip stays zero.
        memset((void*)((nint)t + 4538), 0, 126u);
        while (true)
        {
            byte symbol = DecodeHuffman(t, Th);
            byte size = (byte)(symbol % 16);
            byte run = (byte)(symbol >> 4);
            if (size == 0)
            {
                // A size of 0 with any run other than 15 ends the block early; a run of 15 skips
                // 16 zeros.
                if (run != 15)
                {
                    break;
                }
                // For example, from k 50 a skip of 16 goes past 63, which stops decoding instead
                // of writing outside the block.
                k = k + 16;
                if (k > 63)
                {
                    break;
                }
            }
            else
            {
                k = k + run;
                if (k > 63)
                {
                    break;
                }
                ((short*)((nint)t + 4536))[k] = Extend(t, ReadBits(t, size), size);
                // A value placed at position 63 fills the block, so no end-of-block symbol follows
                // it and the loop must stop here.
                if (k == 63)
                {
                    break;
                }
                k = k + 1;
            }
        }
    }

    /// <summary>
    /// Decodes one 8x8 block of component N into samples 0 to 255 that stay in the coefficient area
    /// at offset 4536, which the caller must copy out before the next block.
    /// </summary>
    unsafe internal static void DecodeBlock(CJpeg* t, Int32 N)
    {
        // The DC table id for component N is the byte at offset 4686 plus N.
        DecodeDC(t, ((byte*)((nint)t + 4686))[N]);
        // Adding 16 selects class 1, the AC tables, for the id at offset 4689 plus N. The next two
        // lines then add the component's previous DC value at offset 4696 plus N and store the sum
        // back, since DC values are stored as differences.
        DecodeAC(t, ((byte*)((nint)t + 4689))[N] + 16);
        ((short*)((nint)t + 4536))[0] = (short)(((short*)((nint)t + 4536))[0] + ((short*)((nint)t + 4696))[N]);
        ((short*)((nint)t + 4696))[N] = ((short*)((nint)t + 4536))[0];
        short* coef = (short*)((nint)t + 4536);
        for (int i = 0; i < 64; i++)
        {
            // The quantization table comes from the byte at offset 4678 plus N, with 64 bytes per
            // table from offset 56. Coefficients are still in zigzag order here, which matches
            // EncodeBlock dividing entry k by table entry k.
            coef[0] = (short)(coef[0] * ((byte*)((nint)t + 56 + (((byte*)((nint)t + 4678))[N] * 64 + i)))[0]);
            coef++;
        }
        // The inverse transform expects row-major order, so the coefficients are reordered first.
        Unzigzag(t);
        InverseDct(t);
        coef = (short*)((nint)t + 4536);
        for (int i = 0; i < 64; i++)
        {
            // The level shift undoes the 128 subtracted before encoding; for example, -140 becomes
            // -12 and is clamped to 0.
            coef[0] = (short)(coef[0] + 128);
            if (coef[0] < 0)
            {
                coef[0] = 0;
            }
            else if (coef[0] > 255)
            {
                coef[0] = 255;
            }
            coef++;
        }
    }

    /// <summary>
    /// Moves entry k of the zigzag sequence to its row-major slot; the temporary keeps the rewrite
    /// from overwriting entries not yet read, and 128 bytes is 64 shorts.
    /// </summary>
    unsafe internal static void Unzigzag(CJpeg* t)
    {
        short* block = (short*)((nint)t + 4536);
        short* natural = stackalloc short[64];
        for (int k = 0; k < 64; k++)
        {
            natural[zigzag[k]] = block[k];
        }
        memcpy(block, natural, 128u);
    }

    /// <summary>
    /// Works in floats and rounds back to shorts; for example, a lone DC value of 80 gives 10 at
    /// every sample.
    /// </summary>
    unsafe internal static void InverseDct(CJpeg* t)
    {
        short* block = (short*)((nint)t + 4536);
        float* data = stackalloc float[64];
        for (int i = 0; i < 64; i++)
        {
            data[i] = block[i];
        }
        Dct8x8(data, true);
        for (int i = 0; i < 64; i++)
        {
            block[i] = (short)Math.Round(data[i]);
        }
    }

    // Orthonormal 8x8 DCT in place, forward or inverse: rows, then columns.
    unsafe internal static void Dct8x8(float* data, bool inverse)
    {
        // Each pass transforms every row of data and writes the result transposed into temp, so
        // the first pass handles rows, the second handles columns, and the two transposes cancel
        // out.
        float* temp = stackalloc float[64];
        for (int pass = 0; pass < 2; pass++)
        {
            for (int i = 0; i < 8; i++)
            {
                for (int k = 0; k < 8; k++)
                {
                    double sum = 0;
                    for (int n = 0; n < 8; n++)
                    {
                        // Forward uses basis[k][n], inverse uses basis[n][k], which is the
                        // transpose and, for an orthonormal basis, the inverse. For example, a
                        // flat row of v gives DC 8v times the square root of 1/8, about 2.83v, and
                        // both passes together give 8v.
                        sum += data[i * 8 + n] * (inverse ? dctBasis[n * 8 + k] : dctBasis[k * 8 + n]);
                    }
                    // Writing to column i of output row k is the transpose that lets the next pass
                    // read the columns as rows.
                    temp[k * 8 + i] = (float)sum;
                }
            }
            // 256 bytes is 64 floats.
            memcpy(data, temp, 256u);
        }
    }

    /// <summary>
    /// Width and height are 16-bit fields at offsets 4666 and 4664.
    /// </summary>
    unsafe internal static Int32 GetWidth(CJpeg* t)
    {
        return ((ushort*)((nint)t + 4666))[0];
    }

    unsafe internal static Int32 GetHeight(CJpeg* t)
    {
        return ((ushort*)((nint)t + 4664))[0];
    }

    /// <summary>
    /// Turns the decoded samples in the buffer at offset 44 into 3-byte BGR pixels, in place via a
    /// temporary copy. It then cuts or pads rows to the size at offsets 8 and 12 if that differs,
    /// and finally reverses the row order.
    /// </summary>
    unsafe internal static void ConvertToBgr(CJpeg* t)
    {
        byte* dst;
        byte* src;
        byte* copy;
        // Source size is width times height times the component count at offset 4682.
        int pixelBytes = GetWidth(t) * GetHeight(t) * ((byte*)((nint)t + 4682))[0];
        // Rows are padded to a multiple of 4 bytes; for example, width 5 gives 15 bytes, rounded
        // up to 16.
        int stride = (((int*)((nint)t + 8))[0] * 3 + 3) / 4 * 4;
        dst = (byte*)((int*)((nint)t + 44))[0];
        copy = (byte*)@new((UInt32)pixelBytes);
        src = copy;
        memcpy(src, dst, (uint)pixelBytes);
        int row = 0;
        while (row < GetHeight(t))
        {
            for (int col = 0; col < GetWidth(t); col++)
            {
                float cr;
                float cb;
                float green;
                float red;
                float blue;
                float luma = src[0];
                src++;
                // Three components are read as Y, Cb, Cr per pixel; a single component is copied
                // into all three channels; any other count writes nothing.
                if (((byte*)((nint)t + 4682))[0] == 3)
                {
                    cb = src[0];
                    src++;
                    cr = src[0];
                    src++;
                    // For example, Y 100, Cb 128 and Cr 200 give red 200.9, green 48.6 and blue
                    // 100, stored as 200, 48 and 100 because the cast truncates.
                    red = (float)(luma + 1.4019999504089355 * (cr - 128.0));
                    green = (float)((luma - 0.34413999319076538 * (cb - 128.0)) - 0.71413999795913696 * (cr - 128.0));
                    blue = (float)(luma + 1.7719999551773071 * (cb - 128.0));
                    if (red > 255.0)
                    {
                        red = 255f;
                    }
                    if (red < 0.0)
                    {
                        red = 0f;
                    }
                    if (green > 255.0)
                    {
                        green = 255f;
                    }
                    if (green < 0.0)
                    {
                        green = 0f;
                    }
                    if (blue > 255.0)
                    {
                        blue = 255f;
                    }
                    if (blue < 0.0)
                    {
                        blue = 0f;
                    }
                    *dst++ = (byte)blue;
                    *dst++ = (byte)green;
                    *dst++ = (byte)red;
                }
                else if (((byte*)((nint)t + 4682))[0] == 1)
                {
                    *dst++ = (byte)luma;
                    *dst++ = (byte)luma;
                    *dst++ = (byte)luma;
                }
            }
            row++;
        }
        delete(copy);

        // When the decoded size differs from the size at offsets 8 and 12, each output row takes
        // stride bytes from the start of a source row, and the stored width and height are then
        // set to the output size.
        if (GetWidth(t) != ((int*)((nint)t + 8))[0] || GetHeight(t) != ((int*)((nint)t + 12))[0])
        {
            byte* resized = (byte*)@new((UInt32)(stride * ((int*)((nint)t + 12))[0]));
            row = 0;
            while (row < ((int*)((nint)t + 12))[0])
            {
                memcpy(resized + row * stride, (void*)(((int*)((nint)t + 44))[0] + row * GetWidth(t) * 3), (uint)stride);
                row++;
            }
            delete((void*)((int*)((nint)t + 44))[0]);
            ((int*)((nint)t + 44))[0] = ((int)(resized));
            ((ushort*)((nint)t + 4666))[0] = (ushort)(((int*)((nint)t + 8))[0]);
            ((ushort*)((nint)t + 4664))[0] = (ushort)(((int*)((nint)t + 12))[0]);
        }
        // Swaps row j with row height-1-j through a one-row buffer, so the first row ends up last;
        // for an odd height the middle row stays put.
        byte* line = (byte*)@new((UInt32)stride);
        for (int j = 0; j < ((int*)((nint)t + 12))[0] / 2; j++)
        {
            dst = (byte*)(((int*)((nint)t + 44))[0] + j * stride);
            memcpy(line, dst, (uint)stride);
            memcpy(dst, (void*)(((int*)((nint)t + 44))[0] + (((int*)((nint)t + 12))[0] - 1 - j) * stride), (uint)stride);
            memcpy((void*)(((int*)((nint)t + 44))[0] + (((int*)((nint)t + 12))[0] - 1 - j) * stride), line, (uint)stride);
        }
        delete(line);
    }

    /// <summary>
    /// Counts the bits in the magnitude of V, which is the size category used for coding; for
    /// example, -5 becomes 5, which gives 3, and 0 gives 0.
    /// </summary>
    unsafe internal static byte BitLength(CJpeg* t, short V)
    {
        byte result = 0;
        if (V < 0)
        {
            V = (short)-V;
        }
        while (V != 0)
        {
            V = (short)(V >> 1);
            result = (byte)(result + 1);
        }
        return result;
    }

    /// <summary>
    /// Walks the Y plane in 8x8 steps and encodes the blocks in stream order. A nonzero fmt gives
    /// Y, Cb and Cr per block; with fmt 0 the chroma planes are half as wide and each pair of luma
    /// blocks is followed by one Cb block and one Cr block.
    /// </summary>
    unsafe internal static void EncodeImage(CJpeg* t, Int32 bWidth, Int32 bHeight, Int32 fmt)
    {
        int row = 0;
        while (row < bHeight)
        {
            int col = 0;
            int chromaCol = 0;
            while (col < bWidth)
            {
                // Plane addresses at offsets 24, 28 and 32 point to arrays of shorts, so each
                // sample offset is doubled into bytes.
                EncodeBlock(t, ((int*)((nint)t + 24))[0] + (row * bWidth + col) * 2, 0, bWidth);
                if (fmt != 0)
                {
                    EncodeBlock(t, ((int*)((nint)t + 28))[0] + (row * bWidth + col) * 2, 1, bWidth);
                    EncodeBlock(t, ((int*)((nint)t + 32))[0] + (row * bWidth + col) * 2, 1, bWidth);
                }
                else if ((col >> 3) % 2 != 0)
                {
                    // For example, column 0 encodes only Y, while column 8 encodes Y and then
                    // chroma at chroma column 0; column 24 then uses chroma column 8.
                    EncodeBlock(t, ((int*)((nint)t + 28))[0] + (row * (bWidth >> 1) + chromaCol) * 2, 1, bWidth >> 1);
                    EncodeBlock(t, ((int*)((nint)t + 32))[0] + (row * (bWidth >> 1) + chromaCol) * 2, 1, bWidth >> 1);
                    chromaCol += 8;
                }
                col += 8;
            }
            row += 8;
        }
    }

    /// <summary>
    /// block is the address of the block's top-left short in its plane, width is that plane's row
    /// length in samples, and comp 0 selects the luma tables and 1 the chroma tables.
    /// </summary>
    unsafe internal static void EncodeBlock(CJpeg* t, Int32 block, Int32 comp, Int32 width)
    {
        float* data = stackalloc float[64];
        for (int i = 0; i < 64; i++)
        {
            // Subtracting 128 centres the samples around zero before the transform, and
            // DecodeBlock adds it back.
            data[i] = ((short*)((void*)block))[(i >> 3) * width + (i & 7)] - 128;
        }
        Dct8x8(data, false);
        short* coef = (short*)((nint)t + 4536);
        for (int k = 0; k < 64; k++)
        {
            // Reads the transform output in zigzag order and divides it by the matching entry of
            // quantization table comp (64 bytes from offset 56), rounding to the nearest value.
            coef[k] = (short)Math.Round(data[zigzag[k]] / ((byte*)((nint)t + 56 + comp * 64))[k]);
        }
        // Predictor: Y 0, Cb 1, Cr 2; the plane that holds the block tells Cb from Cr.
        int cb = ((int*)((nint)t + 28))[0];
        int cr = ((int*)((nint)t + 32))[0];
        // If the Cr plane lies above the Cb plane, any block at or above Cr is Cr. If Cr lies
        // below Cb, only a block between the two starts is Cr.
        int n = comp == 0 ? 0 : (block >= cr && (cr > cb || block < cb) ? 2 : 1);
        // Only the change from the same component's last DC value is written, and the new value
        // becomes the next predictor.
        short diff = (short)(coef[0] - ((short*)((nint)t + 4696))[n]);
        ((short*)((nint)t + 4696))[n] = coef[0];
        byte size = BitLength(t, diff);
        WriteHuffman(t, comp, size);
        // A negative value is written as value - 1, trimmed to size bits. For example, -5 becomes
        // -6, and its low 3 bits are 010, which Extend reads back as -5.
        WriteBits(t, (ushort)(diff < 0 ? diff - 1 : diff), size);
        int run = 0;
        for (int k = 1; k < 64; k++)
        {
            if (coef[k] == 0)
            {
                run++;
                continue;
            }
            // Runs of more than 15 zeros are split into symbols 0xF0, each of which stands for 16
            // zeros.
            for (; run > 15; run -= 16)
            {
                WriteHuffman(t, 16 + comp, 0xF0);
            }
            size = BitLength(t, coef[k]);
            WriteHuffman(t, 16 + comp, (byte)(run * 16 + size));
            WriteBits(t, (ushort)(coef[k] < 0 ? coef[k] - 1 : coef[k]), size);
            run = 0;
        }
        // Trailing zeros end with symbol 0x00. If coefficient 63 is nonzero, run is 0 here and
        // nothing is added, which matches DecodeAC stopping at position 63.
        if (run > 0)
        {
            WriteHuffman(t, 16 + comp, 0x00);
        }
    }

    /// <summary>
    /// Writes the low Size bits of Code, most significant first; a Size of 0 writes nothing.
    /// </summary>
    unsafe internal static void WriteBits(CJpeg* t, ushort Code, Int32 Size)
    {
        for (int i = 0; i < Size; i++)
        {
            byte B = (byte)((Code >> (Size - 1 - i)) & 1);
            WriteBit(t, B);
        }
    }

    /// <summary>
    /// Shifts B into bitBuffer; after 8 bits it stores the byte at the stream position and moves
    /// the position forward.
    /// </summary>
    unsafe internal static void WriteBit(CJpeg* t, byte B)
    {
        bitBuffer = (byte)((bitBuffer << 1) + B);
        ((int*)((nint)t + 20))[0] = ((int*)((nint)t + 20))[0] + 1;
        // The count at offset 20 counts up from 0 while writing, whereas ReadBit counts down from
        // 8 while reading.
        if (((int*)((nint)t + 20))[0] == 8)
        {
            byte* stream = (byte*)((int*)((nint)t + 0))[0];
            stream[((int*)((nint)t + 4))[0]++] = bitBuffer;
            // A 0 byte follows every 0xFF data byte, and ReadBit skips it.
            if (bitBuffer == 255)
            {
                stream[((int*)((nint)t + 4))[0]++] = 0;
            }
            ((int*)((nint)t + 20))[0] = 0;
        }
    }

    // Writes the code of symbol in Huffman table Th.
    unsafe internal static void WriteHuffman(CJpeg* t, Int32 Th, byte symbol)
    {
        // Rebuilds the canonical codes in table order and writes the first one whose symbol
        // matches; a symbol missing from the table writes nothing. With counts 0 and then 2, the
        // first two symbols get codes 00 and 01.
        byte* table = HuffmanTable(t, Th);
        int code = 0;
        int index = 0;
        for (int length = 1; length <= 16; length++)
        {
            for (int i = 0; i < table[length - 1]; i++)
            {
                if (table[16 + index] == symbol)
                {
                    WriteBits(t, (ushort)code, length);
                    return;
                }
                index++;
                code++;
            }
            // Moving to the next length appends a 0 bit to the next free code.
            code = code << 1;
        }
    }
}
