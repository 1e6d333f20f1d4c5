/*
 * Gives a mixed managed and native program its shared startup, unload and exception plumbing, plus
 * a set of geometry and memory helpers and the entry point that runs a Windows Forms window.
 * Native structures are reached as raw pointers whose fields sit at fixed byte offsets, and
 * pointers are stored in 4-byte int fields throughout. Load and unload steps share static flags
 * and per-module GCHandle slots that carry the error message reported if a step throws. Type names
 * are undecorated lazily and cached in a linked list guarded by runtime lock 14, and that list is
 * freed at exit. Cube, box and frame helpers treat their structures as flat double arrays, and
 * every mutator recomputes the extent fields it touches.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Threading;

internal unsafe partial class Module1
{
    /// <summary>
    /// Set atomically to 1 by DomainUnload so that the exit callback runs at most once;
    /// InitUninitializedAppDomain resets it to 0.
    /// </summary>
    internal static int uninitializedAppDomain;
    /// <summary>
    /// Each infinityN is set to positive infinity by InitInfinityN, and each infinityCopyN is
    /// filled from it by InitInfinityCopyN, so the copy stays 0 unless InitInfinityN runs first.
    /// </summary>
    internal static double infinity1;
    internal static b.Progress.State progressState1;
    internal static double infinityCopy1;
    internal static bool startupFlag;
    internal static b.Progress.State progressState2;
    /// <summary>
    /// DomainUnload does nothing while this is 0; in the code shown it is only ever set to 0.
    /// </summary>
    internal static int initializedAppDomain;
    internal static b.Progress.State progressState3;
    internal static b.Progress.State progressState4;
    /// <summary>
    /// Capacity of the exit-function list: the 128-byte block allocated by _initatexit_app_domain
    /// holds 32 entries of 4 bytes each under this class's 32-bit pointer layout.
    /// </summary>
    internal static uint __exit_list_size_app_domain;
    internal static b.h handleRoot;
    /// <summary>
    /// Begin and end of the exit-function list; end starts equal to begin, which means the list is
    /// empty.
    /// </summary>
    internal static delegate*<void>* __onexitbegin_app_domain;
    internal static delegate*<void>* __onexitend_app_domain;
    internal static j typeDescriptor1;
    internal static _s__RTTICompleteObjectLocator completeObjectLocator;
    internal static a.k typeDescriptor2;
    internal static _s__RTTIClassHierarchyDescriptor classHierarchyDescriptor;
    internal static l typeDescriptor3;
    internal static _s__RTTIBaseClassDescriptor2 baseClassDescriptor;
    /// <summary>
    /// Head of the cached type-name list; its field at offset 4 points to the first node.
    /// UndecorateTypeInfoName pushes nodes onto it and __clean_type_info_names_internal frees them.
    /// </summary>
    internal static __type_info_node __type_info_root_node;
    /// <summary>
    /// Counters that InitLeafRamCount and InitRamCount reset to 0.
    /// </summary>
    internal static uint leaframcnt;
    internal static uint ramcnt;
    internal static double infinityCopy2;
    internal static double infinity2;
    internal static int counter1;
    internal static uint counter2;
    internal static double infinityCopy3;
    internal static double infinity3;
    internal static int counter3;
    internal static double infinityCopy4;
    internal static double infinity4;
    internal static sbyte* vertexpnt;
    internal static long randseed;
    internal static double infinityCopy5;
    internal static double infinity5;

    /// <summary>
    /// Runtime locks taken and released in pairs; this class uses lock number 14 to guard the
    /// type-name list.
    /// </summary>
    [DllImport("MSVCR80.dll", EntryPoint = "_unlock", CallingConvention = CallingConvention.Cdecl)]
    public static extern void _unlock(int _File);

    [DllImport("MSVCR80.dll", EntryPoint = "_lock", CallingConvention = CallingConvention.Cdecl)]
    public static extern void _lock(int _File);

    /// <summary>
    /// Activation-context calls used by ActivateContext, DeactivateContext and ReleaseContext.
    /// </summary>
    [DllImport("KERNEL32.dll", EntryPoint = "ReleaseActCtx", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    public static extern void ReleaseActCtx(void* p0);

    [DllImport("KERNEL32.dll", EntryPoint = "DeactivateActCtx", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    public static extern int DeactivateActCtx(uint p0, uint p1);

    [DllImport("MSVCR80.dll", EntryPoint = "clock", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern int clock();

    [DllImport("KERNEL32.dll", EntryPoint = "ActivateActCtx", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    public static extern int ActivateActCtx(void* p0, uint* p1);

    [DllImport("KERNEL32.dll", EntryPoint = "CreateActCtxW", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    public static extern void* CreateActCtxW(tagACTCTXW* p0);

    [DllImport("KERNEL32.dll", EntryPoint = "GetModuleHandleW", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    public static extern HINSTANCE__* GetModuleHandleW(char* p0);

    /// <summary>
    /// Module-load failure reporting; callers pass the message that was last stored in a GCHandle
    /// slot.
    /// </summary>
    [DllImport("msvcm80.dll", EntryPoint = "?ThrowModuleLoadException@<CrtImplementationDetails>@@YAXP$AAVString@System@@P$AAVException@3@@Z", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern void ThrowModuleLoadException(string p0, Exception p1);

    [DllImport("msvcm80.dll", EntryPoint = "?ThrowModuleLoadException@<CrtImplementationDetails>@@YAXP$AAVString@System@@@Z", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern void ThrowModuleLoadException(string p0);

    [DllImport("msvcm80.dll", EntryPoint = "?DoDllLanguageSupportValidation@<CrtImplementationDetails>@@YAXXZ", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern void DoDllLanguageSupportValidation();

    [DllImport("msvcm80.dll", EntryPoint = "?ThrowNestedModuleLoadException@<CrtImplementationDetails>@@YAXP$AAVException@System@@0@Z", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern void ThrowNestedModuleLoadException(Exception p0, Exception p1);

    [DllImport("msvcm80.dll", EntryPoint = "?RegisterModuleUninitializer@<CrtImplementationDetails>@@YAXP$AAVEventHandler@System@@@Z", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern void RegisterModuleUninitializer(EventHandler p0);

    [DllImport("MSVCR80.dll", EntryPoint = "__AdjustPointer", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern void* __AdjustPointer(void* p0, PMD* p1);

    [DllImport("MSVCR80.dll", EntryPoint = "?_inconsistency@@YAXXZ", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern void _inconsistency();

    [DllImport("MSVCR80.dll", EntryPoint = "_IsExceptionObjectToBeDestroyed", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern int _IsExceptionObjectToBeDestroyed(void* p0);

    [DllImport("MSVCR80.dll", EntryPoint = "?terminate@@YAXXZ", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern void terminate();

    [DllImport("MSVCR80.dll", EntryPoint = "?_ValidateRead@@YAHPBXI@Z", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern int _ValidateRead(void* p0, uint p1);

    [DllImport("MSVCR80.dll", EntryPoint = "_getptd", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern _tiddata* _getptd();

    [DllImport("MSVCR80.dll", EntryPoint = "_CreateFrameInfo", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern FrameInfo* _CreateFrameInfo(FrameInfo* p0, void* p1);

    /// <summary>
    /// Used by the type_info comparisons below, which compare the decorated names that start at
    /// offset 9.
    /// </summary>
    [DllImport("MSVCR80.dll", EntryPoint = "strcmp", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern int strcmp(sbyte* p0, sbyte* p1);

    [DllImport("MSVCR80.dll", EntryPoint = "?_ValidateWrite@@YAHPAXI@Z", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern int _ValidateWrite(void* p0, uint p1);

    [DllImport("MSVCR80.dll", EntryPoint = "_FindAndUnlinkFrame", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern void _FindAndUnlinkFrame(FrameInfo* p0);

    [DllImport("MSVCR80.dll", EntryPoint = "memmove", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern void* memmove(void* p0, void* p1, uint p2);

    [DllImport("MSVCR80.dll", EntryPoint = "__FrameUnwindFilter", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern int __FrameUnwindFilter(_EXCEPTION_POINTERS* p0);

    /// <summary>
    /// C++ operator delete; the helpers below free memory with it when it came from OperatorNew.
    /// </summary>
    [DllImport("MSVCR80.dll", EntryPoint = "??3@YAXPAX@Z", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern void delete(void* p0);

    [DllImport("MSVCR80.dll", EntryPoint = "strcpy_s", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern int strcpy_s(sbyte* p0, uint p1, sbyte* p2);

    [DllImport("MSVCR80.dll", EntryPoint = "__unDNameHelper", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern void* __unDNameHelper(sbyte* p0, sbyte* p1, int p2, ushort p3);

    [DllImport("MSVCR80.dll", EntryPoint = "strlen", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern uint strlen(sbyte* p0);

    [DllImport("MSVCR80.dll", EntryPoint = "malloc", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern void* malloc(uint p0);

    [DllImport("MSVCR80.dll", EntryPoint = "free", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern void free(void* p0);

    [DllImport("MSVCR80.dll", EntryPoint = "_invoke_watson", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern void _invoke_watson(char* p0, char* p1, char* p2, uint p3, uint p4);

    [DllImport("MSVCR80.dll", EntryPoint = "??2@YAPAXI@Z", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern void* OperatorNew(uint p0);

    [DllImport("MSVCR80.dll", EntryPoint = "realloc", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern void* realloc(void* p0, uint p1);

    [DllImport("MSVCR80.dll", EntryPoint = "getchar", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern int getchar();

    [DllImport("MSVCR80.dll", EntryPoint = "sqrt", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern double sqrt(double p0);

    [DllImport("MSVCR80.dll", EntryPoint = "sin", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern double sin(double p0);

    [DllImport("MSVCR80.dll", EntryPoint = "fabs", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern double fabs(double p0);

    [DllImport("MSVCR80.dll", EntryPoint = "cos", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern double cos(double p0);

    [DllImport("MSVCR80.dll", EntryPoint = "atan", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern double atan(double p0);

    [DllImport("MSVCR80.dll", EntryPoint = "rand", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern int rand();

    [DllImport("MSVCR80.dll", EntryPoint = "srand", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern void srand(uint p0);

    [DllImport("MSVCR80.dll", EntryPoint = "_time64", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern long _time64(long* p0);

    [DllImport("MSVCR80.dll", EntryPoint = "fgets", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern sbyte* fgets(sbyte* p0, int p1, _iobuf* p2);

    [DllImport("MSVCR80.dll", EntryPoint = "fclose", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern int fclose(_iobuf* p0);

    [DllImport("MSVCR80.dll", EntryPoint = "fopen", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern _iobuf* fopen(sbyte* p0, sbyte* p1);

    /// <summary>
    /// Reached through the strstr wrapper further down.
    /// </summary>
    [DllImport("MSVCR80.dll", EntryPoint = "strstr", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    public static extern sbyte* NativeStrstr(sbyte* p0, sbyte* p1);

    internal static void InitInfinity1()
    {
        infinity1 = Double.PositiveInfinity;
    }

    internal static void InitInfinityCopy1()
    {
        infinityCopy1 = infinity1;
    }

    internal static void InitInitializedAppDomain()
    {
        initializedAppDomain = 0;
    }

    internal static void InitUninitializedAppDomain()
    {
        uninitializedAppDomain = 0;
    }

    internal static void InitStartupFlag()
    {
        startupFlag = false;
    }

    /// <summary>
    /// Each progress state is reset to its default value.
    /// </summary>
    internal static void InitProgressState3()
    {
        progressState3 = default(b.Progress.State);
    }

    internal static void InitProgressState2()
    {
        progressState2 = default(b.Progress.State);
    }

    internal static void InitProgressState4()
    {
        progressState4 = default(b.Progress.State);
    }

    internal static void InitProgressState1()
    {
        progressState1 = default(b.Progress.State);
    }

    /// <summary>
    /// Lays out three 4-byte fields: the context handle at 0, where -1 means none; the activation
    /// cookie at 4, where 0 means not active; and a GCHandle slot at 8 that carries an error
    /// message.
    /// </summary>
    internal static b.ActivationContext* ConstructActivationContext(b.ActivationContext* e)
    {
        *(int*)e = -1;
        *(int*)((byte*)e + 4) = 0;
        AllocHandle((f*)((byte*)e + 8));
        return e;
    }

    internal static void ActivateContext(b.ActivationContext* e)
    {
        // Read as unsigned, so the -1 "no context" marker becomes uint.MaxValue and is skipped.
        uint handle = (uint)*(int*)e;
        if (handle != uint.MaxValue)
        {
            // ActivateActCtx writes its cookie into offset 4, and DeactivateContext later needs
            // that value.
            ActivateActCtx((void*)handle, (uint*)((byte*)e + 4));
        }
    }

    internal static void DeactivateContext(b.ActivationContext* e)
    {
        // With no context handle there is nothing to deactivate.
        if (*(int*)e != -1)
        {
            uint cookie = (uint)*(int*)((byte*)e + 4);
            if (cookie != 0)
            {
                // The cookie is cleared before DeactivateActCtx runs, so a later call, for example
                // from ReleaseContext, finds 0 and does not deactivate a second time even if this
                // call throws.
                uint savedCookie = cookie;
                *(int*)((byte*)e + 4) = 0;
                // A zero return means failure. The message is placed in the handle slot at offset
                // 8 and read back from it to build the exception.
                if (DeactivateActCtx(0, savedCookie) == 0)
                {
                    f* message = (f*)((byte*)e + 8);
                    SetHandleTarget(message, "The C++ module failed to Deactivate WinSXS Activation Context.\n");
                    ThrowModuleLoadException(GetHandleTarget(message));
                }
            }
        }
    }

    /// <summary>
    /// Deactivates first, then releases the handle, then stores -1, so calling it again does
    /// nothing.
    /// </summary>
    internal static void ReleaseContext(b.ActivationContext* e)
    {
        if (*(int*)e != -1)
        {
            DeactivateContext(e);
            ReleaseActCtx((void*)*(int*)e);
            *(int*)e = -1;
        }
    }

    internal static void InitializeUninitializer(b.LanguageSupport* e)
    {
        // The message is stored before registering, so the caller can report it if registration
        // throws.
        SetHandleTarget((f*)e, "The C++ module failed to load during registration for the unload events.\n");
        RegisterModuleUninitializer(new EventHandler(DomainUnload));
    }

    internal static void UninitializeAppDomain()
    {
        _app_exit_callback();
    }

    /// <summary>
    /// Runs the exit callback only after initialization, and only for the first caller.
    /// Interlocked.Exchange returns the previous value, so repeated or concurrent unload events see
    /// 1 and skip.
    /// </summary>
    internal static void DomainUnload(object source, EventArgs arguments)
    {
        if (initializedAppDomain != 0)
        {
            if (Interlocked.Exchange(ref uninitializedAppDomain, 1) == 0)
            {
                _app_exit_callback();
            }
        }
    }

    /// <summary>
    /// Runs the exit callbacks after a failed load. If that throws as well, both the original
    /// failure and the cleanup failure are reported through a nested exception.
    /// </summary>
    internal static void CleanupLanguageSupport(b.LanguageSupport* e, Exception innerException)
    {
        try
        {
            UninitializeAppDomain();
        }
        catch (Exception exception)
        {
            ThrowNestedModuleLoadException(innerException, exception);
        }
        catch
        {
            // The untyped catch also handles thrown objects that do not derive from Exception;
            // null stands in for the missing cleanup exception.
            ThrowNestedModuleLoadException(innerException, null);
        }
    }

    /// <summary>
    /// The message is set before fj runs, so a throw from fj is reported with this text. Cleanup
    /// runs before the load exception is thrown.
    /// </summary>
    internal static void InitializeLanguageSupport(b.LanguageSupport* e)
    {
        try
        {
            SetHandleTarget((f*)e, "The C++ module failed to load.\n");
            fj(e);
        }
        catch (Exception exception)
        {
            CleanupLanguageSupport(e, exception);
            ThrowModuleLoadException(GetHandleTarget((f*)e), exception);
        }
        catch
        {
            CleanupLanguageSupport(e, null);
            ThrowModuleLoadException(GetHandleTarget((f*)e), null);
        }
    }

    /// <summary>
    /// Allocates the handle slot; this must happen before InitializeLanguageSupport, because
    /// SetHandleTarget reads that slot.
    /// </summary>
    internal static b.LanguageSupport* ConstructLanguageSupport(b.LanguageSupport* e)
    {
        AllocHandle((f*)e);
        return e;
    }

    internal static void DestroyLanguageSupport(b.LanguageSupport* e)
    {
        FreeHandle((f*)e);
    }

    /// <summary>
    /// Allocates a normal GCHandle with a null target and stores its IntPtr, narrowed to 32 bits,
    /// in the first field. SetHandleTarget, GetHandleTarget and FreeHandle rebuild the GCHandle
    /// from that int.
    /// </summary>
    internal static f* AllocHandle(f* e)
    {
        IntPtr handlePointer = GCHandle.ToIntPtr(GCHandle.Alloc(null));
        *(int*)e = (int)handlePointer.ToPointer();
        return e;
    }

    /// <summary>
    /// After the handle is freed the slot is set to 0, so it never keeps a freed handle value.
    /// </summary>
    internal static void FreeHandle(f* e)
    {
        IntPtr handlePointer = new IntPtr(*(int*)e);
        GCHandle handle = GCHandle.FromIntPtr(handlePointer);
        handle.Free();
        *(int*)e = 0;
    }

    internal static f* SetHandleTarget(f* e, string t)
    {
        IntPtr handlePointer = new IntPtr(*(int*)e);
        GCHandle handle = GCHandle.FromIntPtr(handlePointer);
        handle.Target = t;
        return e;
    }

    /// <summary>
    /// The cast requires the target to be a string or null; only strings are stored by the code
    /// here.
    /// </summary>
    internal static string GetHandleTarget(f* e)
    {
        IntPtr handlePointer = new IntPtr(*(int*)e);
        GCHandle handle = GCHandle.FromIntPtr(handlePointer);
        return (string)handle.Target;
    }

    /// <summary>
    /// Both registration entry points forward to the per-app-domain list, so functions run when the
    /// app domain exits, not at process exit.
    /// </summary>
    internal static int _atexit_m(delegate*<void> _Function)
    {
        return _atexit_m_appdomain(_Function);
    }

    internal static int atexit(delegate*<void> _Function)
    {
        return _atexit_m_appdomain(_Function);
    }

    internal static void RegisterExitCleanup()
    {
        _atexit_m_appdomain(&fz);
    }

    /// <summary>
    /// If fv reports false, fu is tried once, and the result of checking fv again is returned.
    /// </summary>
    internal static bool CheckAppDomainReady()
    {
        if (!fv())
        {
            fu();
        }
        return fv();
    }

    /// <summary>
    /// Only when the app domain is ready: allocates the exit list, marks it empty, and registers
    /// the type-name cleanup first. It returns 1 whether or not the list was created.
    /// </summary>
    internal static int _initatexit_app_domain()
    {
        bool expected = true;
        if (CheckAppDomainReady() == expected)
        {
            // Marshal.AllocHGlobal throws OutOfMemoryException on failure rather than returning
            // zero.
            IntPtr block = Marshal.AllocHGlobal(128);
            __onexitbegin_app_domain = (delegate*<void>*)block.ToPointer();
            __onexitend_app_domain = __onexitbegin_app_domain;
            __exit_list_size_app_domain = 32;
            _atexit_m_appdomain(&__clean_type_info_names);
        }
        return 1;
    }

    /// <summary>
    /// The slot is set to 0 before gh runs, so gh starts from an empty handle.
    /// </summary>
    internal static void InitHandleRoot(b.h* e, object value)
    {
        *(int*)e = 0;
        gh(e, value);
    }

    /// <summary>
    /// Returns the GCHandle itself boxed as a ValueType, not its target, or null when the slot is
    /// 0.
    /// </summary>
    internal static ValueType GetHandleRootValue(b.h* e)
    {
        uint handle = (uint)*(int*)e;
        if (handle != 0)
        {
            IntPtr handlePointer = new IntPtr(handle);
            return (ValueType)GCHandle.FromIntPtr(handlePointer);
        }
        return null;
    }

    internal static ModuleHandle GetThisModuleHandle()
    {
        return typeof(b.ThisModule).Module.ModuleHandle;
    }

    /// <summary>
    /// Treats the pointer's value as a metadata token in this module, resolves it to a method, and
    /// returns that method's native-callable entry point.
    /// </summary>
    internal static delegate*<void*> ResolveFunctionPointer(delegate*<void*> methodToken)
    {
        ModuleHandle module = GetThisModuleHandle();
        RuntimeMethodHandle method = module.ResolveMethodHandle((int)(void*)methodToken);
        IntPtr pointer = method.GetFunctionPointer();
        return (delegate*<void*>)pointer.ToPointer();
    }

    /// <summary>
    /// Fills the 16-byte storage: frame info built by _CreateFrameInfo at the start, and at bytes 8
    /// and 12 the per-thread values found at offsets 136 and 140, so they can be restored later. It
    /// then makes the chosen record current at per-thread offset 136. When there is no record, -1
    /// goes into both saved slots.
    /// </summary>
    internal static int ___CxxRegisterExceptionObject(void* ppExcept, void* pStorage)
    {
        if (ppExcept != null)
        {
            uint record = (uint)*(int*)ppExcept;
            if (record != 0)
            {
                EHExceptionRecord* e = (EHExceptionRecord*)record;
                // Applies only to records whose first field and parameter count (3) match these
                // constants. A record whose field at +28 is 0 is replaced by the record already
                // saved per thread.
                if (*(int*)e == -529697949 && *(int*)((byte*)e + 16) == 3)
                {
                    if (*(int*)((byte*)e + 20) == 26820608 || *(int*)((byte*)e + 28) == 0)
                    {
                        if (*(int*)((byte*)e + 28) == 0)
                        {
                            e = (EHExceptionRecord*)*(int*)((byte*)_getptd() + 136);
                        }
                    }
                }
                // Frame info is created from the pointer held at offset 24 of the record in use.
                _CreateFrameInfo((FrameInfo*)pStorage, (void*)*(int*)((byte*)e + 24));
                *(int*)((byte*)pStorage + 8) = *(int*)((byte*)_getptd() + 136);
                *(int*)((byte*)pStorage + 8 + 4) = *(int*)((byte*)_getptd() + 140);
                *(int*)((byte*)_getptd() + 136) = (int)e;
            }
            else
            {
                *(int*)((byte*)pStorage + 8) = -1;
                *(int*)((byte*)pStorage + 8 + 4) = -1;
            }
        }
        else
        {
            *(int*)((byte*)pStorage + 8) = -1;
            *(int*)((byte*)pStorage + 8 + 4) = -1;
        }
        // Undoes the increment made in ___CxxDetectRethrow, clamped so it never stays negative: 0
        // becomes -1 and is reset to 0.
        int* rethrowCount = (int*)((byte*)_getptd() + 144);
        *rethrowCount = *rethrowCount - 1;
        if (*(int*)((byte*)_getptd() + 144) < 0)
        {
            *(int*)((byte*)_getptd() + 144) = 0;
        }
        return 1;
    }

    /// <summary>
    /// Returns 1 and increments the per-thread counter at 144 only for records that pass the same
    /// constant checks and have 0 at offset 28; every other record gives 0.
    /// </summary>
    internal static int ___CxxDetectRethrow(void* ppExcept)
    {
        if (ppExcept == null)
        {
            return 0;
        }
        EHExceptionRecord* e = (EHExceptionRecord*)*(int*)ppExcept;
        if (*(int*)e == -529697949 && *(int*)((byte*)e + 16) == 3)
        {
            if (*(int*)((byte*)e + 20) == 26820608 || *(int*)((byte*)e + 28) == 0)
            {
                if (*(int*)((byte*)e + 28) == 0)
                {
                    int* rethrowCount = (int*)((byte*)_getptd() + 144);
                    *rethrowCount = *rethrowCount + 1;
                    return 1;
                }
            }
        }
        return 0;
    }

    /// <summary>
    /// Matches the storage used by ___CxxRegisterExceptionObject: frame info in bytes 0 to 7 and
    /// the two saved per-thread values in bytes 8 to 15.
    /// </summary>
    internal static int ___CxxQueryExceptionSize()
    {
        return 16;
    }

    internal static type_info* AssignTypeInfo(type_info* e, type_info* rhs)
    {
        return e;
    }

    /// <summary>
    /// The error reporter is called only when the expression error is nonzero.
    /// </summary>
    internal static void _invoke_watson_if_error(int _ExpressionError, char* _Expression, char* _Function, char* _File, uint _Line, uint _Reserved)
    {
        if (_ExpressionError != 0)
        {
            _invoke_watson(_Expression, _Function, _File, _Line, _Reserved);
        }
    }

    internal static sbyte* GetTypeInfoName(type_info* e, __type_info_node* __ptype_info_node)
    {
        return UndecorateTypeInfoName(e, __ptype_info_node);
    }

    /// <summary>
    /// Compares decorated names rather than addresses, so two type_info objects with the same name
    /// compare equal.
    /// </summary>
    internal static bool TypeInfoEquals(type_info* e, type_info* rhs)
    {
        int result;
        if (strcmp((sbyte*)rhs + 9, (sbyte*)e + 9) == 0)
        {
            result = 1;
        }
        else
        {
            result = 0;
        }
        return (byte)result != 0;
    }

    internal static bool TypeInfoNotEquals(type_info* e, type_info* rhs)
    {
        int result;
        if (strcmp((sbyte*)rhs + 9, (sbyte*)e + 9) == 0)
        {
            result = 0;
        }
        else
        {
            result = 1;
        }
        return (byte)result != 0;
    }

    /// <summary>
    /// Returns 1 when e's name sorts before rhs's name under strcmp.
    /// </summary>
    internal static int TypeInfoBefore(type_info* e, type_info* rhs)
    {
        if (strcmp((sbyte*)rhs + 9, (sbyte*)e + 9) > 0)
        {
            return 1;
        }
        return 0;
    }

    /// <summary>
    /// The raw name starts at offset 8, while comparisons and undecoration start at offset 9.
    /// </summary>
    internal static sbyte* GetTypeInfoRawName(type_info* e)
    {
        return (sbyte*)e + 8;
    }

    /// <summary>
    /// Lazily caches an undecorated name pointer at offset 4. The first call undecorates the name,
    /// trims trailing spaces, copies it into a malloc block under lock 14, and links that block
    /// into the cleanup list. Later calls return the cached pointer. If undecoration fails, it
    /// returns null.
    /// </summary>
    internal static sbyte* UndecorateTypeInfoName(type_info* typeInfo, __type_info_node* __ptype_info_node)
    {
        if (*(int*)((byte*)typeInfo + 4) == 0)
        {
            void* undecorated = __unDNameHelper(null, (sbyte*)typeInfo + 9, 0, 0);
            if (undecorated == null)
            {
                return null;
            }
            uint length = strlen((sbyte*)undecorated);
            bool trimmedAll = true;
            // On exit, length is the index of the last kept character. For "int ": index 3 is a
            // space and becomes 0, index 2 is 't', so length is 2 and malloc(length + 2) gives 4
            // bytes for "int" plus its terminator.
            while (length > 0)
            {
                length = length - 1;
                if (*((sbyte*)undecorated + length) != 32)
                {
                    trimmedAll = false;
                    break;
                }
                *((sbyte*)undecorated + length) = 0;
            }
            // An all-space or empty name leaves length at 0; subtracting 1 wraps it to
            // uint.MaxValue, so length + 2 wraps to 1 and a one-byte empty string is allocated.
            if (trimmedAll)
            {
                length = length - 1;
            }
            // The lock is taken inside a finally block in a constrained region, so a thread abort
            // cannot fall between taking the lock and setting locked, and the outer finally
            // unlocks only if the lock was taken. Thread affinity ties the managed thread to the
            // OS thread that holds the native lock.
            bool locked = false;
            RuntimeHelpers.PrepareConstrainedRegions();
            try
            {
                RuntimeHelpers.PrepareConstrainedRegions();
                try
                {
                }
                finally
                {
                    Thread.BeginThreadAffinity();
                    _lock(14);
                    locked = true;
                }
                // Checked again under the lock because another thread may have cached the name
                // since the first check; in that case only the temporary undecorated buffer is
                // freed.
                if (*(int*)((byte*)typeInfo + 4) == 0)
                {
                    // Each node is 8 bytes: the name pointer at 0 and the next node at 4.
                    __type_info_node* node = (__type_info_node*)malloc(8);
                    if (node != null)
                    {
                        void* name = malloc(length + 2);
                        *(int*)((byte*)typeInfo + 4) = (int)name;
                        if (name != null)
                        {
                            // A nonzero return from strcpy_s goes to the runtime's error reporter.
                            if (strcpy_s((sbyte*)name, length + 2, (sbyte*)undecorated) != 0)
                            {
                                _invoke_watson(null, null, null, 0, 0);
                            }
                            *(int*)node = *(int*)((byte*)typeInfo + 4);
                            *(int*)((byte*)node + 4) = *(int*)((byte*)__ptype_info_node + 4);
                            *(int*)((byte*)__ptype_info_node + 4) = (int)node;
                        }
                        else
                        {
                            free(node);
                        }
                    }
                }
                free(undecorated);
            }
            finally
            {
                if (locked)
                {
                    _unlock(14);
                    Thread.EndThreadAffinity();
                }
            }
        }
        // Returns the cached name, or null if either allocation failed.
        return (sbyte*)*(int*)((byte*)typeInfo + 4);
    }

    /// <summary>
    /// Walks the list under the same lock 14, reading each next pointer before freeing the node's
    /// name and then the node itself.
    /// </summary>
    internal static void __clean_type_info_names_internal(__type_info_node* p_type_info_root_node)
    {
        __type_info_node* node;
        __type_info_node* next;
        bool locked = false;
        RuntimeHelpers.PrepareConstrainedRegions();
        try
        {
            RuntimeHelpers.PrepareConstrainedRegions();
            try
            {
            }
            finally
            {
                Thread.BeginThreadAffinity();
                _lock(14);
                locked = true;
            }
            node = (__type_info_node*)*(int*)((byte*)p_type_info_root_node + 4);
            next = null;
            while (node != null)
            {
                next = (__type_info_node*)*(int*)((byte*)node + 4);
                free((void*)*(int*)node);
                free(node);
                node = next;
            }
        }
        finally
        {
            if (locked)
            {
                _unlock(14);
                Thread.EndThreadAffinity();
            }
        }
    }

    internal static void InitInfinity2()
    {
        infinity2 = Double.PositiveInfinity;
    }

    internal static void InitInfinityCopy2()
    {
        infinityCopy2 = infinity2;
    }

    internal static void InitRamCount()
    {
        ramcnt = 0;
    }

    internal static void InitLeafRamCount()
    {
        leaframcnt = 0;
    }

    internal static void flexray_leaf_free(void* leaf)
    {
    }

    /// <summary>
    /// The top node holds a byte at 0, nonzero while nodes exist, and a node pointer at 4. After
    /// the nodes are freed through leafkill, both fields are reset, so calling again, or calling
    /// with null, does nothing.
    /// </summary>
    internal static void flexray_destroy(flexelT* topnode, delegate*<void*, void> leafkill)
    {
        if (topnode != null && *(byte*)topnode > 0)
        {
            flexray_free_nodes((flexelT*)*(int*)((byte*)topnode + 4), 0, leafkill);
            *(int*)((byte*)topnode + 4) = 0;
            *(sbyte*)topnode = 0;
        }
    }

    /// <summary>
    /// When flexray_remove returns a leaf, that leaf is returned and nothing is inserted. When it
    /// returns null, newleaf is inserted under key and null is returned.
    /// </summary>
    internal static void* flexray_toggle(flexelT* topnode, uint key, void* newleaf)
    {
        void* removed;
        removed = flexray_remove(topnode, key);
        if (removed == null)
        {
            flexray_insert(topnode, key, newleaf);
        }
        return removed;
    }

    /// <summary>
    /// Resets an existing top node in place; flexray_create allocates an 8-byte node with the same
    /// empty layout.
    /// </summary>
    internal static void flexray_init2(flexelT* topnode)
    {
        *(sbyte*)topnode = 0;
        *(int*)((byte*)topnode + 4) = 0;
    }

    internal static flexelT* flexray_create()
    {
        flexelT* node;
        node = (flexelT*)OperatorNew(8);
        *(sbyte*)node = 0;
        *(int*)((byte*)node + 4) = 0;
        return node;
    }

    internal static void InitInfinity3()
    {
        infinity3 = Double.PositiveInfinity;
    }

    internal static void InitInfinityCopy3()
    {
        infinityCopy3 = infinity3;
    }

    internal static double Hypot(double Xdif, double Ydif)
    {
        return Math.Sqrt((Xdif * Xdif + Ydif * Ydif));
    }

    /// <summary>
    /// Returns the direction of (Xv, Yv) in radians within [0, 2π). For example, (-1, -1) gives
    /// atan(1) + π = 5π/4. With Xv = 0, any Yv that is not positive, including the zero vector,
    /// gives 3π/2.
    /// </summary>
    internal static double AngleOf(double Xv, double Yv)
    {
        double angle;
        if (Xv < 0)
        {
            angle = Math.Atan((Yv / Xv)) + 3.1415926536;
        }
        else
        {
            if (Xv == 0)
            {
                if (Yv > 0)
                {
                    angle = 1.5707963268;
                }
                else
                {
                    angle = 4.7123889804;
                }
            }
            else
            {
                if (Yv < 0)
                {
                    angle = Math.Atan((Yv / Xv)) + 6.2831853072;
                }
                else
                {
                    angle = Math.Atan((Yv / Xv));
                }
            }
        }
        return angle;
    }

    /// <summary>
    /// Counterclockwise angle from the first arm to the second around the vertex. If the first
    /// angle is larger, 2π is subtracted from it; for example, 3π/2 and π/2 become -π/2 and π/2,
    /// giving π.
    /// </summary>
    internal static double AngleSpread(double X1, double Y1, double XVert, double YVert, double X2, double Y2)
    {
        double firstAngle = AngleOf(X1 - XVert, Y1 - YVert);
        double secondAngle = AngleOf(X2 - XVert, Y2 - YVert);
        if (firstAngle > secondAngle)
        {
            firstAngle = firstAngle - 6.283185307178;
        }
        return secondAngle - firstAngle;
    }

    /// <summary>
    /// CubeT is read as nine doubles: the first corner at 0 to 2, the second corner at 3 to 5, and
    /// the extents (second minus first) at 6 to 8.
    /// </summary>
    internal static void SetCubeSz(CubeT* Z)
    {
        double* cube = (double*)Z;
        cube[6] = cube[3] - cube[0];
        cube[7] = cube[4] - cube[1];
        cube[8] = cube[5] - cube[2];
    }

    internal static void SetCube(double x1, double y1, double z1, double x2, double y2, double z2, CubeT* Z)
    {
        double* cube = (double*)Z;
        cube[0] = x1;
        cube[1] = y1;
        cube[2] = z1;
        cube[3] = x2;
        cube[4] = y2;
        cube[5] = z2;
        cube[6] = cube[3] - cube[0];
        cube[7] = cube[4] - cube[1];
        cube[8] = cube[5] - cube[2];
    }

    internal static void MoveCube(double movex, double movey, double movez, CubeT* Z)
    {
        double* cube = (double*)Z;
        cube[0] = cube[0] + movex;
        cube[1] = cube[1] + movey;
        cube[2] = cube[2] + movez;
        cube[3] = cube[3] + movex;
        cube[4] = cube[4] + movey;
        cube[5] = cube[5] + movez;
        cube[6] = cube[3] - cube[0];
        cube[7] = cube[4] - cube[1];
        cube[8] = cube[5] - cube[2];
    }

    /// <summary>
    /// Scales each axis about its centre using the stored extents, so those must be current. For x
    /// from 0 to 4 with factor 1.5, the centre is 2 and the half-width is 3, giving -1 to 5.
    /// </summary>
    internal static void ExpandCube(double factor, CubeT* Z)
    {
        double* cube = (double*)Z;
        double center = (cube[0] + cube[3]) * 0.5;
        double half = cube[6] * factor * 0.5;
        cube[0] = center - half;
        cube[3] = half + center;
        center = (cube[1] + cube[4]) * 0.5;
        half = factor * cube[7] * 0.5;
        cube[1] = center - half;
        cube[4] = half + center;
        center = (cube[5] + cube[2]) * 0.5;
        half = cube[8] * factor * 0.5;
        cube[2] = center - half;
        cube[5] = half + center;
        cube[6] = cube[3] - cube[0];
        cube[7] = cube[4] - cube[1];
        cube[8] = cube[5] - cube[2];
    }

    /// <summary>
    /// Moves each first-corner coordinate down and each second-corner coordinate up by border; a
    /// negative border shrinks the cube.
    /// </summary>
    internal static void BorderCube(CubeT* Z, double border)
    {
        double* cube = (double*)Z;
        cube[0] = cube[0] - border;
        cube[3] = border + cube[3];
        cube[1] = cube[1] - border;
        cube[4] = cube[4] + border;
        cube[2] = cube[2] - border;
        cube[5] = cube[5] + border;
        cube[6] = cube[3] - cube[0];
        cube[7] = cube[4] - cube[1];
        cube[8] = cube[5] - cube[2];
    }

    /// <summary>
    /// After this, each axis has first ≤ second and every extent is non-negative.
    /// </summary>
    internal static void SortCube(CubeT* Cube)
    {
        double* cube = (double*)Cube;
        double swap;
        if (cube[0] > cube[3])
        {
            swap = cube[0];
            cube[0] = cube[3];
            cube[3] = swap;
        }
        cube[6] = cube[3] - cube[0];
        if (cube[1] > cube[4])
        {
            swap = cube[1];
            cube[1] = cube[4];
            cube[4] = swap;
        }
        cube[7] = cube[4] - cube[1];
        if (cube[2] > cube[5])
        {
            swap = cube[2];
            cube[2] = cube[5];
            cube[5] = swap;
        }
        cube[8] = cube[5] - cube[2];
    }

    /// <summary>
    /// Box helpers touch only the x and y fields (0, 1, 3, 4, 6, 7); the z coordinates and depth
    /// are left unchanged.
    /// </summary>
    internal static void SetBoxWH(CubeT* bx)
    {
        double* box = (double*)bx;
        box[6] = box[3] - box[0];
        box[7] = box[4] - box[1];
    }

    internal static void SetBox(double x1, double y1, double x2, double y2, CubeT* bx)
    {
        double* box = (double*)bx;
        box[0] = x1;
        box[1] = y1;
        box[3] = x2;
        box[4] = y2;
        box[6] = x2 - x1;
        box[7] = y2 - y1;
    }

    /// <summary>
    /// Swaps the two ends of one axis (0, 1 or 2); only the width and height are recomputed.
    /// </summary>
    internal static void FlipCubeDim(CubeT* bx, int dimension)
    {
        double* box = (double*)bx;
        double swap = box[dimension];
        box[dimension] = box[dimension + 3];
        box[dimension + 3] = swap;
        box[6] = box[3] - box[0];
        box[7] = box[4] - box[1];
    }

    /// <summary>
    /// For each of the first dimension axes, reverses BBox's ends when its extent has the opposite
    /// sign to ABox's, so both boxes run the same way. The test uses BBox's existing extents, so
    /// they must be current; a zero extent never triggers a swap.
    /// </summary>
    internal static void PolarizeND(CubeT* ABox, CubeT* BBox, int dimension)
    {
        double* aBox = (double*)ABox;
        double* bBox = (double*)BBox;
        for (int index = 0; index < dimension; index++)
        {
            if (aBox[6 + index] * bBox[6 + index] < 0)
            {
                double swap = bBox[index];
                bBox[index] = bBox[index + 3];
                bBox[index + 3] = swap;
            }
        }
        bBox[6] = bBox[3] - bBox[0];
        bBox[7] = bBox[4] - bBox[1];
        bBox[8] = bBox[5] - bBox[2];
    }

    /// <summary>
    /// Keeps the first corner and the area, and sets width / height to newWdivH. For area 8 and
    /// ratio 2, the height is 2 and the width 4. A zero height is replaced by 1e-200 to avoid
    /// dividing by zero, which leaves the width at 0.
    /// </summary>
    internal static void AreaFit2d(CubeT* Z, double newWdivH)
    {
        double* cube = (double*)Z;
        double area = cube[6] * cube[7];
        double edge = Math.Sqrt(area / newWdivH);
        if (edge == 0)
        {
            edge = 1e-200;
        }
        cube[3] = area / edge + cube[0];
        cube[4] = cube[1] + edge;
        cube[6] = cube[3] - cube[0];
        cube[7] = cube[4] - cube[1];
        cube[8] = cube[5] - cube[2];
    }

    /// <summary>
    /// FrameT starts with a CubeT world box; the screen origin is at 9 to 11 and the screen size at
    /// 15 to 17. For frame[0] = 0, frame[6] = 10, frame[9] = 100 and frame[15] = 200, x = 5 maps to
    /// 200.
    /// </summary>
    internal static void Prj(double xloc, double yloc, FrameT* F, double* Outx, double* Outy)
    {
        double* frame = (double*)F;
        *Outx = (xloc - frame[0]) / frame[6] * frame[15] + frame[9];
        *Outy = (yloc - frame[1]) / frame[7] * frame[16] + frame[10];
    }

    /// <summary>
    /// Inverse of Prj, using the same frame fields.
    /// </summary>
    internal static void DePrj(double xloc, double yloc, FrameT* F, double* Inx, double* Iny)
    {
        double* frame = (double*)F;
        *Inx = (xloc - frame[9]) / frame[15] * frame[6] + frame[0];
        *Iny = (yloc - frame[10]) / frame[16] * frame[7] + frame[1];
    }

    /// <summary>
    /// Precomputes, for each axis, a scale at 18 to 20 and an offset at 21 to 23, so that screen =
    /// world * scale + offset. An extent within 1e-7 of zero is replaced by 1e-200 to avoid
    /// division by zero, which gives a very large scale.
    /// </summary>
    internal static void ResetFrame(FrameT* Fr)
    {
        double* frame = (double*)Fr;
        double span;
        span = frame[6];
        if (Math.Abs(span) <= 1e-07)
        {
            span = 1e-200;
        }
        double scaleX = frame[15] / span;
        frame[18] = scaleX;
        frame[21] = -frame[0] * scaleX + frame[9];
        span = frame[7];
        if (Math.Abs(span) <= 1e-07)
        {
            span = 1e-200;
        }
        double scaleY = frame[16] / span;
        frame[19] = scaleY;
        frame[22] = -frame[1] * scaleY + frame[10];
        span = frame[8];
        if (Math.Abs(span) <= 1e-07)
        {
            span = 1e-200;
        }
        double scaleZ = frame[17] / span;
        frame[20] = scaleZ;
        frame[23] = -frame[2] * scaleZ + frame[11];
    }

    /// <summary>
    /// Rotates counterclockwise by Angle radians; (1, 0) rotated by π/2 gives about (0, 1).
    /// </summary>
    internal static void Rotate(double OldX, double OldY, double Angle, double* NewX, double* NewY)
    {
        double sine = Math.Sin(Angle);
        double cosine = Math.Cos(Angle);
        *NewX = cosine * OldX - sine * OldY;
        *NewY = sine * OldX + cosine * OldY;
    }

    /// <summary>
    /// The point list holds a count at 0 and, at 80, a pointer to 32-byte entries; the int at
    /// offset 24 of each entry is set to 0.
    /// </summary>
    internal static void plist_blankrefs(plist_class* points)
    {
        int count = *(int*)points;
        byte* entries = (byte*)*(int*)((byte*)points + 80);
        if (0 < count)
        {
            int* reference = (int*)(entries + 24);
            uint remaining = (uint)count;
            do
            {
                *reference = 0;
                reference = (int*)((byte*)reference + 32);
                remaining = remaining - 1;
            }
            while (remaining > 0);
        }
    }

    /// <summary>
    /// Deletes the entry array and clears the pointer and count; the plist_class itself is kept,
    /// unlike DestroyPList with flag bit 1.
    /// </summary>
    internal static void FreePList(plist_class* Space)
    {
        delete((void*)*(int*)((byte*)Space + 80));
        *(int*)((byte*)Space + 80) = 0;
        *(int*)Space = 0;
    }

    /// <summary>
    /// VectT holds a count at 0 and an int array at 8; both the array and the vector are deleted.
    /// It returns null so callers can overwrite their pointer.
    /// </summary>
    internal static VectT* FreeSortVect(VectT* Vec)
    {
        if (Vec != null)
        {
            delete((void*)*(int*)((byte*)Vec + 8));
            delete(Vec);
        }
        return null;
    }

    /// <summary>
    /// Reverses the items in place. For count 5, half is 2, so 0↔4 and 1↔3 are swapped and the
    /// middle stays; counts of 0 or 1 swap nothing.
    /// </summary>
    internal static void FlipSortVect(VectT* Vec)
    {
        int count = *(int*)Vec;
        int half = count >> 1;
        int* items = (int*)*(int*)((byte*)Vec + 8);
        int last = count - 1;
        int index = 0;
        if (index < half)
        {
            int* tail = items + last;
            do
            {
                int swap = items[index];
                items[index] = *tail;
                *tail = swap;
                tail = tail - 1;
                index = index + 1;
            }
            while (index < half);
        }
    }

    internal static void SwapVectEntries(int* V, int FirstLoc, int SecondLoc)
    {
        int swap = V[FirstLoc];
        V[FirstLoc] = V[SecondLoc];
        V[SecondLoc] = swap;
    }

    /// <summary>
    /// An empty vector sets the output count to 0 without calling Treeverse. Otherwise the full
    /// index range 0 to count-1 is passed with a starting value of 0.
    /// </summary>
    internal static void TraverseZone(VectT* SVect, plist_class* PList, CubeT* Zone, VectT* outray)
    {
        int count;
        count = *(int*)SVect;
        if (count > 0)
        {
            Treeverse(SVect, PList, Zone, 0, count - 1, 0u, outray);
        }
        else
        {
            *(int*)outray = 0;
        }
    }

    /// <summary>
    /// polyT holds a count at 0, a side array at 4 (16 bytes per side) and a byte flag at 8. Counts
    /// above 268435455, which as unsigned include every negative count, would overflow the 32-bit
    /// byte size, so uint.MaxValue is requested instead of a wrapped-around small size.
    /// </summary>
    internal static void create_blank_poly(polyT* p, int numofsides)
    {
        uint size;
        if ((uint)numofsides <= 268435455u)
        {
            size = (uint)(numofsides * 16);
        }
        else
        {
            size = uint.MaxValue;
        }
        *(int*)((byte*)p + 4) = (int)OperatorNew(size);
        *(int*)p = 0;
        *(sbyte*)((byte*)p + 8) = 0;
    }

    /// <summary>
    /// Resizes only the side array; the count and flag are left as they were.
    /// </summary>
    internal static void realloc_poly(polyT* p, int numofsides)
    {
        *(int*)((byte*)p + 4) = (int)realloc((void*)*(int*)((byte*)p + 4), (uint)(numofsides * 16));
    }

    /// <summary>
    /// Deletes the array only when it is present and then clears it, so a second call only resets
    /// the count and flag again.
    /// </summary>
    internal static void freepoly(polyT* p)
    {
        if (*(int*)((byte*)p + 4) != 0)
        {
            delete((void*)*(int*)((byte*)p + 4));
            *(int*)((byte*)p + 4) = 0;
        }
        *(int*)p = 0;
        *(sbyte*)((byte*)p + 8) = 0;
    }

    internal static void InitInfinity4()
    {
        infinity4 = Double.PositiveInfinity;
    }

    internal static void InitInfinityCopy4()
    {
        infinityCopy4 = infinity4;
    }

    internal static long CurrentTime1(long* _Time)
    {
        return _time64(_Time);
    }

    /// <summary>
    /// Windows Forms needs the STA thread. Visual styles are enabled before any window exists, and
    /// Run blocks until the form closes, after which 0 is returned.
    /// </summary>
    [STAThread]
    internal static int main(string[] args)
    {
        System.Windows.Forms.Application.EnableVisualStyles();
        System.Windows.Forms.Application.SetCompatibleTextRenderingDefault(false);
        System.Windows.Forms.Application.Run(new tingui.tin_form());
        return 0;
    }

    internal static void InitInfinity5()
    {
        infinity5 = Double.PositiveInfinity;
    }

    internal static void InitInfinityCopy5()
    {
        infinityCopy5 = infinity5;
    }

    internal static sbyte* strstr(sbyte* _Str, sbyte* _SubStr)
    {
        return NativeStrstr(_Str, _SubStr);
    }

    internal static long CurrentTime2(long* _Time)
    {
        return _time64(_Time);
    }

    /// <summary>
    /// Unlike FreePList, this resets the array pointer and count without calling delete on the
    /// array.
    /// </summary>
    internal static void ClearPList(plist_class* list)
    {
        *(int*)((byte*)list + 80) = 0;
        *(int*)list = 0;
    }

    /// <summary>
    /// Reports every point as valid.
    /// </summary>
    internal static byte IsPointValid(XYZType* Pt)
    {
        return 1;
    }

    /// <summary>
    /// The 12-byte line stores pdex2 at offset 0, pdex1 at 4 and the state at 8, which is the
    /// reverse of the argument order for the two indices.
    /// </summary>
    internal static lineT* CreateLine(uint pdex1, uint pdex2, lstateT state)
    {
        lineT* line = (lineT*)OperatorNew(12);
        *(int*)((byte*)line + 4) = (int)pdex1;
        *(int*)line = (int)pdex2;
        *(int*)((byte*)line + 8) = (int)state;
        return line;
    }

    internal static void FreeLine(lineT* line)
    {
        delete(line);
    }

    /// <summary>
    /// Follows the next pointer at offset 4 until it returns to loop_wall; the ring must be closed
    /// and loop_wall must not be null.
    /// </summary>
    internal static void TraceWallLoop(brickT* loop_wall, plist_class* points, int color)
    {
        brickT* wall = loop_wall;
        do
        {
            wall = (brickT*)*(int*)((byte*)wall + 4);
        }
        while (wall != loop_wall);
    }

    internal static void PlotTriangle(plist_class* points, int pdex1, int pdex2, int pdex3, int color)
    {
    }

    /// <summary>
    /// Counts the bricks in the ring; a single brick linked to itself gives 1.
    /// </summary>
    internal static uint CountWallLoop(brickT* loop_wall)
    {
        brickT* wall;
        int count = 0;
        wall = loop_wall;
        do
        {
            wall = (brickT*)*(int*)((byte*)wall + 4);
            count = count + 1;
        }
        while (wall != loop_wall);
        return (uint)count;
    }

    /// <summary>
    /// Grows the pointer array by one 4-byte entry on every call and stores line at the old end.
    /// For an empty list the pointer is null, and realloc on null behaves like malloc.
    /// </summary>
    internal static void AppendLine(linelistT* lines, lineT* line)
    {
        int oldCount = *(int*)lines;
        int newCount = oldCount + 1;
        *(int*)lines = newCount;
        void* items = realloc((void*)*(int*)((byte*)lines + 4), (uint)(newCount << 2));
        *(int*)((byte*)lines + 4) = (int)items;
        *(int*)((byte*)items + oldCount * 4) = (int)line;
    }

    /// <summary>
    /// Sets the count to nlines; entries beyond the old size are not initialized by realloc.
    /// </summary>
    internal static void ResizeLineList(linelistT* lines, int nlines)
    {
        *(int*)((byte*)lines + 4) = (int)realloc((void*)*(int*)((byte*)lines + 4), (uint)(nlines << 2));
        *(int*)lines = nlines;
    }

    internal static void FreeTriangle(void* triangle)
    {
    }

    /// <summary>
    /// Returns 1 when either endpoint lies within radius of the target. Otherwise it returns 1 when
    /// the perpendicular distance to the line is within radius and the projection falls within the
    /// segment. For (0,0)-(10,0), target (5,1) and radius 2, the distance is 1 and the projection
    /// is 0.5, so the result is 1. A zero-length segment that fails the endpoint tests gives 0/0 =
    /// NaN, and the result is 0.
    /// </summary>
    internal static byte SegmentNearPoint(double x0, double y0, double x1, double y1, double radius, double xtarg, double ytarg)
    {
        byte result;
        double dx0 = x0 - xtarg;
        double dy0 = y0 - ytarg;
        if (Math.Sqrt((dy0 * dy0 + dx0 * dx0)) <= radius)
        {
            result = 1;
        }
        else
        {
            double dx1 = x1 - xtarg;
            double dy1 = y1 - ytarg;
            if (Math.Sqrt((dy1 * dy1 + dx1 * dx1)) <= radius)
            {
                result = 1;
            }
            else
            {
                double segX = x1 - x0;
                double segY = y1 - y0;
                double length = Math.Sqrt((segY * segY + segX * segX));
                if (Math.Abs(((dy0 * segX - dx0 * segY) / length)) <= radius)
                {
                    double along = ((y0 - y1) * dy0 - segX * dx0) / (length * length);
                    if (0 <= along && along <= 1)
                    {
                        result = 1;
                    }
                    else
                    {
                        result = 0;
                    }
                }
                else
                {
                    result = 0;
                }
            }
        }
        return result;
    }

    /// <summary>
    /// Reads the next pointer before deleting each brick; null input does nothing, and the return
    /// is always null.
    /// </summary>
    internal static brickT* FreeWallLoop(brickT* loop_wall)
    {
        brickT* wall = loop_wall;
        if (loop_wall != null)
        {
            do
            {
                brickT* freed = wall;
                wall = (brickT*)*(int*)((byte*)wall + 4);
                delete(freed);
            }
            while (wall != loop_wall);
        }
        return null;
    }

    /// <summary>
    /// Deletes the entry array and clears both fields, and deletes the list itself only when flag
    /// bit 1 is set. The same pointer value is returned in either case.
    /// </summary>
    internal static void* DestroyPList(plist_class* list, uint flags)
    {
        delete((void*)*(int*)((byte*)list + 80));
        *(int*)((byte*)list + 80) = 0;
        *(int*)list = 0;
        if ((flags & 1) != 0)
        {
            delete(list);
        }
        return list;
    }
}
