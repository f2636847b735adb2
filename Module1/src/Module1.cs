/*
 * Supplies the interop layer of a mixed managed and native module: P/Invoke declarations for C
 * runtime, C++ library, OLE, registry and kernel calls, plus helpers that reach into native
 * objects at fixed byte offsets. Loading runs from ConstructModule through InitializeModuleParts,
 * the two exit lists and a reference-counted GCHandle. Unloading comes back through
 * OnAppDomainUnload or CleanupAfterFailure, and both paths share domainCount and the startup
 * flags. The rest rebuilds container pieces: checked iterators over pointer, string and variable
 * vectors, a binary tree map with node colors and rotations, a tree of linked peer lists, BSTR and
 * VARIANT wrappers, and registry keys. Pointers are stored as 4-byte ints throughout.
 */
using System;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Runtime.InteropServices;
using System.Security;
using System.Threading;
using StandardLibrary;

internal partial class Module1
{
    /// <summary>
    /// Only the OnAppDomainUnload caller whose Interlocked.Exchange finds 0 runs teardown, and it
    /// leaves this at 1 so later unload events skip it. ClearExitGuard sets it back to 0.
    /// FixedAddressValueType keeps this static at one address for its whole life, so native code
    /// holding its address stays valid.
    /// </summary>
    [FixedAddressValueType]
    internal static int exitGuard;

    [FixedAddressValueType]
    internal static CrtDetails.Progress.State startupProgress;

    [FixedAddressValueType]
    internal static bool startupFlag;

    [FixedAddressValueType]
    internal static CrtDetails.Progress.State domainProgress;

    /// <summary>
    /// Stored as an int with plain writes. InitializeModuleParts sets it to 1 only after every load
    /// stage has returned, and ClearUnloadRegistered sets it back to 0.
    /// </summary>
    [FixedAddressValueType]
    internal static int unloadRegistered;

    [FixedAddressValueType]
    internal static CrtDetails.Progress.State nativeProgress;

    [FixedAddressValueType]
    internal static CrtDetails.Progress.State managedProgress;

    /// <summary>
    /// Holds the slot count of the per-domain exit list. _initatexit_app_domain sets it to 32 to
    /// match the 128-byte block it allocates.
    /// </summary>
    [FixedAddressValueType]
    internal static uint __exit_list_size_app_domain;

    /// <summary>
    /// Begin and end of the per-domain exit list are both stored encoded by _encode_pointer.
    /// RunExitList decodes them, calls the entries from end back to begin, and then writes the
    /// encoded null into both fields so a second run does nothing.
    /// </summary>
    [FixedAddressValueType]
    internal unsafe static delegate*<void>* __onexitbegin_app_domain;

    [FixedAddressValueType]
    internal unsafe static delegate*<void>* __onexitend_app_domain;

    /// <summary>
    /// Raw value of the GCHandle that holds the lock object, stored as a pointer. Null means no
    /// handle exists. SetHandleTarget creates it, FreeManagedHandle frees it and nulls it, and
    /// GetManagedHandle rebuilds the GCHandle from this value.
    /// </summary>
    [FixedAddressValueType]
    internal unsafe static void* managedHandle;

    /// <summary>
    /// Counts AcquireHandle calls not yet matched by ReleaseHandle. For example, _initatexit_m and
    /// _initatexit_app_domain each acquire, giving 2. Running the first exit list releases to 1 and
    /// keeps the handle. Running the second releases to 0, and that release frees it.
    /// </summary>
    [FixedAddressValueType]
    internal static int handleDepth;

    /// <summary>
    /// Like the other declarations here marked Unmanaged and PreserveSig without DllImport, this
    /// names no library. Its target comes from native code in this module rather than from a
    /// separate DLL.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern void* _getFiberPtrId();

    [SuppressUnmanagedCodeSecurity]
    [DllImport("msvcrt140d.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public static extern void _amsg_exit(int code);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern void __security_init_cookie();

    [SuppressUnmanagedCodeSecurity]
    [DllImport("KERNEL32.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public static extern void Sleep(uint milliseconds);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("msvcrt140d.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public static extern void ReportMessage(string message, Exception exception);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("msvcrt140d.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public static extern void ReportMessage(string message);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("msvcrt140d.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public static extern void RunNativeCleanup();

    [SuppressUnmanagedCodeSecurity]
    [DllImport("msvcrt140d.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public static extern void ReportNestedException(Exception innerException, Exception exception);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("msvcrt140d.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public static extern void RegisterUnloadHandler(EventHandler handler);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("msvcrt140d.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public static extern void _cexit();

    [SuppressUnmanagedCodeSecurity]
    [DllImport("msvcrt140d.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public static extern void terminate();

    [SuppressUnmanagedCodeSecurity]
    [DllImport("msvcrt140d.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern void* _encode_pointer(void* pointer);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("msvcrt140d.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern void* _decode_pointer(void* pointer);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("msvcrt140d.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern void* _encoded_null();

    /// <summary>
    /// ThisCall passes self as the hidden object pointer, so these imports call C++ string member
    /// functions directly. The string object they work on is 28 bytes, which is why every string
    /// array in this class steps 28 bytes per element.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    [DllImport("MSVCP140D.dll", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern BasicString* ConstructString(BasicString* self, BasicString* _Right);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("MSVCP140D.dll", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern void DestroyString(BasicString* self);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("MSVCP140D.dll", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern sbyte* StringText(BasicString* self);

    /// <summary>
    /// Allocates raw, unconstructed bytes. Every caller in this class multiplies its element count
    /// by the element size first, for example _Count * 28 for strings. The two-argument overload
    /// further down is the placement form and allocates nothing.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    [DllImport("msvcrt140d.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern void* @new(uint size);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("msvcrt140d.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern void delete(void* pointer);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("msvcrt140d.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern void DeleteArray(void* pointer);

    /// <summary>
    /// Three ConstructException overloads are imported: a copy, one from a text pointer, and a
    /// default one. ThrowLengthError uses the default one and then builds the message string 12
    /// bytes into the object itself.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    [DllImport("mfc140d.dll", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern Native.exception* ConstructException(Native.exception* self, Native.exception* other);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("mfc140d.dll", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern void DestroyException(Native.exception* self);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("msvcrt140d.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern int __FrameUnwindFilter(_EXCEPTION_POINTERS* pointers);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("KERNEL32.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern void* LocalFree(void* memory);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("KERNEL32.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern void DeleteCriticalSection(_RTL_CRITICAL_SECTION* section);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("OLEAUT32.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern uint SysStringByteLen(ushort* text);

    /// <summary>
    /// Takes the exception object and its throw description. ThrowLengthError pins
    /// lengthErrorThrowInfo with fixed for the call so the description cannot move while native
    /// code reads it.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    [DllImport("KERNEL32.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern void _CxxThrowException(void* exceptionObject, _s__ThrowInfo* throwInfo);

    /// <summary>
    /// ThrowIfFailed, the VARIANT constructors and ConstructBstrData call this with a negative
    /// HRESULT to raise it as an error.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern void _com_issue_error(int hr);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("OLEAUT32.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern void VariantInit(tagVARIANT* variant);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("OLEAUT32.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern ushort* SysAllocStringByteLen(sbyte* text, uint length);

    /// <summary>
    /// Returns an HRESULT. CopyVariant and ConstructVariant pass it through ThrowIfFailed, while
    /// SetItemValue returns it to its caller unchanged.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    [DllImport("OLEAUT32.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern int VariantCopy(tagVARIANT* destination, tagVARIANT* source);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("mfc140d.dll", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern sbyte* ExceptionText(Native.exception* self);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("MSVCP140D.dll", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern BasicString* ConstructString(BasicString* self, sbyte* _Ptr);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("KERNEL32.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern void EnterCriticalSection(_RTL_CRITICAL_SECTION* section);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("msvcrt140d.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern int strcmp(sbyte* left, sbyte* right);

    /// <summary>
    /// Called by every checked iterator, bounds check and node validation in this class when a
    /// precondition fails. The callers use no value from it.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    [DllImport("msvcrt140d.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public static extern void _invalid_parameter_noinfo();

    [SuppressUnmanagedCodeSecurity]
    [DllImport("KERNEL32.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern void LeaveCriticalSection(_RTL_CRITICAL_SECTION* section);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("KERNEL32.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern void InitializeCriticalSection(_RTL_CRITICAL_SECTION* section);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern int QueryTkItem(CTKItem* item);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("mfc140d.dll", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern Native.exception* ConstructException(Native.exception* self, sbyte** text);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("mfc140d.dll", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern Native.exception* ConstructException(Native.exception* self);

    /// <summary>
    /// Every caller in this class passes the same byte count as both the destination size and the
    /// copy size. Because it is a move rather than a copy, overlapping source and destination
    /// ranges are handled.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    [DllImport("msvcrt140d.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern int memmove_s(void* _Dst, uint _DstSize, void* _Src, uint _MaxCount);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("MSVCP140D.dll", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern BasicString* AssignString(BasicString* self, sbyte* _Ptr);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("MSVCP140D.dll", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern BasicString* AppendString(BasicString* self, sbyte* _Ptr);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("MSVCP140D.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public static extern int __CxxQueryExceptionSize();

    [SuppressUnmanagedCodeSecurity]
    [DllImport("MSVCP140D.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern int __CxxDetectRethrow(void* exceptionObject);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("OLEAUT32.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern void SysFreeString(ushort* text);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("MSVCP140D.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern void __CxxUnregisterExceptionObject(void* storage, int rethrow);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("MSVCP140D.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern int __CxxExceptionFilter(void* exceptionObject, void* type, int adjectives, void* storage);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern sbyte* WideToAnsi(ushort* text);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern ushort* AnsiToWide(sbyte* text);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("OLEAUT32.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern int VariantChangeType(tagVARIANT* destination, tagVARIANT* source, ushort flags, ushort type);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern int GetTkItemRange(CTKItem* item, double* low, double* high);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern int GetTkItemValue(CTKItem* item, tagVARIANT* value);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("MSVCP140D.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern int __CxxRegisterExceptionObject(void* exceptionObject, void* storage);

    /// <summary>
    /// Returns the decremented value. ReleaseBstrData uses that return value, not a second read of
    /// the field, to decide whether it holds the last reference.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    [DllImport("KERNEL32.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern int InterlockedDecrement(int* target);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("OLEAUT32.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern int VariantClear(tagVARIANT* variant);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("OLEAUT32.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern ushort* SysAllocString(ushort* text);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("MSVCP140D.dll", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern BasicString* ConstructString(BasicString* self);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("MSVCP140D.dll", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern BasicString* AssignString(BasicString* self, BasicString* _Ptr);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("MSVCP140D.dll", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern void TidyString(BasicString* self);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("MSVCP140D.dll", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [return: MarshalAs(UnmanagedType.U1)]
    public unsafe static extern bool IsStringEmpty(BasicString* self);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("MSVCP140D.dll", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern void SwapString(BasicString* self, BasicString* other);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern CTKBrowser* ConstructBrowser(CTKBrowser* browser);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern void DestroyBrowser(CTKBrowser* browser);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern int AddBrowserItem(CTKBrowser* self, sbyte* _Szvar, sbyte* _Szacc, int accessor);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("msvcrt140d.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public static extern int _purecall();

    /// <summary>
    /// SetItemValue calls this to stamp the current time into the item's time-stamp field whenever
    /// a new value is stored.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    [DllImport("OLE32.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern int CoFileTimeNow(_FILETIME* fileTime);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern CTKItem* ConstructTkItem(CTKItem* self);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern void DestroyTkItem(CTKItem* item);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("msvcrt140d.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern int memcmp(void* _Buf1, void* _Buf2, uint _Size);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("MSVCP140D.dll", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern BasicString* AppendString(BasicString* self, BasicString* other);

    /// <summary>
    /// FindNodeByPath builds one path segment with this, from the segment start up to the dot, so
    /// the dot itself is not included in the name.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    [DllImport("MSVCP140D.dll", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern BasicString* ConstructStringRange(BasicString* self, sbyte* _Ptr, sbyte* _Tmp);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("MSVCP140D.dll", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern uint FindInString(BasicString* self, sbyte* text, uint offset);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("MSVCP140D.dll", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern BasicString* AssignStringPart(BasicString* self, BasicString* other, uint off, uint count);

    /// <summary>
    /// Returns 0 on an exact match. FindPeerNode compares the result with 0 to decide whether a
    /// node's name matches.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    [DllImport("MSVCP140D.dll", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern int CompareString(BasicString* self, sbyte* _Ptr);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("msvcrt140d.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern sbyte* strchr(sbyte* _Str, int _Ch);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("msvcrt140d.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern uint strlen(sbyte* _Str);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("MSVCP140D.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern BasicString* ConcatString(BasicString* result, BasicString* left, BasicString* right);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("KERNEL32.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern void OutputDebugStringA(sbyte* text);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern CTKServerCallback* ConstructServerCallback(CTKServerCallback* callback);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern void DestroyServerCallback(CTKServerCallback* callback);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern int ReadItems(CTKServerCallback* self, CTKItem** apItems, uint dwNumItems, int* serverStatus);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern int WriteItems(CTKServerCallback* self, tagVARIANT* pVal, CTKItem** apItems, uint dwNumItems, int* serverStatus);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern void ReleaseItems(CTKServerCallback* self, CTKItem** apItems, uint dwNumItems, uint dwUserSID);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern int QueryAccessPaths(CTKServerCallback* self, sbyte* szBrowsePath, uint* pdwPaths, uint** ppBrowsePaths, ushort*** pppszBrowsePaths, ushort** ppszAccessPath);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern int GetItemProperties(CTKServerCallback* self, sbyte* szPropertyIDs, uint dwNumItems, uint* phClientItems, tagVARIANT* ppPropertyValues, int* serverStatus);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern int LookupItemIds(CTKServerCallback* self, sbyte* szPropertyIDs, uint dwNumItems, uint* phClientItems, ushort** ppszItemIDs, int* serverStatus);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern int WriteItemsVqt(CTKServerCallback* self, tagOPCITEMVQT* values, CTKItem** apItems, uint dwNumItems, int* serverStatus);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern int QueryPropertyDescriptions(CTKServerCallback* self, uint dwCount, sbyte* szPropertyIDs, uint* pdwDescLength);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern void SetAccessPath(CTKServerCallback* self, sbyte* szAccessPath);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern void ServerCallbackBegin(CTKServerCallback* self);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern void ServerCallbackEnd(CTKServerCallback* self);

    /// <summary>
    /// CompareKeys forwards to this, so the map's key order and the lower-bound search both rely on
    /// this strict less-than on strings.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    [DllImport("MSVCP140D.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [return: MarshalAs(UnmanagedType.U1)]
    public unsafe static extern bool StringLess(BasicString* left, BasicString* right);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("MSVCP140D.dll", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern uint StringLength(BasicString* self);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("ADVAPI32.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern int RegCloseKey(HKEY__* key);

    /// <summary>
    /// With a null module handle the call returns the path of the current process's executable.
    /// UpdateRegistry writes that path under LocalServer32.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    [DllImport("KERNEL32.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern uint GetModuleFileNameA(HINSTANCE__* module, sbyte* fileName, uint size);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("KERNEL32.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern int MultiByteToWideChar(uint codePage, uint flags, sbyte* text, int length, ushort* wideText, int wideLength);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("ADVAPI32.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern int RegOpenKeyExA(HKEY__* key, sbyte* subKey, uint options, uint access, HKEY__** result);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern int InitializeServer(CTKServerInterface* self, HINSTANCE__* hInstance, _GUID* guid, sbyte* szSimulatorPath, int simulatorPathLength, byte* szServerName, byte* serverText, uint option);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern void ShutdownServer(CTKServerInterface* self);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern void SetServerCallback(CTKServerInterface* self, CTKServerCallback* callback);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern int SetServerState(CTKServerInterface* self, tagOPCSERVERSTATE state);

    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public unsafe static extern int SetServerText(CTKServerInterface* self, sbyte* text);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("ole32.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern int CLSIDFromString(ushort* text, _GUID* clsid);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("KERNEL32.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern int lstrlenA(sbyte* text);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("MSVCP140D.dll", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern BasicString* ConcatString(BasicString* result, BasicString* left, sbyte* right);

    [SuppressUnmanagedCodeSecurity]
    [DllImport("KERNEL32.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern uint GetFullPathNameA(sbyte* fileName, uint size, sbyte* buffer, sbyte** filePart);

    /// <summary>
    /// Opens the key when it already exists and creates it otherwise. The disposition output
    /// reports which case happened, and SetRegistryText does not read it.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    [DllImport("ADVAPI32.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern int RegCreateKeyExA(HKEY__* key, sbyte* subKey, uint reserved, sbyte* className, uint options, uint access, _SECURITY_ATTRIBUTES* security, HKEY__** result, uint* disposition);

    /// <summary>
    /// Deletes the named key together with all its subkeys. UpdateRegistry relies on that to remove
    /// the whole ProgID and CLSID trees in one call each.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    [DllImport("SHLWAPI.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern int SHDeleteKeyA(HKEY__* key, sbyte* subKey);

    /// <summary>
    /// cbData is a byte count. SetKeyStringValue passes strlen + 1 so the stored text includes its
    /// terminator.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    [DllImport("ADVAPI32.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    public unsafe static extern int RegSetValueExA(HKEY__* hKey, sbyte* lpValueName, uint Reserved, uint dwType, byte* lpData, uint cbData);

    /// <summary>
    /// Returns true while the process is detaching or the native attach state is unknown. A dllmain
    /// reason of uint.MaxValue means it was never recorded, and that counts as detaching. Any
    /// recorded vcclrit reason also counts as detaching. Only a recorded reason of 0 or 1, with no
    /// vcclrit reason, counts as normal operation.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool IsProcessDetaching()
    {
        // This sentinel check comes first, so an unrecorded reason returns true no matter what the
        // vcclrit reason holds.
        if (__native_dllmain_reason == uint.MaxValue)
        {
            return true;
        }
        if (__native_vcclrit_reason != uint.MaxValue)
        {
            return true;
        }
        // Reached only with a recorded dllmain reason and no vcclrit reason. For example, reason 1
        // returns false, while reason 3 returns true.
        return __native_dllmain_reason != 1 && __native_dllmain_reason != 0;
    }

    /// <summary>
    /// The cookie is ignored and 0 is always returned. The KeepAlive call receives a boxed int and
    /// reads no module state.
    /// </summary>
    internal unsafe static int KeepManagedAlive(void* cookie)
    {
        GC.KeepAlive(int.MaxValue);
        return 0;
    }

    /// <summary>
    /// Called by InitializeModuleParts. Trace: the default domain loads first with its flag clear,
    /// so this returns true and native startup runs. A non-default domain that arrives afterwards
    /// finds the startup state no longer uninitialized and gets false, so it skips
    /// InitializeDefaultAppDomain.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool IsInitializationNeeded()
    {
        // The default domain needs setup once per its own flag. Any other domain needs setup only
        // when its flag is clear and native startup has not begun. This keeps native startup from
        // running twice when the second domain arrives.
        return (IsDefaultDomain() && !defaultDomainInitialized) || (IsNonDefaultDomain() && !otherDomainInitialized && __native_startup_state == __enative_startup_state.uninitialized);
    }

    /// <summary>
    /// This and the resets below each return one shared static to its default with a plain write
    /// and no lock, so they must not race with the code that reads the same field.
    /// </summary>
    internal static void ClearUnloadRegistered()
    {
        unloadRegistered = 0;
    }

    internal static void ClearExitGuard()
    {
        exitGuard = 0;
    }

    internal static void ClearStartupFlag()
    {
        startupFlag = false;
    }

    /// <summary>
    /// Returns the field to default(CrtDetails.Progress.State). None of these progress fields is
    /// read elsewhere in this class.
    /// </summary>
    internal static void ResetNativeProgress()
    {
        nativeProgress = default(CrtDetails.Progress.State);
    }

    internal static void ResetDomainProgress()
    {
        domainProgress = default(CrtDetails.Progress.State);
    }

    internal static void ResetManagedProgress()
    {
        managedProgress = default(CrtDetails.Progress.State);
    }

    internal static void ResetStartupProgress()
    {
        startupProgress = default(CrtDetails.Progress.State);
    }

    /// <summary>
    /// The message is set before the core call. If InitializeDefaultDomainCore throws,
    /// ConstructModule then reports this text instead of the generic appdomain message set by
    /// InitializeModuleParts.
    /// </summary>
    internal unsafe static void InitializeDefaultAppDomain(CrtDetails.LanguageSupport* self)
    {
        SetRootText((StringRoot*)self, "The C++ module failed to load while attempting to initialize the default appdomain.\n");
        InitializeDefaultDomainCore();
    }

    /// <summary>
    /// A new EventHandler over OnAppDomainUnload is handed to the native RegisterUnloadHandler. The
    /// message is set first so that a failed registration names this stage.
    /// </summary>
    [DebuggerStepThrough]
    internal unsafe static void RegisterUnloadEvents(CrtDetails.LanguageSupport* self)
    {
        SetRootText((StringRoot*)self, "The C++ module failed to load during registration for the unload events.\n");
        RegisterUnloadHandler(new EventHandler(OnAppDomainUnload));
    }

    /// <summary>
    /// Runs only the per-domain exit list, not the process list. CleanupAfterFailure calls it
    /// whether or not the failing domain was the last one.
    /// </summary>
    internal static void RunAppExitCallback()
    {
        _app_exit_callback();
    }

    /// <summary>
    /// The order matters here. Per-domain exit callbacks run before the CRT is shut down, so they
    /// can still use CRT services. The startup state goes back to uninitialized only after _cexit,
    /// so a later load starts native startup again from scratch.
    /// </summary>
    internal unsafe static int RunExitCallbacks(void* cookie)
    {
        // Runs the process-wide list held in exitListBegin and exitListEnd, newest entry first,
        // and releases one handle count. A list that is already run or was never set up is left
        // alone by RunExitList.
        _exit_callback();
        // Clearing this flag makes IsInitializationNeeded return true for the default domain
        // again, so a later load repeats its setup.
        defaultDomainInitialized = false;
        // _cexit runs only if this module started the CRT, so teardown never runs against a CRT
        // that was never brought up.
        if (crtStarted)
        {
            _cexit();
            __native_startup_state = __enative_startup_state.uninitialized;
            crtStarted = false;
        }
        // Cleared last, whether or not _cexit ran. The result is always 0 and the cookie is not
        // read.
        otherDomainInitialized = false;
        return 0;
    }

    /// <summary>
    /// May be raised more than once, or from more than one thread. The exchange on exitGuard lets
    /// exactly one caller run the teardown.
    /// </summary>
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [PrePrepareMethod]
    internal static void OnAppDomainUnload(object source, EventArgs arguments)
    {
        // Does nothing until unload handling has been marked registered, so an unload during
        // partial startup runs no callbacks.
        if (unloadRegistered != 0)
        {
            // Interlocked.Exchange returns the old value, so only the one thread that sees 0
            // enters. Every later caller sees 1 and returns without touching the exit lists.
            if (Interlocked.Exchange(ref exitGuard, 1) == 0)
            {
                // The decrement is read before the app exit callback runs. The domain that takes
                // the count to zero is the last one, and it alone finalizes the module after its
                // callbacks.
                bool lastDomain = Interlocked.Decrement(ref domainCount) == 0;
                // This domain's own exit list runs even when other domains remain loaded. Only the
                // process-wide teardown waits for the last domain.
                _app_exit_callback();
                if (lastDomain)
                {
                    // FinalizeModule calls RunExitCallbacks with a null cookie, which runs the
                    // process exit list and then _cexit when this module started the CRT.
                    FinalizeModule();
                }
            }
        }
    }

    /// <summary>
    /// Undoes the domain count taken in ConstructModule when startup throws. A second failure
    /// during cleanup is reported together with the first exception instead of replacing it, so the
    /// cause of the failed load is kept.
    /// </summary>
    [DebuggerStepThrough]
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    internal unsafe static void CleanupAfterFailure(CrtDetails.LanguageSupport* self, Exception innerException)
    {
        // Trace with one domain: ConstructModule raised the count to 1, and the decrement gives 0,
        // so both the per-domain list and FinalizeModule run. With two domains the count drops
        // from 2 to 1, and only the per-domain list runs.
        try
        {
            bool lastDomain = Interlocked.Decrement(ref domainCount) == 0;
            RunAppExitCallback();
            if (lastDomain)
            {
                FinalizeModule();
            }
        }
        catch (Exception exception)
        {
            // Passes the original load failure first and the cleanup failure second, so both reach
            // the native report.
            ReportNestedException(innerException, exception);
        }
        catch
        {
            // A catch without a type also catches throws that are not System.Exception. There is
            // no object for them, so null is passed as the cleanup exception.
            ReportNestedException(innerException, null);
        }
    }

    /// <summary>
    /// Loads the module for one domain. The error text is set before each stage, so a failure
    /// reports which stage broke.
    /// </summary>
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [DebuggerStepThrough]
    internal unsafe static void ConstructModule(CrtDetails.LanguageSupport* self)
    {
        // Becomes true only inside the finally block below. Both catch clauses read it to decide
        // whether the domain count has to be undone.
        bool countRaised = false;
        RuntimeHelpers.PrepareConstrainedRegions();
        try
        {
            // The generic message set first. Each later stage overwrites it, so a failure reports
            // the last stage that started.
            SetRootText((StringRoot*)self, "The C++ module failed to load.\n");
            // The increment sits in the finally of an empty try inside a constrained region. The
            // count change and the countRaised that records it then cannot be split by an asynchronous
            // abort, and cleanup decrements only when the increment really happened.
            RuntimeHelpers.PrepareConstrainedRegions();
            try
            {
            }
            finally
            {
                Interlocked.Increment(ref domainCount);
                countRaised = true;
            }
            // Runs every load stage. Any throw from it lands in one of the two catch clauses
            // below.
            InitializeModuleParts(self);
        }
        catch (Exception exception)
        {
            // Cleanup only when the domain count was raised. Otherwise the count would be
            // decremented below what was taken.
            if (countRaised)
            {
                CleanupAfterFailure(self, exception);
            }
            // GetRootText returns the message of the stage that was running when the exception
            // left, so the report names that stage.
            ReportMessage(GetRootText((StringRoot*)self), exception);
        }
        catch
        {
            if (countRaised)
            {
                CleanupAfterFailure(self, null);
            }
            ReportMessage(GetRootText((StringRoot*)self), null);
        }
    }

    internal unsafe static CrtDetails.LanguageSupport* ConstructLanguageSupport(CrtDetails.LanguageSupport* self)
    {
        // The language-support object is laid out as a string root, so its first field holds the
        // handle that carries the current error text.
        AllocateRoot((StringRoot*)self);
        return self;
    }

    /// <summary>
    /// Frees the handle and zeroes the root's first field. SetRootText and GetRootText then have no
    /// handle to read, so this must follow the last use of the message.
    /// </summary>
    internal unsafe static void DestroyLanguageSupport(CrtDetails.LanguageSupport* self)
    {
        FreeRoot((StringRoot*)self);
    }

    /// <summary>
    /// Allocates an empty GCHandle and stores its value in the first 4 bytes of the root.
    /// SetRootText and GetRootText read that value back, so the handle must exist before either is
    /// called.
    /// </summary>
    [DebuggerStepThrough]
    internal unsafe static StringRoot* AllocateRoot(StringRoot* self)
    {
        // The handle starts with a null target. Its value goes into the root's first 4 bytes,
        // where FreeRoot, SetRootText and GetRootText read it back.
        System.IntPtr a = System.Runtime.InteropServices.GCHandle.ToIntPtr(System.Runtime.InteropServices.GCHandle.Alloc((object)null));
        *(int*)self = (int)a.ToPointer();
        return self;
    }

    [DebuggerStepThrough]
    internal unsafe static void FreeRoot(StringRoot* self)
    {
        System.IntPtr intPtr = new System.IntPtr((void*)(*(int*)self));
        System.Runtime.InteropServices.GCHandle gCHandle = System.Runtime.InteropServices.GCHandle.FromIntPtr(intPtr);
        // After Free the handle value is no longer valid. The next line zeroes the stored copy so
        // no stale handle value remains.
        gCHandle.Free();
        *(int*)self = 0;
    }

    [DebuggerStepThrough]
    internal unsafe static StringRoot* SetRootText(StringRoot* self, string t)
    {
        System.IntPtr intPtr = new System.IntPtr((void*)(*(int*)self));
        System.Runtime.InteropServices.GCHandle gCHandle = System.Runtime.InteropServices.GCHandle.FromIntPtr(intPtr);
        // Replacing the target keeps the same handle. Each stage's message overwrites the previous
        // one, and only the latest is reported on failure.
        gCHandle.Target = t;
        return self;
    }

    internal unsafe static string GetRootText(StringRoot* self)
    {
        System.IntPtr intPtr = new System.IntPtr((void*)(*(int*)self));
        // Only SetRootText writes this target, and it always stores a string, so the cast below
        // sees a string or null.
        System.Runtime.InteropServices.GCHandle gCHandle = System.Runtime.InteropServices.GCHandle.FromIntPtr(intPtr);
        return (string)gCHandle.Target;
    }

    [DebuggerStepThrough]
    internal unsafe static System.ValueType GetManagedHandle()
    {
        // A null managedHandle means no handle has been made yet, and callers get null rather than
        // a handle built from zero.
        if (managedHandle != null)
        {
            // The GCHandle is boxed as ValueType so that null can mean "no handle".
            // GetHandleTarget unboxes it and reads Target.
            System.IntPtr valRef = new System.IntPtr(managedHandle);
            return (System.ValueType)System.Runtime.InteropServices.GCHandle.FromIntPtr(valRef);
        }
        return null;
    }

    [DebuggerStepThrough]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool HasManagedHandle()
    {
        // True only when a handle exists and its target is not null. A handle whose target is null
        // counts as absent, and EnsureManagedHandle then replaces it.
        return GetHandleTarget() != null;
    }

    /// <summary>
    /// Reference-counted setup of the lock object. The first caller creates it and resets the
    /// depth. Every caller, the first included, raises the depth by one, so each AcquireHandle
    /// needs a matching ReleaseHandle.
    /// </summary>
    [DebuggerStepThrough]
    internal unsafe static void EnsureManagedHandle()
    {
        if (!HasManagedHandle())
        {
            object tmpSynchLock = new object();
            // Cleared before SetHandleTarget so the new lock object is stored in a fresh handle
            // rather than into a stale one.
            managedHandle = null;
            SetHandleTarget(tmpSynchLock);
            // Reset to 0 just before the increment below, so the caller that creates the handle
            // ends up holding exactly one count, not one on top of an old depth.
            handleDepth = 0;
        }
        handleDepth++;
    }

    /// <summary>
    /// Enters the monitor of the lock object and returns true. With no handle it returns false
    /// without locking, so the caller must call ExitHandleLock only after a true result.
    /// </summary>
    [DebuggerStepThrough]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool TryEnterHandleLock()
    {
        bool result = default(bool);
        if (HasManagedHandle())
        {
            Monitor.Enter(GetHandleTarget());
            result = true;
        }
        return result;
    }

    [DebuggerStepThrough]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool ExitHandleLock()
    {
        // Monitor.Exit throws SynchronizationLockException when the calling thread does not hold
        // the lock, so this pairs only with a successful TryEnterHandleLock on the same thread.
        bool result = default(bool);
        if (HasManagedHandle())
        {
            Monitor.Exit(GetHandleTarget());
            result = true;
        }
        return result;
    }

    [DebuggerStepThrough]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool AcquireHandle()
    {
        // The depth is raised here before the check below. A caller that sees true must later call
        // ReleaseHandle exactly once.
        EnsureManagedHandle();
        return HasManagedHandle();
    }

    [DebuggerStepThrough]
    internal static void ReleaseHandle()
    {
        // Trace: a depth of 2 drops to 1 and the handle stays. The next call drops it to 0, and
        // the handle is freed and managedHandle set to null.
        handleDepth--;
        if (handleDepth == 0)
        {
            FreeManagedHandle();
        }
    }

    /// <summary>
    /// Sets up the process exit list. 128 bytes hold 32 four-byte slots, which is why the size is
    /// set to 32. Begin and end start equal, so the list starts empty. The begin pointer is stored
    /// encoded, so readers must decode it before use.
    /// </summary>
    [DebuggerStepThrough]
    internal unsafe static int _initatexit_m()
    {
        int result = 0;
        if (AcquireHandle())
        {
            // 128 bytes of unmanaged memory from AllocHGlobal. RunExitList frees this block with
            // FreeHGlobal after calling its entries.
            System.IntPtr intPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(128);
            // Only the encoded pointer is stored. RunExitList must call _decode_pointer on it
            // before the memory can be used.
            exitListBegin = (delegate*<void>*)_encode_pointer(intPtr.ToPointer());
            // The end holds the same encoded value as the begin, so decoding both gives equal
            // pointers and RunExitList's loop calls nothing on an empty list.
            exitListEnd = exitListBegin;
            exitListSize = 32u;
            // Success is reported only after the list is set up. Without a handle the list fields
            // stay as they were and 0 is returned.
            result = 1;
        }
        return result;
    }

    /// <summary>
    /// Same layout as the process list: 128 bytes, 32 slots, empty at start. Unlike _initatexit_m
    /// it reports success even when the handle could not be acquired.
    /// </summary>
    [DebuggerStepThrough]
    internal unsafe static int _initatexit_app_domain()
    {
        if (AcquireHandle())
        {
            System.IntPtr intPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(128);
            __onexitbegin_app_domain = (delegate*<void>*)_encode_pointer(intPtr.ToPointer());
            __onexitend_app_domain = __onexitbegin_app_domain;
            __exit_list_size_app_domain = 32u;
        }
        return 1;
    }

    internal unsafe static sbyte* LogicErrorText(Native.logic_error* self)
    {
        // The message text of a logic_error is the string stored 12 bytes into the object.
        sbyte* result = StringText((BasicString*)((nint)self + 12));
        return result;
    }

    [DebuggerStepThrough]
    internal static ModuleHandle GetThisModuleHandle()
    {
        // Resolves to the module that contains CrtDetails.ThisModule. ResolveFunctionPointer
        // resolves its tokens against this module.
        return typeof(CrtDetails.ThisModule).Module.ModuleHandle;
    }

    [DebuggerStepThrough]
    internal unsafe static delegate*<void*> ResolveFunctionPointer(delegate*<void*> methodToken)
    {
        ModuleHandle moduleHandle = GetThisModuleHandle();
        // The function pointer value is used as a metadata token and resolved against this module.
        // It must therefore come from this module's own methods.
        RuntimeMethodHandle runtimeMethodHandle = moduleHandle.ResolveMethodHandle((int)(long)methodToken);
        // GetFunctionPointer returns a callable entry point for the resolved method, and it is
        // returned as an unmanaged function pointer.
        System.IntPtr functionPointer = runtimeMethodHandle.GetFunctionPointer();
        return (delegate*<void*>)functionPointer.ToPointer();
    }

    /// <summary>
    /// Any negative HRESULT is a failure and is raised as a COM error. Zero and positive success
    /// codes pass through silently.
    /// </summary>
    internal static void ThrowIfFailed(int hr)
    {
        // Trace: hr 0 and hr 1 pass with nothing raised. E_INVALIDARG is negative, so it is raised
        // through _com_issue_error.
        if (hr < 0)
        {
            _com_issue_error(hr);
        }
    }

    /// <summary>
    /// Always returns 0. After DeleteCriticalSection the section must not be entered again until it
    /// is initialized anew.
    /// </summary>
    internal unsafe static int TermCriticalSection(ATL.CComCriticalSection* self)
    {
        DeleteCriticalSection((_RTL_CRITICAL_SECTION*)self);
        int result = 0;
        return result;
    }

    internal unsafe static ATL.CAtlReleaseManagedClassFactories* ConstructReleaseFactories(ATL.CAtlReleaseManagedClassFactories* self)
    {
        return self;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool GetServerFlag(COPCServer* self)
    {
        // The flag is the byte at offset 892 of the server object. Any nonzero byte reads as true.
        bool result = *(byte*)((nint)self + 892) != 0;
        return result;
    }

    /// <summary>
    /// The simulator pointer is kept as a 4-byte value at offset 12, and GetSimulator reads the
    /// same slot back.
    /// </summary>
    internal unsafe static void SetSimulator(COPCServer* self, APIDymosim* pSimulator)
    {
        *(int*)((nint)self + 12) = (int)pSimulator;
    }

    /// <summary>
    /// Reads back the 4-byte value that SetSimulator wrote. A slot that was never written as
    /// anything but zero gives null.
    /// </summary>
    internal unsafe static APIDymosim* GetSimulator(COPCServer* self)
    {
        APIDymosim* result = (APIDymosim*)(*(int*)((nint)self + 12));
        return result;
    }

    internal unsafe static CAPIOPCServer* CopyApiServer(CAPIOPCServer* self, CAPIOPCServer* other)
    {
        CAPIOPCServer* result = self;
        return result;
    }

    /// <summary>
    /// Placement form: returns the address it was given and allocates nothing, so the caller owns
    /// that storage.
    /// </summary>
    internal unsafe static void* @new(uint size, void* _Where)
    {
        void* result = _Where;
        return result;
    }

    internal unsafe static void delete(void* pointer, void* place)
    {
    }

    /// <summary>
    /// The aux container holds only the container pointer in its first 4 bytes.
    /// </summary>
    internal unsafe static Native._Aux_cont* ConstructAuxContainer(Native._Aux_cont* self, Native._Container_base_aux* _Pcont)
    {
        *(int*)self = (int)_Pcont;
        return self;
    }

    /// <summary>
    /// An iterator reaches its container through two loads: its own first field holds the aux
    /// object, which AdoptContainer copied from the container, and the aux object's first field
    /// holds the container. GetContainer performs both loads.
    /// </summary>
    internal unsafe static Native._Container_base_aux* GetAuxContainer(Native._Aux_cont* self)
    {
        Native._Container_base_aux* result = (Native._Container_base_aux*)(*(int*)self);
        return result;
    }

    /// <summary>
    /// The container base holds no state of its own, so construction and destruction here do
    /// nothing.
    /// </summary>
    internal unsafe static Native._Container_base_aux* ConstructContainerBase(Native._Container_base_aux* self)
    {
        return self;
    }

    internal unsafe static void DestroyContainerBase(Native._Container_base_aux* self)
    {
    }

    /// <summary>
    /// A null owner marks the iterator as not tied to any container. The checked operations reject
    /// such an iterator.
    /// </summary>
    internal unsafe static Native._Iterator_base_aux* ConstructIteratorBase(Native._Iterator_base_aux* self)
    {
        *(int*)self = 0;
        return self;
    }

    /// <summary>
    /// The iterator takes the owner recorded in the container's first field, not the container's
    /// own address. SameContainer compares these values.
    /// </summary>
    internal unsafe static void AdoptContainer(Native._Iterator_base_aux* self, Native._Container_base_aux* _Pcont)
    {
        *(int*)self = *(int*)_Pcont;
    }

    /// <summary>
    /// Compares the stored aux pointers. Two unowned iterators both hold 0 and compare as the same,
    /// which is why callers test HasContainer first.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool SameContainer(Native._Iterator_base_aux* self, Native._Iterator_base_aux* _Other)
    {
        bool result = *(int*)self == *(int*)_Other;
        return result;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool HasContainer(Native._Iterator_base_aux* self)
    {
        bool result = *(int*)self != 0;
        return result;
    }

    /// <summary>
    /// The section pointer is saved in the lock before entering it. LeaveLock leaves the saved
    /// section, so the lock must not be copied or reused between the two calls.
    /// </summary>
    internal unsafe static CCache.CLock* EnterLock(CCache.CLock* self, _RTL_CRITICAL_SECTION* cs)
    {
        *(int*)self = (int)cs;
        // Blocks until this thread owns the section. The lock object then keeps the section
        // pointer for LeaveLock.
        EnterCriticalSection((_RTL_CRITICAL_SECTION*)(*(int*)self));
        return self;
    }

    internal unsafe static void LeaveLock(CCache.CLock* self)
    {
        LeaveCriticalSection((_RTL_CRITICAL_SECTION*)(*(int*)self));
    }

    /// <summary>
    /// Item vector layout, shared by the other vectors here: offset 12 holds the first element, 16
    /// the end of the used range, and 20 the end of the storage. Elements are 4-byte pointers.
    /// </summary>
    internal unsafe static Native.ItemIterator* ItemsBegin(Native.ItemVector* self, Native.ItemIterator* iterator)
    {
        // For an empty vector first equals last, so begin equals end. An all-zero vector passes
        // the range check in ConstructItemConstIterator with a null pointer, because 0 is neither
        // above 0 nor below it.
        ConstructItemIterator(iterator, (CItem**)(*(int*)((nint)self + 12)), (Native._Container_base_aux*)self);
        Native.ItemIterator* result = iterator;
        return result;
    }

    internal unsafe static Native.ItemIterator* ItemsEnd(Native.ItemVector* self, Native.ItemIterator* iterator)
    {
        ConstructItemIterator(iterator, (CItem**)(*(int*)((nint)self + 16)), (Native._Container_base_aux*)self);
        Native.ItemIterator* result = iterator;
        return result;
    }

    internal unsafe static uint ItemCount(Native.ItemVector* self)
    {
        // The byte distance is shifted by two because each slot is 4 bytes. For example, 12 bytes
        // between first and last gives 3 items.
        uint result = (uint)((*(int*)((nint)self + 16) - *(int*)((nint)self + 12)) >> 2);
        return result;
    }

    /// <summary>
    /// Does nothing on an empty vector. Otherwise it destroys only the last slot and moves the end
    /// back 4 bytes, and the storage is kept.
    /// </summary>
    internal unsafe static void PopBackItem(Native.ItemVector* self)
    {
        // The destroy step on pointer slots does nothing, so the CItem the popped slot pointed to
        // is neither destroyed nor freed here.
        if (!ItemsEmpty(self))
        {
            DestroyItemRange(self, (CItem**)(*(int*)((nint)self + 16) - 4), (CItem**)(*(int*)((nint)self + 16)));
            *(int*)((nint)self + 16) = *(int*)((nint)self + 16) - 4;
        }
    }

    internal unsafe static CItem** DerefItemIterator(Native.ItemIterator* self)
    {
        CItem** result = DerefItemConstIterator((Native.ItemConstIterator*)self);
        return result;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool ItemIteratorsDiffer(Native.ItemConstIterator* self, Native.ItemConstIterator* _Right)
    {
        bool result = !ItemIteratorsEqual(self, _Right);
        return result;
    }

    /// <summary>
    /// Frees only the aux object through the base chain. The element storage must already be
    /// released, for example by TidyItems.
    /// </summary>
    internal unsafe static void DestroyItemHolder(Native.ItemHolder* self)
    {
        DestroyItemHolderBase((Native.ItemHolderBase*)self);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool ItemsEmpty(Native.ItemVector* self)
    {
        // Goes through ItemCount, so an all-zero vector, where first and last are both 0, counts
        // as empty.
        bool result = ItemCount(self) == 0;
        return result;
    }

    /// <summary>
    /// All three pointers are cleared first, so the vector is valid and empty even when no storage
    /// is taken. A capacity of zero returns false and allocates nothing. A capacity above the
    /// allocator maximum raises the too-long error. Otherwise first and last start together and the
    /// storage end is first plus capacity times 4.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool AllocateItems(Native.ItemVector* self, uint _Capacity)
    {
        *(int*)((nint)self + 12) = 0;
        *(int*)((nint)self + 16) = 0;
        *(int*)((nint)self + 20) = 0;
        bool result;
        // Trace with capacity 3: storage p is allocated for 12 bytes, first and last are both p,
        // and the storage end is p + 12.
        if (_Capacity == 0)
        {
            result = false;
        }
        else
        {
            if (ItemMaxSize(self) < _Capacity)
            {
                ThrowItemsTooLong();
            }
            else
            {
                *(int*)((nint)self + 12) = (int)AllocateItemStorage((Native.ItemAllocator*)((nint)self + 8), _Capacity);
                *(int*)((nint)self + 16) = *(int*)((nint)self + 12);
                *(int*)((nint)self + 20) = *(int*)((nint)self + 12) + (int)_Capacity * 4;
            }
            result = true;
        }
        return result;
    }

    internal unsafe static void DestroyItemRange(Native.ItemVector* self, CItem** _First, CItem** _Last)
    {
        // The scalar tag from ItemPointerCategory selects the DestroyItems overload that does
        // nothing for raw pointers.
        DestroyItems(_First, _Last, (Native.ItemAllocator*)((nint)self + 8), ItemPointerCategory(&_First, &_Last));
    }

    /// <summary>
    /// Destroys the used range and frees the storage only if storage exists. The pointers are
    /// always reset, so calling this twice is harmless.
    /// </summary>
    internal unsafe static void TidyItems(Native.ItemVector* self)
    {
        // Trace: with first at p and the storage end at p + 40, a count of 10 is passed.
        // DeallocateItems ignores the count and deletes p.
        if (*(int*)((nint)self + 12) != 0)
        {
            DestroyItemRange(self, (CItem**)(*(int*)((nint)self + 12)), (CItem**)(*(int*)((nint)self + 16)));
            DeallocateItems((Native.ItemAllocator*)((nint)self + 8), (CItem**)(*(int*)((nint)self + 12)), (uint)((*(int*)((nint)self + 20) - *(int*)((nint)self + 12)) >> 2));
        }
        *(int*)((nint)self + 12) = 0;
        *(int*)((nint)self + 16) = 0;
        *(int*)((nint)self + 20) = 0;
    }

    /// <summary>
    /// The allocators carry no state. Constructing one, or copying one, only returns self.
    /// </summary>
    internal unsafe static Native.ItemAllocator* ConstructItemAllocator(Native.ItemAllocator* self)
    {
        return self;
    }

    [SpecialName]
    internal unsafe static Native.ItemAllocator* ConstructItemAllocator(Native.ItemAllocator* self, Native.ItemAllocator* other)
    {
        return self;
    }

    internal unsafe static Native.ItemIterator* ConstructItemIterator(Native.ItemIterator* self, CItem** _Ptr, Native._Container_base_aux* _Pvector)
    {
        ConstructItemConstIterator((Native.ItemConstIterator*)self, _Ptr, _Pvector);
        return self;
    }

    internal unsafe static Native.ItemIterator* IncrementItemIterator(Native.ItemIterator* self)
    {
        IncrementItemConstIterator((Native.ItemConstIterator*)self);
        Native.ItemIterator* result = self;
        return result;
    }

    /// <summary>
    /// Raises an invalid-parameter report for an iterator with no container, or for one at or past
    /// the end. The end position may be held but not dereferenced.
    /// </summary>
    internal unsafe static CItem** DerefItemConstIterator(Native.ItemConstIterator* self)
    {
        if (!HasContainer((Native._Iterator_base_aux*)self))
        {
            _invalid_parameter_noinfo();
        }
        // Unsigned comparison of 4-byte addresses against the container's last pointer at offset
        // 16.
        if ((uint)(*(int*)((nint)self + 4)) >= (uint)(*(int*)((nint)GetContainer((Native._Iterator_base_aux*)self) + 16)))
        {
            _invalid_parameter_noinfo();
        }
        CItem** result = (CItem**)(*(int*)((nint)self + 4));
        return result;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool ItemIteratorsEqual(Native.ItemConstIterator* self, Native.ItemConstIterator* _Right)
    {
        // Iterators from different vectors, or unowned ones, are reported before their positions
        // are compared.
        if (!HasContainer((Native._Iterator_base_aux*)self) || !SameContainer((Native._Iterator_base_aux*)self, (Native._Iterator_base_aux*)_Right))
        {
            _invalid_parameter_noinfo();
        }
        bool result = *(int*)((nint)self + 4) == *(int*)((nint)_Right + 4);
        return result;
    }

    internal unsafe static uint ItemMaxSize(Native.ItemVector* self)
    {
        uint result = ItemAllocatorMaxSize((Native.ItemAllocator*)((nint)self + 8));
        return result;
    }

    internal unsafe static void DeallocateItems(Native.ItemAllocator* self, CItem** _Ptr, uint count)
    {
        // The count is not used. delete matches the single @new block that AllocateItemBlock made.
        delete((void*)_Ptr);
    }

    internal unsafe static CItem** AllocateItemStorage(Native.ItemAllocator* self, uint _Count)
    {
        // The hint 0 is ignored by AllocateItemBlock, which allocates _Count * 4 bytes.
        CItem** result = AllocateItemBlock(_Count, 0);
        return result;
    }

    internal unsafe static void DeallocateAux(Native.AuxAllocator* self, Native._Aux_cont* _Ptr, uint count)
    {
        delete((void*)_Ptr);
    }

    internal unsafe static Native.ItemIterator* RetreatItemIterator(Native.ItemIterator* self, int _Off)
    {
        // Negates the offset and advances, so retreating by 2 moves 8 bytes back, and the same
        // range checks apply.
        Native.ItemIterator* result = AdvanceItemIterator(self, -_Off);
        return result;
    }

    /// <summary>
    /// The pointer must lie in the closed range from first (offset 12) to last (offset 16). The end
    /// itself is allowed; anything outside it, or a null vector, is reported.
    /// </summary>
    internal unsafe static Native.ItemConstIterator* ConstructItemConstIterator(Native.ItemConstIterator* self, CItem** _Ptr, Native._Container_base_aux* _Pvector)
    {
        ConstructItemIteratorBase((Native.ItemIteratorBase*)self);
        if (_Pvector == null || (uint)(*(int*)((nint)_Pvector + 12)) > (nuint)_Ptr || (nuint)_Ptr > (uint)(*(int*)((nint)_Pvector + 16)))
        {
            _invalid_parameter_noinfo();
        }
        // Trace with first at p and last at p + 8: a pointer of p + 8 (the end) is accepted, while
        // p + 12 or p - 4 is reported before the owner is set.
        AdoptContainer((Native._Iterator_base_aux*)self, _Pvector);
        *(int*)((nint)self + 4) = (int)_Ptr;
        return self;
    }

    internal unsafe static Native.ItemConstIterator* IncrementItemConstIterator(Native.ItemConstIterator* self)
    {
        if (!HasContainer((Native._Iterator_base_aux*)self))
        {
            _invalid_parameter_noinfo();
        }
        // Stepping past the end is reported. From end minus one, the step lands exactly on the
        // end, which is allowed.
        if ((uint)(*(int*)((nint)self + 4)) >= (uint)(*(int*)((nint)GetContainer((Native._Iterator_base_aux*)self) + 16)))
        {
            _invalid_parameter_noinfo();
        }
        *(int*)((nint)self + 4) = *(int*)((nint)self + 4) + 4;
        Native.ItemConstIterator* result = self;
        return result;
    }

    internal unsafe static Native.ItemIteratorBase* ConstructItemIteratorBase(Native.ItemIteratorBase* self)
    {
        // The construction chain ends in ConstructIteratorBase, which leaves the iterator unowned
        // until AdoptContainer sets its owner.
        ConstructItemIteratorCore((Native.ItemIteratorCore*)self);
        return self;
    }

    internal unsafe static Native.ItemIteratorCore* ConstructItemIteratorCore(Native.ItemIteratorCore* self)
    {
        ConstructIteratorBase((Native._Iterator_base_aux*)self);
        return self;
    }

    internal unsafe static uint ItemAllocatorMaxSize(Native.ItemAllocator* self)
    {
        // 1073741823 is 2^30 - 1, so a count this high times the 4-byte slot size still fits in 32
        // bits: 1073741823 * 4 = 4294967292. The zero guard keeps the result at least 1.
        uint count = 1073741823;
        return (0 < count) ? count : 1;
    }

    internal unsafe static Native._Aux_cont* AllocateAux(Native.AuxAllocator* self, uint _Count)
    {
        // AllocateAuxBlock allocates _Count * 4 bytes, enough for one container pointer per aux
        // object.
        Native._Aux_cont* result = AllocateAuxBlock(_Count, 0);
        return result;
    }

    internal unsafe static Native.ItemIterator* AdvanceItemIterator(Native.ItemIterator* self, int _Off)
    {
        AdvanceItemConstIterator((Native.ItemConstIterator*)self, _Off);
        Native.ItemIterator* result = self;
        return result;
    }

    internal unsafe static Native.ItemConstIterator* AdvanceItemConstIterator(Native.ItemConstIterator* self, int _Off)
    {
        if (!HasContainer((Native._Iterator_base_aux*)self))
        {
            _invalid_parameter_noinfo();
        }
        // The target must stay within first and last, counting in 4-byte steps. For example, from
        // first, an offset of -1 is reported, and so is an offset one past the count.
        if ((uint)(*(int*)((nint)self + 4) + _Off * 4) > (uint)(*(int*)((nint)GetContainer((Native._Iterator_base_aux*)self) + 16)) || (uint)(*(int*)((nint)self + 4) + _Off * 4) < (uint)(*(int*)((nint)GetContainer((Native._Iterator_base_aux*)self) + 12)))
        {
            _invalid_parameter_noinfo();
        }
        *(int*)((nint)self + 4) = *(int*)((nint)self + 4) + _Off * 4;
        Native.ItemConstIterator* result = self;
        return result;
    }

    /// <summary>
    /// The allocators are stateless, so converting between their types only returns self.
    /// </summary>
    internal unsafe static Native.AuxAllocator* ConvertItemAllocator(Native.AuxAllocator* self, Native.ItemAllocator* other)
    {
        return self;
    }

    internal unsafe static CItem** UncheckedItemPointer(CItem*** _It)
    {
        CItem** result = UncheckedItemPointer(_It, default(Native._Unchanged_checked_iterator_base_type_tag));
        return result;
    }

    internal unsafe static Native.random_access_iterator_tag* ItemIteratorCategory(Native.random_access_iterator_tag* self, CItem*** first, CItem*** last)
    {
        Native.random_access_iterator_tag* result = self;
        return result;
    }

    /// <summary>
    /// A scalar tag marks the elements as raw pointers. It selects the DestroyItems overload that
    /// does no per-element work.
    /// </summary>
    internal unsafe static Native._Scalar_ptr_iterator_tag ItemPointerCategory(CItem*** first, CItem*** last)
    {
        return default(Native._Scalar_ptr_iterator_tag);
    }

    /// <summary>
    /// The byte count is computed once and handed to memmove_s, which copies correctly even when
    /// source and destination overlap. The result is dest plus count in every case, so an empty
    /// range returns dest unchanged.
    /// </summary>
    internal unsafe static CItem** CopyItemsForward(CItem** _First, CItem** _Last, CItem** _Dest, Native.random_access_iterator_tag iteratorTag, Native._Scalar_ptr_iterator_tag pointerTag, Native._Range_checked_iterator_tag checkedTag)
    {
        // Trace: 12 bytes between _First and _Last shifted by two gives 3 items, so 12 bytes are
        // moved and the result is _Dest + 12.
        int count = (int)((nint)_Last - (nint)_First >> 2);
        CItem** result;
        CItem** destEnd = (CItem**)((nint)_Dest + count * 4);
        if (count > 0)
        {
            memmove_s((void*)_Dest, (uint)(count * 4), (void*)_First, (uint)(count * 4));
            result = destEnd;
        }
        else
        {
            result = destEnd;
        }
        return result;
    }

    /// <summary>
    /// Slots hold raw pointers, so destroying them does nothing. The items themselves are not freed
    /// here.
    /// </summary>
    internal unsafe static void DestroyItems(CItem** _First, CItem** _Last, Native.ItemAllocator* _Al, Native._Scalar_ptr_iterator_tag pointerTag)
    {
    }

    internal unsafe static CItem** UncheckedItemPointer(CItem*** _It, Native._Unchanged_checked_iterator_base_type_tag checkedTag)
    {
        // Reads the pointer stored in the slot, bypassing all iterator checks.
        CItem** result = (CItem**)(*(int*)_It);
        return result;
    }

    internal unsafe static void DestroyBstr(_bstr_t* self)
    {
        // Drops one reference on the shared data. The data itself is freed only when this was the
        // last holder.
        ReleaseBstr(self);
    }

    internal unsafe static ushort* GetWideString(_bstr_t* self)
    {
        ushort* result;
        // A _bstr_t holds a pointer to shared data. When that pointer is null, the wide text is
        // null rather than an empty string.
        if (*(int*)self != 0)
        {
            result = (ushort*)(*(int*)BstrDataPointer((_bstr_t.Data_t*)(*(int*)self)));
        }
        else
        {
            result = null;
        }
        return result;
    }

    /// <summary>
    /// Same body as GetWideString. A _bstr_t without data gives null here too.
    /// </summary>
    internal unsafe static ushort* GetWideStringRef(_bstr_t* self)
    {
        ushort* result;
        if (*(int*)self != 0)
        {
            result = (ushort*)(*(int*)BstrDataPointer((_bstr_t.Data_t*)(*(int*)self)));
        }
        else
        {
            result = null;
        }
        return result;
    }

    internal unsafe static void ReleaseBstr(_bstr_t* self)
    {
        // Clears this holder's pointer after releasing, so a second call finds 0 and does nothing.
        // Other holders of the same data keep their references.
        if (*(int*)self != 0)
        {
            ReleaseBstrData((_bstr_t.Data_t*)(*(int*)self));
            *(int*)self = 0;
        }
    }

    /// <summary>
    /// Data layout: offset 0 holds the wide string, offset 4 a cached narrow copy that starts
    /// empty, and offset 8 the reference count, which starts at 1 for the creating owner.
    /// </summary>
    internal unsafe static _bstr_t.Data_t* ConstructBstrData(_bstr_t.Data_t* self, sbyte* s)
    {
        *(int*)((nint)self + 4) = 0;
        *(int*)((nint)self + 8) = 1;
        *(int*)self = (int)AnsiToWide(s);
        return self;
    }

    internal unsafe static _bstr_t.Data_t* ConstructBstrData(_bstr_t.Data_t* self, ushort* s)
    {
        *(int*)((nint)self + 4) = 0;
        *(int*)((nint)self + 8) = 1;
        *(int*)self = (int)SysAllocString(s);
        // A null source legitimately yields a null string. Only a null result from a non-null
        // source is raised as an error.
        if (*(int*)self == 0 && s != null)
        {
            _com_issue_error(-2147024882);
        }
        _bstr_t.Data_t* result = self;
        return result;
    }

    /// <summary>
    /// The count drops atomically so shared owners on other threads stay consistent. The data is
    /// destroyed and freed only by the release that reaches zero, and the new count is returned
    /// either way.
    /// </summary>
    internal unsafe static uint ReleaseBstrData(_bstr_t.Data_t* self)
    {
        uint refCount = (uint)InterlockedDecrement((int*)((nint)self + 8));
        uint result;
        if (refCount == 0)
        {
            if (self != null)
            {
                DestroyBstrData(self, 1u);
            }
            result = refCount;
        }
        else
        {
            result = refCount;
        }
        return result;
    }

    /// <summary>
    /// Bit 1 of flags chooses whether the memory is freed as well. Zero only destroys the contents
    /// in place.
    /// </summary>
    internal unsafe static void* DestroyBstrData(_bstr_t.Data_t* self, uint flags)
    {
        DestroyBstrDataBody(self);
        if ((flags & 1) != 0)
        {
            delete((void*)self);
        }
        // Self is returned even when flag bit 1 freed it, so the caller must not read through the
        // result in that case.
        void* result = (void*)self;
        return result;
    }

    /// <summary>
    /// Returns the address of the data's first slot. Callers load the wide string pointer through
    /// it.
    /// </summary>
    internal unsafe static ushort** BstrDataPointer(_bstr_t.Data_t* self)
    {
        ushort** result = (ushort**)self;
        return result;
    }

    /// <summary>
    /// The narrow copy is made on first request and cached at offset 4. Later calls return the same
    /// buffer, which FreeBstrData deletes.
    /// </summary>
    internal unsafe static sbyte* BstrDataAnsi(_bstr_t.Data_t* self)
    {
        if (*(int*)((nint)self + 4) == 0)
        {
            *(int*)((nint)self + 4) = (int)WideToAnsi((ushort*)(*(int*)self));
        }
        sbyte* result = (sbyte*)(*(int*)((nint)self + 4));
        return result;
    }

    internal unsafe static void* AllocateBstrData(uint sz)
    {
        // Raw storage from @new. A ConstructBstrData overload must run on it before any other use.
        void* result = @new(sz);
        return result;
    }

    internal unsafe static void DestroyBstrDataBody(_bstr_t.Data_t* self)
    {
        FreeBstrData(self);
    }

    /// <summary>
    /// Frees each part only if it was made, so a string that never produced its narrow copy frees
    /// just the wide string.
    /// </summary>
    internal unsafe static void FreeBstrData(_bstr_t.Data_t* self)
    {
        if (*(int*)self != 0)
        {
            SysFreeString((ushort*)(*(int*)self));
        }
        if (*(int*)((nint)self + 4) != 0)
        {
            delete((void*)(*(int*)((nint)self + 4)));
        }
    }

    internal unsafe static _variant_t* ConstructVariant(_variant_t* self)
    {
        // VariantInit leaves the variant empty, with no value to free.
        VariantInit((tagVARIANT*)self);
        return self;
    }

    internal unsafe static _variant_t* ConstructVariant(_variant_t* self, tagVARIANT* pSrc)
    {
        // A null source is raised as an error before anything is written, so the target variant is
        // left untouched.
        if (pSrc == null)
        {
            _com_issue_error(-2147467261);
        }
        else
        {
            VariantInit((tagVARIANT*)self);
            // VariantInit comes first because VariantCopy clears its destination before copying,
            // and that needs a valid variant.
            ThrowIfFailed(VariantCopy((tagVARIANT*)self, pSrc));
        }
        _variant_t* result = self;
        return result;
    }

    /// <summary>
    /// Only the two double-backed types, VT_R8 (5) and VT_DATE (7), are accepted. Any other type is
    /// raised as an invalid argument. Both store the double at offset 8.
    /// </summary>
    internal unsafe static _variant_t* ConstructVariant(_variant_t* self, double dblSrc, ushort vtSrc)
    {
        switch (vtSrc)
        {
        default:
            _com_issue_error(E_INVALIDARG);
            break;
        case 5:
        case 7:
            // Both branches store the same double at offset 8. Only the type tag written at offset
            // 0 differs.
            if (vtSrc == 7)
            {
                *(short*)self = 7;
                *(double*)((nint)self + 8) = dblSrc;
            }
            else
            {
                *(short*)self = 5;
                *(double*)((nint)self + 8) = dblSrc;
            }
            break;
        }
        _variant_t* result = self;
        return result;
    }

    /// <summary>
    /// The copy uses the byte length instead of the terminator, so embedded zero characters are
    /// kept. A null source gives a BSTR variant holding a null string.
    /// </summary>
    internal unsafe static _variant_t* ConstructVariant(_variant_t* self, _bstr_t* bstrSrc)
    {
        *(short*)self = 8;
        // GetWideStringRef returns null when the _bstr_t holds no data. The branch below then
        // stores a null string pointer instead of copying.
        ushort* text = GetWideStringRef(bstrSrc);
        if (text == null)
        {
            *(int*)((nint)self + 8) = 0;
        }
        else
        {
            *(int*)((nint)self + 8) = (int)SysAllocStringByteLen((sbyte*)text, SysStringByteLen(text));
            // A null result after a non-null source means the copy failed, and that is raised. The
            // type was already written, so the variant names a string type either way.
            if (*(int*)((nint)self + 8) == 0)
            {
                _com_issue_error(-2147024882);
            }
        }
        _variant_t* result = self;
        return result;
    }

    /// <summary>
    /// VARIANT_BOOL true is -1 (all bits set), not 1. Other code compares against that value.
    /// </summary>
    internal unsafe static _variant_t* ConstructVariant(_variant_t* self, [MarshalAs(UnmanagedType.U1)] bool boolSrc)
    {
        *(short*)self = 11;
        *(short*)((nint)self + 8) = (short)(boolSrc ? (-1) : 0);
        // The type tag and the 2-byte value are the only writes. The bytes between them and after
        // them keep whatever they held.
        return self;
    }

    /// <summary>
    /// A null source means convert in place. The call is skipped when converting in place to the
    /// type already held.
    /// </summary>
    internal unsafe static void ChangeVariantType(_variant_t* self, ushort vartype, _variant_t* pSrc)
    {
        if (pSrc == null)
        {
            pSrc = self;
        }
        // Trace: a variant of type 3 converted in place to 3 skips the call. Converting in place
        // to 5 calls VariantChangeType, and a separate source is always converted.
        if ((nint)self != (nint)pSrc || vartype != *(ushort*)self)
        {
            ThrowIfFailed(VariantChangeType((tagVARIANT*)self, (tagVARIANT*)pSrc, 0, vartype));
        }
    }

    internal unsafe static void ClearVariant(_variant_t* self)
    {
        // The HRESULT from VariantClear is not checked, so a failed clear passes silently.
        VariantClear((tagVARIANT*)self);
    }

    internal unsafe static int ComErrorCode(_com_error* self)
    {
        // The error object keeps its HRESULT at offset 4.
        int result = *(int*)((nint)self + 4);
        return result;
    }

    internal unsafe static sbyte* GetItemId(CItem* self)
    {
        // Returns the text of the ID string at offset 48. FindControlItem compares it with strcmp.
        sbyte* result = StringText((BasicString*)((nint)self + 48));
        return result;
    }

    internal unsafe static void ReleaseControlItem(CControlItem* self)
    {
    }

    internal unsafe static int SetControlValue(CControlItem* self, tagVARIANT* pvNewValue, APIDymosim* pSimulator)
    {
        // Returns the same negative HRESULT for every call. Neither the new value nor the
        // simulator is read.
        int result = -2147467259;
        return result;
    }

    internal unsafe static int ApplyControlValue(CControlItem* self, tagVARIANT* pvNewValue, APIDymosim* pSimulator)
    {
        int result = -2147467259;
        return result;
    }

    internal unsafe static int UpdateControlValue(CControlItem* self, APIDymosim* pSimulator)
    {
        int result = -2147467259;
        return result;
    }

    /// <summary>
    /// Control items share CItem's layout, so they are destroyed through DestroyItem: the variant
    /// at offset 8 is cleared and the ID string at 48 destroyed.
    /// </summary>
    internal unsafe static void DestroyControlItem(CControlItem* self)
    {
        DestroyItem((CItem*)self);
    }

    /// <summary>
    /// This and the other control-item destroyers all funnel into DestroyControlItem, because none
    /// of them adds fields that need cleanup.
    /// </summary>
    internal unsafe static void DestroyRunItem(CControlItems.C_Run* self)
    {
        DestroyControlItem((CControlItem*)self);
    }

    internal unsafe static void DestroyStopItem(CControlItems.C_Stop* self)
    {
        DestroyControlItem((CControlItem*)self);
    }

    internal unsafe static void DestroyPauseItem(CControlItems.C_Pause* self)
    {
        DestroyControlItem((CControlItem*)self);
    }

    internal unsafe static void DestroyRealtimeItem(CControlItems.C_Realtime* self)
    {
        DestroyControlItem((CControlItem*)self);
    }

    internal unsafe static void DestroyInitializedItem(CControlItems.C_Initialized* self)
    {
        DestroyControlItem((CControlItem*)self);
    }

    internal unsafe static void DestroyStatusItem(CControlItems.C_Status* self)
    {
        DestroyControlItem((CControlItem*)self);
    }

    internal unsafe static void DestroyInitializeItem(CControlItems.C_Initialize* self)
    {
        DestroyControlItem((CControlItem*)self);
    }

    internal unsafe static void DestroyTimeItem(CControlItems.C_Time* self)
    {
        DestroyControlItem((CControlItem*)self);
    }

    internal unsafe static void DestroyDelayItem(CControlItems.C_Delay* self)
    {
        DestroyControlItem((CControlItem*)self);
    }

    internal unsafe static void DestroyTimeScaleItem(CControlItems.C_tScale* self)
    {
        DestroyControlItem((CControlItem*)self);
    }

    internal unsafe static int SetRealtimeValue(CControlItems.C_Realtime* self, tagVARIANT* pvNewValue, APIDymosim* pSimulator)
    {
        // Control items that accept writes store the value through the common item path with the
        // same arguments as a plain item write.
        int result = SetItemValue((CItem*)self, pvNewValue, 0, 192);
        return result;
    }

    /// <summary>
    /// Returns 0, meaning success, without reading the simulator or changing the item.
    /// </summary>
    internal unsafe static int UpdateInitializedItem(CControlItems.C_Initialized* self, APIDymosim* pSimulator)
    {
        int result = 0;
        return result;
    }

    internal unsafe static int UpdateStatusItem(CControlItems.C_Status* self, APIDymosim* pSimulator)
    {
        int result = 0;
        return result;
    }

    internal unsafe static int UpdateInitializeItem(CControlItems.C_Initialize* self, APIDymosim* pSimulator)
    {
        int result = 0;
        return result;
    }

    internal unsafe static int SetInitializeValue(CControlItems.C_Initialize* self, tagVARIANT* pvNewValue, APIDymosim* pSimulator)
    {
        // Stores the value through SetItemValue and returns VariantCopy's HRESULT, just as
        // SetRealtimeValue does.
        int result = SetItemValue((CItem*)self, pvNewValue, 0, 192);
        return result;
    }

    internal unsafe static int UpdateTimeItem(CControlItems.C_Time* self, APIDymosim* pSimulator)
    {
        int result = 0;
        return result;
    }

    internal unsafe static int UpdateDelayItem(CControlItems.C_Delay* self, APIDymosim* pSimulator)
    {
        int result = 0;
        return result;
    }

    internal unsafe static int UpdateTimeScaleItem(CControlItems.C_tScale* self, APIDymosim* pSimulator)
    {
        int result = 0;
        return result;
    }

    internal unsafe static int SetTimeScaleValue(CControlItems.C_tScale* self, tagVARIANT* pvNewValue, APIDymosim* pSimulator)
    {
        // Same store path as the other writable control items. The simulator argument is not read.
        int result = SetItemValue((CItem*)self, pvNewValue, 0, 192);
        return result;
    }

    internal unsafe static Native.ControlItemIterator* ControlItemsBegin(Native.ControlItemVector* self, Native.ControlItemIterator* iterator)
    {
        // The control item vector uses the same offsets as the item vector: first at 12, last at
        // 16 and storage end at 20.
        ConstructControlItemIterator(iterator, (CControlItem**)(*(int*)((nint)self + 12)), (Native._Container_base_aux*)self);
        Native.ControlItemIterator* result = iterator;
        return result;
    }

    internal unsafe static Native.ControlItemIterator* ControlItemsEnd(Native.ControlItemVector* self, Native.ControlItemIterator* iterator)
    {
        ConstructControlItemIterator(iterator, (CControlItem**)(*(int*)((nint)self + 16)), (Native._Container_base_aux*)self);
        Native.ControlItemIterator* result = iterator;
        return result;
    }

    /// <summary>
    /// Same checks as DerefItemConstIterator: no owner or a position at or past the end is
    /// reported.
    /// </summary>
    internal unsafe static CControlItem** DerefControlItemConstIterator(Native.ControlItemConstIterator* self)
    {
        if (!HasContainer((Native._Iterator_base_aux*)self))
        {
            _invalid_parameter_noinfo();
        }
        if ((uint)(*(int*)((nint)self + 4)) >= (uint)(*(int*)((nint)GetContainer((Native._Iterator_base_aux*)self) + 16)))
        {
            _invalid_parameter_noinfo();
        }
        CControlItem** result = (CControlItem**)(*(int*)((nint)self + 4));
        return result;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool ControlIteratorsDiffer(Native.ControlItemConstIterator* self, Native.ControlItemConstIterator* _Right)
    {
        bool result = !ControlIteratorsEqual(self, _Right);
        return result;
    }

    internal unsafe static void DestroyControlItemHolder(Native.ControlItemHolder* self)
    {
        DestroyControlItemHolderBase((Native.ControlItemHolderBase*)self);
    }

    internal unsafe static uint ControlItemCapacity(Native.ControlItemVector* self)
    {
        // Zero when no storage exists. Otherwise the capacity is the whole storage span in 4-byte
        // slots, which may exceed the count.
        uint result = (uint)((*(int*)((nint)self + 12) != 0) ? ((*(int*)((nint)self + 20) - *(int*)((nint)self + 12)) >> 2) : 0);
        return result;
    }

    /// <summary>
    /// Trace: 20 bytes between first and last, shifted by two, gives 5 control items.
    /// </summary>
    internal unsafe static uint ControlItemCount(Native.ControlItemVector* self)
    {
        uint result = (uint)((*(int*)((nint)self + 16) - *(int*)((nint)self + 12)) >> 2);
        return result;
    }

    /// <summary>
    /// Same steps as AllocateItems. Capacity 0 returns false with all three pointers zero, and a
    /// capacity over the maximum raises the too-long error.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool AllocateControlItems(Native.ControlItemVector* self, uint _Capacity)
    {
        *(int*)((nint)self + 12) = 0;
        *(int*)((nint)self + 16) = 0;
        *(int*)((nint)self + 20) = 0;
        bool result;
        if (_Capacity == 0)
        {
            result = false;
        }
        else
        {
            if (ControlItemMaxSize(self) < _Capacity)
            {
                ThrowControlItemsTooLong();
            }
            else
            {
                *(int*)((nint)self + 12) = (int)AllocateControlItemStorage((Native.ControlItemAllocator*)((nint)self + 8), _Capacity);
                *(int*)((nint)self + 16) = *(int*)((nint)self + 12);
                *(int*)((nint)self + 20) = *(int*)((nint)self + 12) + (int)_Capacity * 4;
            }
            result = true;
        }
        return result;
    }

    /// <summary>
    /// Same as TidyItems. Pointers are reset whether or not storage existed, so calling it twice is
    /// harmless.
    /// </summary>
    internal unsafe static void TidyControlItems(Native.ControlItemVector* self)
    {
        if (*(int*)((nint)self + 12) != 0)
        {
            DestroyControlItemRange(self, (CControlItem**)(*(int*)((nint)self + 12)), (CControlItem**)(*(int*)((nint)self + 16)));
            DeallocateControlItems((Native.ControlItemAllocator*)((nint)self + 8), (CControlItem**)(*(int*)((nint)self + 12)), (uint)((*(int*)((nint)self + 20) - *(int*)((nint)self + 12)) >> 2));
        }
        *(int*)((nint)self + 12) = 0;
        *(int*)((nint)self + 16) = 0;
        *(int*)((nint)self + 20) = 0;
    }

    internal unsafe static CControlItem** FillControlItems(Native.ControlItemVector* self, CControlItem** _Ptr, uint _Count, CControlItem** _Val)
    {
        // Writes the pointer value into _Count slots from _Ptr. Capacity is not checked here, so
        // the caller must make sure the slots exist.
        FillControlItemsChecked(_Ptr, _Count, _Val, (Native.ControlItemAllocator*)((nint)self + 8), ControlPointerCategory(&_Ptr, &_Ptr), default(Native._Range_checked_iterator_tag));
        // Returns the slot just past the filled range. For example, filling 5 slots from p returns
        // p plus 20 bytes.
        CControlItem** result = (CControlItem**)((nint)_Ptr + (int)(_Count * 4u));
        return result;
    }

    internal unsafe static Native.ControlItemAllocator* ConstructControlItemAllocator(Native.ControlItemAllocator* self)
    {
        return self;
    }

    [SpecialName]
    internal unsafe static Native.ControlItemAllocator* ConstructControlItemAllocator(Native.ControlItemAllocator* self, Native.ControlItemAllocator* other)
    {
        return self;
    }

    /// <summary>
    /// Moves 4 bytes forward after checking that the iterator is owned and not already at or past
    /// the end.
    /// </summary>
    internal unsafe static Native.ControlItemConstIterator* IncrementControlItemConstIterator(Native.ControlItemConstIterator* self)
    {
        if (!HasContainer((Native._Iterator_base_aux*)self))
        {
            _invalid_parameter_noinfo();
        }
        if ((uint)(*(int*)((nint)self + 4)) >= (uint)(*(int*)((nint)GetContainer((Native._Iterator_base_aux*)self) + 16)))
        {
            _invalid_parameter_noinfo();
        }
        *(int*)((nint)self + 4) = *(int*)((nint)self + 4) + 4;
        Native.ControlItemConstIterator* result = self;
        return result;
    }

    /// <summary>
    /// Only iterators over the same vector compare by position. Mixing vectors, or using an unowned
    /// iterator, is reported first.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool ControlIteratorsEqual(Native.ControlItemConstIterator* self, Native.ControlItemConstIterator* _Right)
    {
        if (!HasContainer((Native._Iterator_base_aux*)self) || !SameContainer((Native._Iterator_base_aux*)self, (Native._Iterator_base_aux*)_Right))
        {
            _invalid_parameter_noinfo();
        }
        bool result = *(int*)((nint)self + 4) == *(int*)((nint)_Right + 4);
        return result;
    }

    internal unsafe static Native.ControlItemIterator* ConstructControlItemIterator(Native.ControlItemIterator* self, CControlItem** _Ptr, Native._Container_base_aux* _Pvector)
    {
        ConstructControlItemConstIterator((Native.ControlItemConstIterator*)self, _Ptr, _Pvector);
        return self;
    }

    internal unsafe static uint ControlItemMaxSize(Native.ControlItemVector* self)
    {
        uint result = ControlAllocatorMaxSize((Native.ControlItemAllocator*)((nint)self + 8));
        return result;
    }

    /// <summary>
    /// The scalar tag selects DestroyControlItems, which does nothing, so the objects pointed to
    /// are left alive.
    /// </summary>
    internal unsafe static void DestroyControlItemRange(Native.ControlItemVector* self, CControlItem** _First, CControlItem** _Last)
    {
        DestroyControlItems(_First, _Last, (Native.ControlItemAllocator*)((nint)self + 8), ControlPointerCategory(&_First, &_Last));
    }

    /// <summary>
    /// The count is ignored. The whole block that AllocateControlItemBlock made is deleted.
    /// </summary>
    internal unsafe static void DeallocateControlItems(Native.ControlItemAllocator* self, CControlItem** _Ptr, uint count)
    {
        delete((void*)_Ptr);
    }

    internal unsafe static CControlItem** AllocateControlItemStorage(Native.ControlItemAllocator* self, uint _Count)
    {
        CControlItem** result = AllocateControlItemBlock(_Count, 0);
        return result;
    }

    /// <summary>
    /// Accepts positions from first through last inclusive. A null vector, or a position outside
    /// that range, is reported.
    /// </summary>
    internal unsafe static Native.ControlItemConstIterator* ConstructControlItemConstIterator(Native.ControlItemConstIterator* self, CControlItem** _Ptr, Native._Container_base_aux* _Pvector)
    {
        ConstructControlIteratorBase((Native.ControlItemIteratorBase*)self);
        if (_Pvector == null || (uint)(*(int*)((nint)_Pvector + 12)) > (nuint)_Ptr || (nuint)_Ptr > (uint)(*(int*)((nint)_Pvector + 16)))
        {
            _invalid_parameter_noinfo();
        }
        AdoptContainer((Native._Iterator_base_aux*)self, _Pvector);
        *(int*)((nint)self + 4) = (int)_Ptr;
        return self;
    }

    internal unsafe static int ControlIteratorDistance(Native.ControlItemConstIterator* self, Native.ControlItemConstIterator* _Right)
    {
        if (!HasContainer((Native._Iterator_base_aux*)self) || !SameContainer((Native._Iterator_base_aux*)self, (Native._Iterator_base_aux*)_Right))
        {
            _invalid_parameter_noinfo();
        }
        // The difference is in elements, not bytes. For example, 8 bytes apart gives 2, and the
        // sign follows the order of the two arguments.
        int result = (*(int*)((nint)self + 4) - *(int*)((nint)_Right + 4)) >> 2;
        return result;
    }

    internal unsafe static Native.ControlItemIteratorBase* ConstructControlIteratorBase(Native.ControlItemIteratorBase* self)
    {
        ConstructControlIteratorCore((Native.ControlItemIteratorCore*)self);
        return self;
    }

    internal unsafe static Native.ControlItemIteratorCore* ConstructControlIteratorCore(Native.ControlItemIteratorCore* self)
    {
        ConstructIteratorBase((Native._Iterator_base_aux*)self);
        return self;
    }

    /// <summary>
    /// Same limit as ItemAllocatorMaxSize, since control item slots are also 4 bytes.
    /// </summary>
    internal unsafe static uint ControlAllocatorMaxSize(Native.ControlItemAllocator* self)
    {
        uint count = 1073741823;
        return (0 < count) ? count : 1;
    }

    internal unsafe static Native.ControlItemIterator* AdvanceControlItemIterator(Native.ControlItemIterator* self, int _Off)
    {
        AdvanceControlItemConstIterator((Native.ControlItemConstIterator*)self, _Off);
        Native.ControlItemIterator* result = self;
        return result;
    }

    /// <summary>
    /// Trace: a vector of 3 at p with the iterator at p + 4 accepts an offset of 2, landing on p +
    /// 12, the end. An offset of 3 would land on p + 16 and is reported.
    /// </summary>
    internal unsafe static Native.ControlItemConstIterator* AdvanceControlItemConstIterator(Native.ControlItemConstIterator* self, int _Off)
    {
        if (!HasContainer((Native._Iterator_base_aux*)self))
        {
            _invalid_parameter_noinfo();
        }
        if ((uint)(*(int*)((nint)self + 4) + _Off * 4) > (uint)(*(int*)((nint)GetContainer((Native._Iterator_base_aux*)self) + 16)) || (uint)(*(int*)((nint)self + 4) + _Off * 4) < (uint)(*(int*)((nint)GetContainer((Native._Iterator_base_aux*)self) + 12)))
        {
            _invalid_parameter_noinfo();
        }
        *(int*)((nint)self + 4) = *(int*)((nint)self + 4) + _Off * 4;
        Native.ControlItemConstIterator* result = self;
        return result;
    }

    /// <summary>
    /// Copies pointer slots through CopyControlItemsForward and returns the end of the copy.
    /// </summary>
    internal unsafe static CControlItem** CopyControlItems(Native.ControlItemVector* self, CControlItem** _First, CControlItem** _Last, CControlItem** _Ptr)
    {
        CControlItem** result = CopyControlItemsForward(_First, _Last, _Ptr, (Native.ControlItemAllocator*)((nint)self + 8), ControlPointerCategory(&_First, &_Last), default(Native._Range_checked_iterator_tag));
        return result;
    }

    /// <summary>
    /// Stateless conversion, returning self.
    /// </summary>
    internal unsafe static Native.AuxAllocator* ConvertControlAllocator(Native.AuxAllocator* self, Native.ControlItemAllocator* other)
    {
        return self;
    }

    internal unsafe static Native._Scalar_ptr_iterator_tag ControlPointerCategory(CControlItem*** first, CControlItem*** last)
    {
        return default(Native._Scalar_ptr_iterator_tag);
    }

    internal unsafe static void FillControlItemsChecked(CControlItem** _First, uint _Count, CControlItem** _Val, Native.ControlItemAllocator* allocator, Native._Scalar_ptr_iterator_tag pointerTag, Native._Range_checked_iterator_tag checkedTag)
    {
        FillControlItemCount(_First, _Count, _Val, checkedTag);
    }

    internal unsafe static void DestroyControlItems(CControlItem** _First, CControlItem** _Last, Native.ControlItemAllocator* _Al, Native._Scalar_ptr_iterator_tag pointerTag)
    {
    }

    internal unsafe static CControlItem** UncheckedControlPointer(CControlItem*** _It)
    {
        CControlItem** result = UncheckedControlPointer(_It, default(Native._Unchanged_checked_iterator_base_type_tag));
        return result;
    }

    internal unsafe static void FillControlItemRange(CControlItem** _First, CControlItem** _Last, CControlItem** _Val)
    {
        // Every slot gets the same pointer value. The pointee is not copied, so all slots share
        // one object.
        while ((nint)_First != (nint)_Last)
        {
            *(int*)_First = *(int*)_Val;
            _First = (CControlItem**)((nint)_First + 4);
        }
    }

    internal unsafe static Native.random_access_iterator_tag* ControlIteratorCategory(Native.random_access_iterator_tag* self, CControlItem*** first, CControlItem*** last)
    {
        Native.random_access_iterator_tag* result = self;
        return result;
    }

    /// <summary>
    /// The undefined move tag selects MoveControlItems, which moves pointers by plain copying.
    /// </summary>
    internal unsafe static Native._Undefined_move_tag ControlMoveCategory(CControlItem*** first)
    {
        return default(Native._Undefined_move_tag);
    }

    /// <summary>
    /// Moving raw pointers is the same as copying them, so this forwards to
    /// CopyControlItemsForward.
    /// </summary>
    internal unsafe static CControlItem** MoveControlItems(CControlItem** _First, CControlItem** _Last, CControlItem** _Dest, Native.ControlItemAllocator* _Al, Native._Undefined_move_tag moveTag, Native._Range_checked_iterator_tag checkedTag)
    {
        CControlItem** result = CopyControlItemsForward(_First, _Last, _Dest, _Al, ControlPointerCategory(&_First, &_Last), checkedTag);
        return result;
    }

    internal unsafe static CControlItem** UncheckedControlPointer(CControlItem*** _It, Native._Unchanged_checked_iterator_base_type_tag checkedTag)
    {
        CControlItem** result = (CControlItem**)(*(int*)_It);
        return result;
    }

    /// <summary>
    /// _Dest is the end of the destination. The range is placed so it ends there, and its new start
    /// is returned. For example, 3 items ending at d land at d - 12.
    /// </summary>
    internal unsafe static CControlItem** CopyControlItemsBackward(CControlItem** _First, CControlItem** _Last, CControlItem** _Dest, Native.random_access_iterator_tag iteratorTag, Native._Scalar_ptr_iterator_tag pointerTag, Native._Range_checked_iterator_tag checkedTag)
    {
        int count = (int)((nint)_Last - (nint)_First >> 2);
        CControlItem** destStart = (CControlItem**)((nint)_Dest - count * 4);
        if (count > 0)
        {
            // memmove_s handles overlap, so shifting a range one slot toward higher addresses
            // keeps every value.
            memmove_s((void*)destStart, (uint)(count * 4), (void*)_First, (uint)(count * 4));
        }
        CControlItem** result = destStart;
        return result;
    }

    internal unsafe static Native.random_access_iterator_tag* ControlIteratorCategoryOf(Native.random_access_iterator_tag* self, CControlItem*** first)
    {
        Native.random_access_iterator_tag* result = self;
        return result;
    }

    /// <summary>
    /// Writes _Count copies of the pointer value. A count of 0 writes nothing.
    /// </summary>
    internal unsafe static void FillControlItemCount(CControlItem** _First, uint _Count, CControlItem** _Val, Native._Range_checked_iterator_tag checkedTag)
    {
        while (_Count > 0)
        {
            *(int*)_First = *(int*)_Val;
            _Count -= 1;
            _First = (CControlItem**)((nint)_First + 4);
        }
    }

    /// <summary>
    /// Trace: 8 bytes between _First and _Last gives a count of 2, so 8 bytes are moved and _Dest +
    /// 8 is returned.
    /// </summary>
    internal unsafe static CControlItem** CopyControlItemsForward(CControlItem** _First, CControlItem** _Last, CControlItem** _Dest, Native.ControlItemAllocator* allocator, Native._Scalar_ptr_iterator_tag pointerTag, Native._Range_checked_iterator_tag checkedTag)
    {
        uint count = (uint)((int)((nint)_Last - (nint)_First) >> 2);
        CControlItem** result;
        CControlItem** destEnd = (CControlItem**)((nint)_Dest + (int)(count * 4u));
        if (count > 0u)
        {
            memmove_s((void*)_Dest, count * 4u, (void*)_First, count * 4u);
            result = destEnd;
        }
        else
        {
            result = destEnd;
        }
        return result;
    }

    /// <summary>
    /// Always reports a hierarchical namespace, whatever the tree holds.
    /// </summary>
    internal unsafe static tagOPCNAMESPACETYPE GetNamespaceType(CHierBrowser* self)
    {
        return tagOPCNAMESPACETYPE.OPC_NS_HIERARCHIAL;
    }

    /// <summary>
    /// An unknown item ID returns E_INVALIDARG. A known item reports zero access paths with a null
    /// list and returns 1, which by the OPC convention is S_FALSE (success, nothing listed).
    /// </summary>
    internal unsafe static int GetAccessPaths(CHierBrowser* self, sbyte* pszItemID, uint* pdwNumPaths, sbyte*** paszAccessPaths)
    {
        int result;
        // FindItemData gives null both for an unknown path and for a known node whose data is
        // null. Both cases return E_INVALIDARG here.
        if (0 == (nint)FindItemData((CItemTree*)(*(int*)((nint)self + 4)), pszItemID))
        {
            result = E_INVALIDARG;
        }
        else
        {
            *(int*)pdwNumPaths = 0;
            *(int*)paszAccessPaths = 0;
            result = 1;
        }
        return result;
    }

    internal unsafe static void ResetPosition(CHierBrowser* self)
    {
        // With no parent set at offset 8, browsing starts at the tree root. Otherwise it starts at
        // that parent's first child.
        if (*(int*)((nint)self + 8) == 0)
        {
            *(int*)((nint)self + 12) = (int)GetRootNode((CItemTree*)(*(int*)((nint)self + 4)));
        }
        else
        {
            *(int*)((nint)self + 12) = (int)GetChildNode((CItemTree*)(*(int*)((nint)self + 4)), (CItemNode*)(*(int*)((nint)self + 8)));
        }
        // In mode 3 the leaf list is rebuilt at the new position.
        if (*(int*)((nint)self + 16) == 3)
        {
            CollectLeaves(self);
        }
    }

    /// <summary>
    /// TidyStrings destroys the names and frees their storage, and the holder then frees the aux
    /// object.
    /// </summary>
    internal unsafe static void ReleaseBrowserNames(CHierBrowser* self)
    {
        DestroyStringVector((Native.StringVector*)((nint)self + 84));
    }

    /// <summary>
    /// String iterators hold a 28-byte element pointer and use the same first and last offsets as
    /// the pointer vectors.
    /// </summary>
    internal unsafe static Native.StringIterator* StringsBegin(Native.StringVector* self, Native.StringIterator* iterator)
    {
        ConstructStringIterator(iterator, (BasicString*)(*(int*)((nint)self + 12)), (Native._Container_base_aux*)self);
        Native.StringIterator* result = iterator;
        return result;
    }

    /// <summary>
    /// An all-zero vector has a count of 0 and is empty.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool StringsEmpty(Native.StringVector* self)
    {
        bool result = StringCount(self) == 0;
        return result;
    }

    internal unsafe static void DestroyStringHolder(Native.StringHolder* self)
    {
        DestroyStringHolderBase((Native.StringHolderBase*)self);
    }

    internal unsafe static Native.StringAllocator* ConstructStringAllocator(Native.StringAllocator* self)
    {
        return self;
    }

    [SpecialName]
    internal unsafe static Native.StringAllocator* ConstructStringAllocator(Native.StringAllocator* self, Native.StringAllocator* other)
    {
        return self;
    }

    internal unsafe static uint StringCapacity(Native.StringVector* self)
    {
        // String elements are 28 bytes, so byte spans are divided by 28 rather than shifted.
        uint result = (uint)((*(int*)((nint)self + 12) != 0) ? ((*(int*)((nint)self + 20) - *(int*)((nint)self + 12)) / 28) : 0);
        return result;
    }

    internal unsafe static Native.StringIterator* StringsEnd(Native.StringVector* self, Native.StringIterator* iterator)
    {
        ConstructStringIterator(iterator, (BasicString*)(*(int*)((nint)self + 16)), (Native._Container_base_aux*)self);
        Native.StringIterator* result = iterator;
        return result;
    }

    /// <summary>
    /// Trace: 84 bytes between first and last, divided by 28, gives 3 strings.
    /// </summary>
    internal unsafe static uint StringCount(Native.StringVector* self)
    {
        uint result = (uint)((*(int*)((nint)self + 16) - *(int*)((nint)self + 12)) / 28);
        return result;
    }

    /// <summary>
    /// Storage is raw, and no strings are constructed in it. CollectLeaves allocates the exact leaf
    /// count and then constructs each name at last, advancing last by 28. With no leaves it passes
    /// 0, and the pointers stay zero.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool AllocateStrings(Native.StringVector* self, uint _Capacity)
    {
        *(int*)((nint)self + 12) = 0;
        *(int*)((nint)self + 16) = 0;
        *(int*)((nint)self + 20) = 0;
        bool result;
        if (_Capacity == 0)
        {
            result = false;
        }
        else
        {
            if (StringMaxSize(self) < _Capacity)
            {
                ThrowStringsTooLong();
            }
            else
            {
                *(int*)((nint)self + 12) = (int)AllocateStringStorage((Native.StringAllocator*)((nint)self + 8), _Capacity);
                *(int*)((nint)self + 16) = *(int*)((nint)self + 12);
                *(int*)((nint)self + 20) = *(int*)((nint)self + 12) + (int)_Capacity * 28;
            }
            result = true;
        }
        return result;
    }

    internal unsafe static void DestroyStringRange(Native.StringVector* self, BasicString* _First, BasicString* _Last)
    {
        DestroyStrings(_First, _Last, (Native.StringAllocator*)((nint)self + 8), StringPointerCategory(&_First, &_Last));
    }

    /// <summary>
    /// Each string is destroyed before the block is freed. Trace: first p and storage end p + 84
    /// pass a count of 3, which DeallocateStrings ignores.
    /// </summary>
    internal unsafe static void TidyStrings(Native.StringVector* self)
    {
        if (*(int*)((nint)self + 12) != 0)
        {
            DestroyStringRange(self, (BasicString*)(*(int*)((nint)self + 12)), (BasicString*)(*(int*)((nint)self + 16)));
            DeallocateStrings((Native.StringAllocator*)((nint)self + 8), (BasicString*)(*(int*)((nint)self + 12)), (uint)((*(int*)((nint)self + 20) - *(int*)((nint)self + 12)) / 28));
        }
        *(int*)((nint)self + 12) = 0;
        *(int*)((nint)self + 16) = 0;
        *(int*)((nint)self + 20) = 0;
    }

    /// <summary>
    /// Trace: filling 2 strings from p returns p + 56.
    /// </summary>
    internal unsafe static BasicString* FillStrings(Native.StringVector* self, BasicString* _Ptr, uint _Count, BasicString* _Val)
    {
        FillStringsUnchecked(_Ptr, _Count, _Val, (Native.StringAllocator*)((nint)self + 8));
        BasicString* result = (BasicString*)((nint)_Ptr + (int)(_Count * 28u));
        return result;
    }

    internal unsafe static Native.StringIterator* ConstructStringIterator(Native.StringIterator* self, BasicString* _Ptr, Native._Container_base_aux* _Pvector)
    {
        ConstructStringConstIterator((Native.StringConstIterator*)self, _Ptr, _Pvector);
        return self;
    }

    internal unsafe static BasicString* DerefStringIterator(Native.StringIterator* self)
    {
        BasicString* result = DerefStringConstIterator((Native.StringConstIterator*)self);
        return result;
    }

    /// <summary>
    /// The count is not used. The single block from AllocateStringBlock is deleted.
    /// </summary>
    internal unsafe static void DeallocateStrings(Native.StringAllocator* self, BasicString* _Ptr, uint count)
    {
        delete((void*)_Ptr);
    }

    /// <summary>
    /// AllocateStringBlock allocates _Count * 28 bytes of raw storage.
    /// </summary>
    internal unsafe static BasicString* AllocateStringStorage(Native.StringAllocator* self, uint _Count)
    {
        BasicString* result = AllocateStringBlock(_Count, 0);
        return result;
    }

    internal unsafe static uint StringMaxSize(Native.StringVector* self)
    {
        uint result = StringAllocatorMaxSize((Native.StringAllocator*)((nint)self + 8));
        return result;
    }

    internal unsafe static Native.StringConstIterator* ConstructStringConstIterator(Native.StringConstIterator* self, BasicString* _Ptr, Native._Container_base_aux* _Pvector)
    {
        ConstructStringIteratorBase((Native.StringIteratorBase*)self);
        if (_Pvector == null || (uint)(*(int*)((nint)_Pvector + 12)) > (nuint)_Ptr || (nuint)_Ptr > (uint)(*(int*)((nint)_Pvector + 16)))
        {
            _invalid_parameter_noinfo();
        }
        AdoptContainer((Native._Iterator_base_aux*)self, _Pvector);
        *(int*)((nint)self + 4) = (int)_Ptr;
        return self;
    }

    internal unsafe static BasicString* DerefStringConstIterator(Native.StringConstIterator* self)
    {
        if (!HasContainer((Native._Iterator_base_aux*)self))
        {
            _invalid_parameter_noinfo();
        }
        if ((uint)(*(int*)((nint)self + 4)) >= (uint)(*(int*)((nint)GetContainer((Native._Iterator_base_aux*)self) + 16)))
        {
            _invalid_parameter_noinfo();
        }
        BasicString* result = (BasicString*)(*(int*)((nint)self + 4));
        return result;
    }

    /// <summary>
    /// Trace: 56 bytes apart gives 2. The sign follows the order of the arguments.
    /// </summary>
    internal unsafe static int StringIteratorDistance(Native.StringConstIterator* self, Native.StringConstIterator* _Right)
    {
        if (!HasContainer((Native._Iterator_base_aux*)self) || !SameContainer((Native._Iterator_base_aux*)self, (Native._Iterator_base_aux*)_Right))
        {
            _invalid_parameter_noinfo();
        }
        int result = (*(int*)((nint)self + 4) - *(int*)((nint)_Right + 4)) / 28;
        return result;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool StringIteratorsDiffer(Native.StringConstIterator* self, Native.StringConstIterator* _Right)
    {
        bool result = !StringIteratorsEqual(self, _Right);
        return result;
    }

    internal unsafe static Native.StringIteratorBase* ConstructStringIteratorBase(Native.StringIteratorBase* self)
    {
        ConstructStringIteratorCore((Native.StringIteratorCore*)self);
        return self;
    }

    internal unsafe static Native.StringIteratorCore* ConstructStringIteratorCore(Native.StringIteratorCore* self)
    {
        ConstructIteratorBase((Native._Iterator_base_aux*)self);
        return self;
    }

    internal unsafe static uint StringAllocatorMaxSize(Native.StringAllocator* self)
    {
        // 153391689 * 28 = 4294967292, the largest count whose 28-byte elements still fit in 32
        // bits.
        uint count = 153391689;
        return (0 < count) ? count : 1;
    }

    internal unsafe static Native.StringIterator* AdvanceStringIterator(Native.StringIterator* self, int _Off)
    {
        AdvanceStringConstIterator((Native.StringConstIterator*)self, _Off);
        Native.StringIterator* result = self;
        return result;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool StringIteratorsEqual(Native.StringConstIterator* self, Native.StringConstIterator* _Right)
    {
        if (!HasContainer((Native._Iterator_base_aux*)self) || !SameContainer((Native._Iterator_base_aux*)self, (Native._Iterator_base_aux*)_Right))
        {
            _invalid_parameter_noinfo();
        }
        bool result = *(int*)((nint)self + 4) == *(int*)((nint)_Right + 4);
        return result;
    }

    /// <summary>
    /// Same checks as the pointer version, in 28-byte steps. Trace: from first, an offset of -1
    /// lands 28 bytes before first and is reported.
    /// </summary>
    internal unsafe static Native.StringConstIterator* AdvanceStringConstIterator(Native.StringConstIterator* self, int _Off)
    {
        if (!HasContainer((Native._Iterator_base_aux*)self))
        {
            _invalid_parameter_noinfo();
        }
        if ((uint)(*(int*)((nint)self + 4) + _Off * 28) > (uint)(*(int*)((nint)GetContainer((Native._Iterator_base_aux*)self) + 16)) || (uint)(*(int*)((nint)self + 4) + _Off * 28) < (uint)(*(int*)((nint)GetContainer((Native._Iterator_base_aux*)self) + 12)))
        {
            _invalid_parameter_noinfo();
        }
        *(int*)((nint)self + 4) = *(int*)((nint)self + 4) + _Off * 28;
        Native.StringConstIterator* result = self;
        return result;
    }

    /// <summary>
    /// Copy-constructs rather than assigns, so the destination must be raw storage that holds no
    /// strings yet.
    /// </summary>
    internal unsafe static BasicString* CopyStrings(Native.StringVector* self, BasicString* _First, BasicString* _Last, BasicString* _Ptr)
    {
        BasicString* result = CopyStringsUnchecked(_First, _Last, _Ptr, (Native.StringAllocator*)((nint)self + 8));
        return result;
    }

    internal unsafe static Native.AuxAllocator* ConvertStringAllocator(Native.AuxAllocator* self, Native.StringAllocator* other)
    {
        return self;
    }

    internal unsafe static BasicString* UncheckedStringPointer(BasicString** _It)
    {
        BasicString* result = UncheckedStringPointer(_It, default(Native._Unchanged_checked_iterator_base_type_tag));
        return result;
    }

    internal unsafe static Native.random_access_iterator_tag* StringIteratorCategory(Native.random_access_iterator_tag* self, BasicString** first, BasicString** last)
    {
        Native.random_access_iterator_tag* result = self;
        return result;
    }

    /// <summary>
    /// The nonscalar tag selects the DestroyStrings overload, which destroys each string because
    /// strings own storage.
    /// </summary>
    internal unsafe static Native._Nonscalar_ptr_iterator_tag StringPointerCategory(BasicString** first, BasicString** last)
    {
        return default(Native._Nonscalar_ptr_iterator_tag);
    }

    /// <summary>
    /// Strings own storage, so each one is destroyed in turn, 28 bytes apart. Unlike the pointer
    /// vectors, this step does real work.
    /// </summary>
    internal unsafe static void DestroyStrings(BasicString* _First, BasicString* _Last, Native.StringAllocator* _Al, Native._Nonscalar_ptr_iterator_tag pointerTag)
    {
        while ((nint)_First != (nint)_Last)
        {
            DestroyStringAt(_Al, _First);
            _First = (BasicString*)((nint)_First + 28);
        }
    }

    /// <summary>
    /// Assigns into strings that already exist, unlike FillStringsUnchecked, which constructs into
    /// raw storage.
    /// </summary>
    internal unsafe static void FillStringRange(BasicString* _First, BasicString* _Last, BasicString* _Val)
    {
        while ((nint)_First != (nint)_Last)
        {
            AssignString(_First, _Val);
            _First = (BasicString*)((nint)_First + 28);
        }
    }

    /// <summary>
    /// The swap move tag selects MoveStringsBackward, which swaps strings rather than copying them.
    /// </summary>
    internal unsafe static Native._Swap_move_tag StringMoveCategory(BasicString** first)
    {
        return default(Native._Swap_move_tag);
    }

    internal unsafe static void ConstructStringAt(Native.StringAllocator* self, BasicString* _Ptr, BasicString* _Val)
    {
        ConstructStringCopy(_Ptr, _Val);
    }

    /// <summary>
    /// Destroys the string in place with flags 0, so the element storage itself is not freed.
    /// </summary>
    internal unsafe static void DestroyStringAt(Native.StringAllocator* self, BasicString* _Ptr)
    {
        DestroyStringObject(_Ptr);
    }

    internal unsafe static BasicString* UncheckedStringPointer(BasicString** _It, Native._Unchanged_checked_iterator_base_type_tag checkedTag)
    {
        BasicString* result = (BasicString*)(*(int*)_It);
        return result;
    }

    /// <summary>
    /// Assigns element by element, so the destination must already hold constructed strings. The
    /// end of the written range is returned.
    /// </summary>
    internal unsafe static BasicString* CopyStringsForward(BasicString* _First, BasicString* _Last, BasicString* _Dest, Native.forward_iterator_tag iteratorTag, Native._Nonscalar_ptr_iterator_tag pointerTag, Native._Range_checked_iterator_tag checkedTag)
    {
        while ((nint)_First != (nint)_Last)
        {
            AssignString(_Dest, _First);
            _Dest = (BasicString*)((nint)_Dest + 28);
            _First = (BasicString*)((nint)_First + 28);
        }
        BasicString* result = _Dest;
        return result;
    }

    /// <summary>
    /// Works from the back, swapping instead of copying, so a range moved toward higher addresses
    /// never overwrites a string before it is read. Returns the new start of the moved range.
    /// </summary>
    internal unsafe static BasicString* MoveStringsBackward(BasicString* _First, BasicString* _Last, BasicString* _Dest, Native.forward_iterator_tag iteratorTag, Native._Swap_move_tag moveTag, Native._Range_checked_iterator_tag checkedTag)
    {
        while ((nint)_First != (nint)_Last)
        {
            _Last = (BasicString*)((nint)_Last - 28);
            _Dest = (BasicString*)((nint)_Dest - 28);
            // After the swap the source slot holds the destination's old value. Trace: moving 2
            // strings to end at d visits d - 28 and then d - 56, and returns d - 56.
            SwapStrings(_Dest, _Last);
        }
        BasicString* result = _Dest;
        return result;
    }

    internal unsafe static void DestroyStringObject(BasicString* _Ptr)
    {
        DeleteString(_Ptr, 0u);
    }

    /// <summary>
    /// Bit 1 of flags frees the memory after destroying the string. The in-place destroy paths pass
    /// 0.
    /// </summary>
    internal unsafe static void* DeleteString(BasicString* self, uint flags)
    {
        DestroyString(self);
        if ((flags & 1) != 0)
        {
            delete((void*)self);
        }
        void* result = (void*)self;
        return result;
    }

    internal unsafe static void SwapStrings(BasicString* _Left, BasicString* _Right)
    {
        SwapStringValues(_Left, _Right);
    }

    internal unsafe static void SwapStringValues(BasicString* _Left, BasicString* _Right)
    {
        SwapString(_Left, _Right);
    }

    /// <summary>
    /// Same as the tagVARIANT constructor, except that a null source is not checked first.
    /// </summary>
    internal unsafe static _variant_t* CopyVariant(_variant_t* self, tagVARIANT* varSrc)
    {
        VariantInit((tagVARIANT*)self);
        ThrowIfFailed(VariantCopy((tagVARIANT*)self, varSrc));
        return self;
    }

    /// <summary>
    /// Null never equals anything, and the same object always equals itself. A type mismatch is
    /// unequal without looking at the values.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool VariantEquals(_variant_t* self, tagVARIANT* pSrc)
    {
        bool result;
        if (pSrc == null)
        {
            result = false;
        }
        else if ((nint)self == (nint)pSrc)
        {
            result = true;
        }
        else if (*(ushort*)self != *(ushort*)pSrc)
        {
            result = false;
        }
        else
        {
            switch (*(ushort*)self)
            {
            // Types 12 and 15, and any type not listed, are raised as invalid arguments instead of
            // being compared.
            case 12:
            case 15:
            default:
                _com_issue_error(E_INVALIDARG);
                result = false;
                break;
            // Empty and null variants carry no value, so a matching type is enough.
            case 0:
            case 1:
                result = true;
                break;
            // Two-byte comparison. Only the width of the value is read, and the rest of the slot
            // is ignored.
            case 2:
                result = *(short*)((nint)self + 8) == *(short*)((nint)pSrc + 8);
                break;
            case 3:
                result = *(int*)((nint)self + 8) == *(int*)((nint)pSrc + 8);
                break;
            // A float comparison. NaN never equals NaN, so two distinct variants that both hold
            // NaN compare unequal.
            case 4:
                result = *(float*)((nint)self + 8) == *(float*)((nint)pSrc + 8);
                break;
            // A double comparison with the same NaN rule. Only the same object compares equal
            // through the earlier identity check.
            case 5:
                result = *(double*)((nint)self + 8) == *(double*)((nint)pSrc + 8);
                break;
            case 6:
                // Type 6 is compared as its raw 8 bytes.
                result = memcmp((void*)((nint)self + 8), (void*)((nint)pSrc + 8), 8u) == 0;
                break;
            case 7:
                result = *(double*)((nint)self + 8) == *(double*)((nint)pSrc + 8);
                break;
            case 8:
                // Strings are equal only when both byte lengths match and the bytes match.
                // Embedded zero characters therefore count, and a shorter prefix never compares
                // equal.
                result = SysStringByteLen((ushort*)(*(int*)((nint)self + 8))) == SysStringByteLen((ushort*)(*(int*)((nint)pSrc + 8))) && memcmp((void*)(*(int*)((nint)self + 8)), (void*)(*(int*)((nint)pSrc + 8)), SysStringByteLen((ushort*)(*(int*)((nint)self + 8)))) == 0;
                break;
            case 9:
                result = *(int*)((nint)self + 8) == *(int*)((nint)pSrc + 8);
                break;
            case 10:
                result = *(int*)((nint)self + 8) == *(int*)((nint)pSrc + 8);
                break;
            case 11:
                result = *(short*)((nint)self + 8) == *(short*)((nint)pSrc + 8);
                break;
            case 13:
                result = *(int*)((nint)self + 8) == *(int*)((nint)pSrc + 8);
                break;
            case 14:
                // Type 14 compares all 16 bytes of the variant, header included, because its value
                // fills the slot.
                result = memcmp((void*)self, (void*)pSrc, 16u) == 0;
                break;
            case 16:
                // One-byte comparison. The other bytes of the slot are ignored, so leftover bytes
                // from earlier values do not affect the result.
                result = *(sbyte*)((nint)self + 8) == *(sbyte*)((nint)pSrc + 8);
                break;
            case 17:
                result = *(byte*)((nint)self + 8) == *(byte*)((nint)pSrc + 8);
                break;
            case 18:
                result = *(ushort*)((nint)self + 8) == *(ushort*)((nint)pSrc + 8);
                break;
            case 19:
                result = *(int*)((nint)self + 8) == *(int*)((nint)pSrc + 8);
                break;
            case 20:
                // Full 8-byte comparison of the value slot.
                result = *(long*)((nint)self + 8) == *(long*)((nint)pSrc + 8);
                break;
            case 21:
                result = *(long*)((nint)self + 8) == *(long*)((nint)pSrc + 8);
                break;
            case 22:
                result = *(int*)((nint)self + 8) == *(int*)((nint)pSrc + 8);
                break;
            case 23:
                result = *(int*)((nint)self + 8) == *(int*)((nint)pSrc + 8);
                break;
            }
        }
        return result;
    }

    /// <summary>
    /// The negation of VariantEquals, so types it rejects are raised here too.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool VariantDiffers(_variant_t* self, tagVARIANT* varSrc)
    {
        bool result = !VariantEquals(self, varSrc);
        return result;
    }

    internal unsafe static int UpdateItem(CItem* self, APIDymosim* pSimulator)
    {
        int result = -2147467259;
        return result;
    }

    /// <summary>
    /// The simulator is not read. The value is stored through SetItemValue with error code 0 and
    /// quality 192.
    /// </summary>
    internal unsafe static int WriteItem(CItem* self, tagVARIANT* pvNewValue, APIDymosim* pSimulator)
    {
        int result = SetItemValue(self, pvNewValue, 0, 192);
        return result;
    }

    internal unsafe static int StoreItemValue(CItem* self, tagVARIANT* pvNewValue)
    {
        int result = SetItemValue(self, pvNewValue, 0, 192);
        return result;
    }

    /// <summary>
    /// Copies the data pointer, the name string at offset 28, and the four link fields at offsets 8
    /// to 24, plus the field at 24. The copy keeps the same links as the original, so it does not
    /// become a separate subtree.
    /// </summary>
    internal unsafe static CItemNode* CopyItemNode(CItemNode* self, CItemNode* other)
    {
        *(int*)((nint)self + 4) = *(int*)((nint)other + 4);
        AssignString((BasicString*)((nint)self + 28), (BasicString*)((nint)other + 28));
        *(int*)((nint)self + 8) = *(int*)((nint)other + 8);
        *(int*)((nint)self + 12) = *(int*)((nint)other + 12);
        *(int*)((nint)self + 16) = *(int*)((nint)other + 16);
        *(int*)((nint)self + 20) = *(int*)((nint)other + 20);
        *(int*)((nint)self + 24) = *(int*)((nint)other + 24);
        CItemNode* result = self;
        return result;
    }

    /// <summary>
    /// A parent value of -65536 means insert at root level. An insert-after value of -65535 means
    /// append after the last peer. A name already present among the target peers returns null and
    /// inserts nothing.
    /// </summary>
    internal unsafe static CItemNode* InsertNode(CItemTree* self, sbyte* pszName, void* pData, CItemNode* hParent, CItemNode* hInsertAfter)
    {
        CItemNode* result;
        if ((nint)hParent != -65536)
        {
            // The duplicate check starts at the parent's first child (offset 20). A parent without
            // children passes null, which FindPeerNode rejects, so no duplicate is found.
            if (0 != (nint)FindPeerNode(self, pszName, (CItemNode*)(*(int*)((nint)hParent + 20))))
            {
                result = null;
            }
            else
            {
                CItemNode* after;
                if ((nint)hInsertAfter != -65535)
                {
                    after = hInsertAfter;
                }
                else
                {
                    // Under a parent, appending goes after the node held at offset 24 of the
                    // parent.
                    after = (CItemNode*)(*(int*)((nint)hParent + 24));
                }
                // InsertChildNode links the new node among the parent's children, using the
                // parent's first-child and last-child slots as list ends.
                result = InsertChildNode(self, pData, pszName, hParent, after);
            }
        }
        else if (0 != (nint)FindPeerNode(self, pszName, GetRootNode(self)))
        {
            result = null;
        }
        else
        {
            CItemNode* after;
            if ((nint)hInsertAfter != -65535)
            {
                after = hInsertAfter;
            }
            else if (*(int*)((nint)self + 4) == 0)
            {
                // An empty tree has no peer to follow.
                after = null;
            }
            else
            {
                after = (CItemNode*)(*(int*)((nint)self + 4));
                // At root level the last peer is found by walking the next-sibling links at offset
                // 12.
                while (*(int*)((nint)after + 12) != 0)
                {
                    after = (CItemNode*)(*(int*)((nint)after + 12));
                }
            }
            // InsertRootNode passes null for the last slot, because the root level keeps only a
            // first pointer at offset 4 of the tree.
            result = InsertRootNode(self, pData, pszName, after);
        }
        return result;
    }

    /// <summary>
    /// Flag bit 1 frees the node after its name is destroyed. DisposeNode passes 1.
    /// </summary>
    internal unsafe static void* DeleteItemNode(CItemNode* self, uint flags)
    {
        DestroyItemNode(self);
        if ((flags & 1) != 0)
        {
            delete((void*)self);
        }
        void* result = (void*)self;
        return result;
    }

    /// <summary>
    /// Reads offset 4 of the tree without validation. It is null for an empty tree.
    /// </summary>
    internal unsafe static CItemNode* GetRootNode(CItemTree* self)
    {
        CItemNode* result = (CItemNode*)(*(int*)((nint)self + 4));
        return result;
    }

    internal unsafe static CItemNode* GetNextSibling(CItemTree* self, CItemNode* hCurrentNode)
    {
        // Each link accessor returns null for a node the tree does not accept, rather than reading
        // through an invalid handle.
        CItemNode* result = (IsValidNode(self, hCurrentNode) != 0) ? ((CItemNode*)(*(int*)((nint)hCurrentNode + 12))) : null;
        return result;
    }

    /// <summary>
    /// Like every accessor here, IsValidNode climbs to the top ancestor and scans the root peers,
    /// so each call costs the node's depth plus the root peer count.
    /// </summary>
    internal unsafe static CItemNode* GetPreviousSibling(CItemTree* self, CItemNode* hCurrentNode)
    {
        CItemNode* result = (IsValidNode(self, hCurrentNode) != 0) ? ((CItemNode*)(*(int*)((nint)hCurrentNode + 16))) : null;
        return result;
    }

    internal unsafe static CItemNode* GetChildNode(CItemTree* self, CItemNode* hCurrentNode)
    {
        CItemNode* result = (IsValidNode(self, hCurrentNode) != 0) ? ((CItemNode*)(*(int*)((nint)hCurrentNode + 20))) : null;
        return result;
    }

    internal unsafe static CItemNode* GetParentNode(CItemTree* self, CItemNode* hCurrentNode)
    {
        CItemNode* result = (IsValidNode(self, hCurrentNode) != 0) ? ((CItemNode*)(*(int*)((nint)hCurrentNode + 8))) : null;
        return result;
    }

    internal unsafe static void* GetNodeData(CItemTree* self, CItemNode* hCurrentNode)
    {
        void* result = (IsValidNode(self, hCurrentNode) != 0) ? ((void*)(*(int*)((nint)hCurrentNode + 4))) : null;
        return result;
    }

    /// <summary>
    /// An invalid handle is ignored without any report, and the data stays unchanged.
    /// </summary>
    internal unsafe static void SetNodeData(CItemTree* self, CItemNode* hCurrentNode, void* pItem)
    {
        if (IsValidNode(self, hCurrentNode) != 0)
        {
            *(int*)((nint)hCurrentNode + 4) = (int)pItem;
        }
    }

    /// <summary>
    /// An unknown path gives null. A node whose data is null looks the same to the caller.
    /// </summary>
    internal unsafe static void* FindItemData(CItemTree* self, sbyte* pszFQNodeName)
    {
        CItemNode* node = FindNodeByPath(self, pszFQNodeName);
        void* result = (node != null) ? ((void*)(*(int*)((nint)node + 4))) : null;
        return result;
    }

    /// <summary>
    /// Searches the whole peer list from any member: first forward from the given node through the
    /// next links (offset 12), then backward through the previous links (offset 16). Names are
    /// compared exactly.
    /// </summary>
    internal unsafe static CItemNode* FindPeerNode(CItemTree* self, sbyte* pszNodeName, CItemNode* hnPeerNode)
    {
        if (IsValidNode(self, hnPeerNode) == 0)
        {
            return null;
        }
        CItemNode* node = hnPeerNode;
        while (node != null)
        {
            if (CompareString((BasicString*)((nint)node + 28), pszNodeName) == 0)
            {
                return node;
            }
            node = (CItemNode*)(*(int*)((nint)node + 12));
        }
        // The backward pass starts at the given node's previous peer, so the given node is not
        // compared twice.
        for (node = (CItemNode*)(*(int*)((nint)hnPeerNode + 16)); node != null; node = (CItemNode*)(*(int*)((nint)node + 16)))
        {
            if (CompareString((BasicString*)((nint)node + 28), pszNodeName) == 0)
            {
                return node;
            }
        }
        return null;
    }

    /// <summary>
    /// Returns whatever SetCurrentNode last stored at offset 8.
    /// </summary>
    internal unsafe static CItemNode* GetCurrentNode(CItemTree* self)
    {
        CItemNode* result = (CItemNode*)(*(int*)((nint)self + 8));
        return result;
    }

    /// <summary>
    /// Starts from success. Only a node that passes validation and is null clears the result. When
    /// the result is set, the node is stored as current.
    /// </summary>
    internal unsafe static int SetCurrentNode(CItemTree* self, CItemNode* hNode)
    {
        int valid = 1;
        if (ValidateNode(self, hNode) != 0)
        {
            if (hNode == null)
            {
                valid = 0;
            }
        }
        if (valid != 0)
        {
            *(int*)((nint)self + 8) = (int)hNode;
        }
        int result = valid;
        return result;
    }

    /// <summary>
    /// Only the node itself is destroyed and freed. Its links are not followed, so its children and
    /// peers are left as they are.
    /// </summary>
    internal unsafe static void DisposeNode(CItemTree* self, CItemNode* node, void* data, int flags)
    {
        if (node != null)
        {
            DeleteItemNode(node, 1u);
        }
    }

    internal unsafe static BasicString* StringAt(Native.StringVector* self, uint _Pos)
    {
        // Out-of-range positions are reported. The element address is first plus position times
        // 28.
        if (_Pos >= StringCount(self))
        {
            _invalid_parameter_noinfo();
        }
        BasicString* result = (BasicString*)(*(int*)((nint)self + 12) + (int)(_Pos * 28u));
        return result;
    }

    internal unsafe static void DestroyOpcCallback(COPCCallback* self)
    {
        DestroyServerCallback((CTKServerCallback*)self);
    }

    internal unsafe static void ReleaseCallbackItems(COPCCallback* self, CTKItem** apItems, uint dwNumItems)
    {
    }

    internal unsafe static int ValidateUser(COPCCallback* self, sbyte* pszUserName, sbyte* pszPassword, uint* pdwUserSID)
    {
        int result = 0;
        return result;
    }

    internal unsafe static void LogoffUser(COPCCallback* self, uint dwUserSID)
    {
    }

    /// <summary>
    /// The head node at offset 24 is the end position.
    /// </summary>
    internal unsafe static Native.ItemMap.iterator* MapEnd(Native.ItemMap* self, Native.ItemMap.iterator* iterator)
    {
        ConstructMapIterator(iterator, (Native.MapNodes._Node*)(*(int*)((nint)self + 24)), self);
        Native.ItemMap.iterator* result = iterator;
        return result;
    }

    internal unsafe static Native.MapEntry* DerefMapConstIterator(Native.ItemMap.const_iterator* self)
    {
        if (!HasContainer((Native._Iterator_base_aux*)self))
        {
            _invalid_parameter_noinfo();
        }
        // The head node at offset 24 is the end position, and dereferencing it is reported.
        if (*(int*)((nint)self + 4) == *(int*)((nint)GetContainer((Native._Iterator_base_aux*)self) + 24))
        {
            _invalid_parameter_noinfo();
        }
        Native.MapEntry* result = NodeValue((Native.MapNodes._Node*)(*(int*)((nint)self + 4)));
        return result;
    }

    /// <summary>
    /// Goes through the same checks as dereferencing, so asking for the entry of the end position
    /// is reported.
    /// </summary>
    internal unsafe static Native.MapEntry* MapEntryPointer(Native.ItemMap.const_iterator* self)
    {
        Native.MapEntry* result = DerefMapConstIterator(self);
        return result;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool MapIteratorsEqual(Native.ItemMap.const_iterator* self, Native.ItemMap.const_iterator* _Right)
    {
        if (!HasContainer((Native._Iterator_base_aux*)self) || !SameContainer((Native._Iterator_base_aux*)self, (Native._Iterator_base_aux*)_Right))
        {
            _invalid_parameter_noinfo();
        }
        bool result = *(int*)((nint)self + 4) == *(int*)((nint)_Right + 4);
        return result;
    }

    internal unsafe static uint ItemCapacity(Native.ItemVector* self)
    {
        uint result = (uint)((*(int*)((nint)self + 12) != 0) ? ((*(int*)((nint)self + 20) - *(int*)((nint)self + 12)) >> 2) : 0);
        return result;
    }

    internal unsafe static CItem** FillItems(Native.ItemVector* self, CItem** _Ptr, uint _Count, CItem** _Val)
    {
        FillItemsChecked(_Ptr, _Count, _Val, (Native.ItemAllocator*)((nint)self + 8), ItemPointerCategory(&_Ptr, &_Ptr), default(Native._Range_checked_iterator_tag));
        CItem** result = (CItem**)((nint)_Ptr + (int)(_Count * 4u));
        return result;
    }

    /// <summary>
    /// The key is the first member of the entry, which starts 12 bytes into the node.
    /// </summary>
    internal unsafe static BasicString* NodeKey(Native.MapNodes._Node* _Pnode)
    {
        BasicString* result = EntryKey(NodeValue(_Pnode));
        return result;
    }

    internal unsafe static Native.MapEntry* NodeValue(Native.MapNodes._Node* _Pnode)
    {
        // The key/value entry starts 12 bytes into a tree node, after the left, parent and right
        // links.
        Native.MapEntry* result = (Native.MapEntry*)((nint)_Pnode + 12);
        return result;
    }

    /// <summary>
    /// Trace with keys a and c: finding b gives lower bound c, and since b &lt; c the result is
    /// end. Finding c gives c, which is not greater, so the iterator points at c.
    /// </summary>
    internal unsafe static Native.ItemMap.iterator* FindInMap(Native.ItemMap* self, Native.ItemMap.iterator* iterator, BasicString* _Keyval)
    {
        Native.MapNodes._Node* node = LowerBound(self, _Keyval);
        // A lower bound with a larger key means the key is absent, so the search gives end.
        if (*IsNil(node) == 0 && CompareKeys((Native.KeyCompare*)((nint)self + 8), _Keyval, NodeKey(node)))
        {
            node = (Native.MapNodes._Node*)(*(int*)((nint)self + 24));
        }
        ConstructMapIterator(iterator, node, self);
        Native.ItemMap.iterator* result = iterator;
        return result;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool CompareKeys(Native.KeyCompare* self, BasicString* _Left, BasicString* _Right)
    {
        bool result = StringLess(_Left, _Right);
        return result;
    }

    internal unsafe static Native.MapNodes._Node* MapIteratorNode(Native.ItemMap.const_iterator* self)
    {
        Native.MapNodes._Node* result = (Native.MapNodes._Node*)(*(int*)((nint)self + 4));
        return result;
    }

    internal unsafe static Native.ItemMap.iterator* ConstructMapIterator(Native.ItemMap.iterator* self, Native.MapNodes._Node* _Pnode, Native.ItemMap* _Plist)
    {
        ConstructMapConstIterator((Native.ItemMap.const_iterator*)self, _Pnode, _Plist);
        return self;
    }

    /// <summary>
    /// Finds the first node whose key is not less than the given key. Nodes with smaller keys send
    /// the search right; any other node becomes the candidate and the search goes left. When no key
    /// qualifies, the head (end) is returned.
    /// </summary>
    internal unsafe static Native.MapNodes._Node* LowerBound(Native.ItemMap* self, BasicString* _Keyval)
    {
        // The root is read through the head's parent link. Trace with root b and left child a,
        // searching a: b is not less than a, so b becomes the bound and the search goes left. a is
        // not less than a, so a becomes the bound, and a nil leaf ends the loop.
        Native.MapNodes._Node* node = (Native.MapNodes._Node*)(*(int*)RootOf(self));
        Native.MapNodes._Node* bound = (Native.MapNodes._Node*)(*(int*)((nint)self + 24));
        // The nil flag is the byte at offset 77 of a node. The head and every empty leaf are nil.
        while (*IsNil(node) == 0)
        {
            if (CompareKeys((Native.KeyCompare*)((nint)self + 8), NodeKey(node), _Keyval))
            {
                node = (Native.MapNodes._Node*)(*(int*)RightOf(node));
                continue;
            }
            bound = node;
            node = (Native.MapNodes._Node*)(*(int*)LeftOf(node));
        }
        Native.MapNodes._Node* result = bound;
        return result;
    }

    internal unsafe static BasicString* EntryKey(Native.MapEntry* _Val)
    {
        BasicString* result = (BasicString*)_Val;
        return result;
    }

    internal unsafe static Native.ItemMap.const_iterator* ConstructMapConstIterator(Native.ItemMap.const_iterator* self, Native.MapNodes._Node* _Pnode, Native.ItemMap* _Plist)
    {
        ConstructMapIteratorBase((Native.MapIteratorBase*)self);
        *(int*)((nint)self + 4) = (int)_Pnode;
        // The node is stored before the map pointer is checked, so an iterator reported for a null
        // map still holds a node.
        if (_Plist == null)
        {
            _invalid_parameter_noinfo();
        }
        AdoptContainer((Native._Iterator_base_aux*)self, (Native._Container_base_aux*)_Plist);
        return self;
    }

    /// <summary>
    /// Distance in 4-byte elements. Trace: 12 bytes apart gives 3.
    /// </summary>
    internal unsafe static int ItemIteratorDistance(Native.ItemConstIterator* self, Native.ItemConstIterator* _Right)
    {
        if (!HasContainer((Native._Iterator_base_aux*)self) || !SameContainer((Native._Iterator_base_aux*)self, (Native._Iterator_base_aux*)_Right))
        {
            _invalid_parameter_noinfo();
        }
        int result = (*(int*)((nint)self + 4) - *(int*)((nint)_Right + 4)) >> 2;
        return result;
    }

    internal unsafe static Native.MapIteratorBase* ConstructMapIteratorBase(Native.MapIteratorBase* self)
    {
        ConstructMapIteratorCore((Native.MapIteratorCore*)self);
        return self;
    }

    internal unsafe static Native.MapIteratorCore* ConstructMapIteratorCore(Native.MapIteratorCore* self)
    {
        ConstructIteratorBase((Native._Iterator_base_aux*)self);
        return self;
    }

    internal unsafe static sbyte* IsNil(Native.MapNodes._Node* _Pnode)
    {
        sbyte* result = (sbyte*)((nint)_Pnode + 77);
        return result;
    }

    /// <summary>
    /// Node layout: left link at offset 0, parent at 4, right at 8, the entry at 12, the color byte
    /// at 76 and the nil byte at 77.
    /// </summary>
    internal unsafe static Native.MapNodes._Node** LeftOf(Native.MapNodes._Node* _Pnode)
    {
        Native.MapNodes._Node** result = (Native.MapNodes._Node**)_Pnode;
        return result;
    }

    internal unsafe static Native.MapNodes._Node** RightOf(Native.MapNodes._Node* _Pnode)
    {
        Native.MapNodes._Node** result = (Native.MapNodes._Node**)((nint)_Pnode + 8);
        return result;
    }

    /// <summary>
    /// The head's parent link holds the root. For an empty map it points back at the head.
    /// </summary>
    internal unsafe static Native.MapNodes._Node** RootOf(Native.ItemMap* self)
    {
        Native.MapNodes._Node** result = ParentOf((Native.MapNodes._Node*)(*(int*)((nint)self + 24)));
        return result;
    }

    internal unsafe static Native.MapNodes._Node** ParentOf(Native.MapNodes._Node* _Pnode)
    {
        Native.MapNodes._Node** result = (Native.MapNodes._Node**)((nint)_Pnode + 4);
        return result;
    }

    /// <summary>
    /// Copies pointer slots with memmove_s through CopyItemsToDest and returns the end of the copy.
    /// </summary>
    internal unsafe static CItem** CopyItems(Native.ItemVector* self, CItem** _First, CItem** _Last, CItem** _Ptr)
    {
        CItem** result = CopyItemsToDest(_First, _Last, _Ptr, (Native.ItemAllocator*)((nint)self + 8), ItemPointerCategory(&_First, &_Last), default(Native._Range_checked_iterator_tag));
        return result;
    }

    internal unsafe static void FillItemsChecked(CItem** _First, uint _Count, CItem** _Val, Native.ItemAllocator* allocator, Native._Scalar_ptr_iterator_tag pointerTag, Native._Range_checked_iterator_tag checkedTag)
    {
        FillItemCount(_First, _Count, _Val, checkedTag);
    }

    /// <summary>
    /// Every slot gets the same pointer value, so all slots refer to one object.
    /// </summary>
    internal unsafe static void FillItemRange(CItem** _First, CItem** _Last, CItem** _Val)
    {
        while ((nint)_First != (nint)_Last)
        {
            *(int*)_First = *(int*)_Val;
            _First = (CItem**)((nint)_First + 4);
        }
    }

    internal unsafe static Native._Undefined_move_tag ItemMoveCategory(CItem*** first)
    {
        return default(Native._Undefined_move_tag);
    }

    /// <summary>
    /// Moving raw pointers is the same as copying them.
    /// </summary>
    internal unsafe static CItem** MoveItems(CItem** _First, CItem** _Last, CItem** _Dest, Native.ItemAllocator* _Al, Native._Undefined_move_tag moveTag, Native._Range_checked_iterator_tag checkedTag)
    {
        CItem** result = CopyItemsToDest(_First, _Last, _Dest, _Al, ItemPointerCategory(&_First, &_Last), checkedTag);
        return result;
    }

    /// <summary>
    /// Trace: 3 items with _Dest d land at d - 12, and d - 12 is returned.
    /// </summary>
    internal unsafe static CItem** CopyItemsBackward(CItem** _First, CItem** _Last, CItem** _Dest, Native.random_access_iterator_tag iteratorTag, Native._Scalar_ptr_iterator_tag pointerTag, Native._Range_checked_iterator_tag checkedTag)
    {
        int count = (int)((nint)_Last - (nint)_First >> 2);
        CItem** destStart = (CItem**)((nint)_Dest - count * 4);
        if (count > 0)
        {
            memmove_s((void*)destStart, (uint)(count * 4), (void*)_First, (uint)(count * 4));
        }
        CItem** result = destStart;
        return result;
    }

    internal unsafe static Native.random_access_iterator_tag* ItemIteratorCategoryOf(Native.random_access_iterator_tag* self, CItem*** first)
    {
        Native.random_access_iterator_tag* result = self;
        return result;
    }

    internal unsafe static void FillItemCount(CItem** _First, uint _Count, CItem** _Val, Native._Range_checked_iterator_tag checkedTag)
    {
        while (_Count > 0)
        {
            *(int*)_First = *(int*)_Val;
            _Count -= 1;
            _First = (CItem**)((nint)_First + 4);
        }
    }

    /// <summary>
    /// Trace: 16 bytes between _First and _Last gives a count of 4, so 16 bytes are moved and _Dest
    /// + 16 is returned.
    /// </summary>
    internal unsafe static CItem** CopyItemsToDest(CItem** _First, CItem** _Last, CItem** _Dest, Native.ItemAllocator* allocator, Native._Scalar_ptr_iterator_tag pointerTag, Native._Range_checked_iterator_tag checkedTag)
    {
        uint count = (uint)((int)((nint)_Last - (nint)_First) >> 2);
        CItem** result;
        CItem** destEnd = (CItem**)((nint)_Dest + (int)(count * 4u));
        if (count > 0u)
        {
            memmove_s((void*)_Dest, count * 4u, (void*)_First, count * 4u);
            result = destEnd;
        }
        else
        {
            result = destEnd;
        }
        return result;
    }

    /// <summary>
    /// Narrow-to-wide conversion uses code page 3 for every string.
    /// </summary>
    internal static uint GetConversionCodePage()
    {
        uint result = 3u;
        return result;
    }

    /// <summary>
    /// Returns null when either buffer is null or the conversion fails. A length of -1 converts
    /// through the terminator, so nChars must also leave room for it.
    /// </summary>
    internal unsafe static ushort* AtlA2WHelper(ushort* lpw, sbyte* lpa, int nChars, uint acp)
    {
        ushort* result;
        if (lpw == null || lpa == null)
        {
            result = null;
        }
        else
        {
            *(short*)lpw = 0;
            // With a length of -1 the returned count includes the terminator, and 0 means failure.
            // nChars is the buffer size in wide characters.
            int converted = MultiByteToWideChar(acp, 0u, lpa, -1, lpw, nChars);
            if (converted == 0)
            {
                result = null;
            }
            else
            {
                result = lpw;
            }
        }
        return result;
    }

    /// <summary>
    /// Takes ownership of an already open key. CloseKey releases it later.
    /// </summary>
    internal unsafe static CKey* ConstructKey(CKey* self, HKEY__* hKey)
    {
        *(int*)self = (int)hKey;
        return self;
    }

    /// <summary>
    /// Closes only a key that is open. The handle is always cleared, so a second close is harmless.
    /// </summary>
    internal unsafe static void CloseKey(CKey* self)
    {
        if (*(int*)self != 0)
        {
            RegCloseKey((HKEY__*)(*(int*)self));
        }
        *(int*)self = 0;
    }

    /// <summary>
    /// Writes the key's default value. The status from SetKeyStringValue is not returned to the
    /// caller.
    /// </summary>
    internal unsafe static void SetKeyValue(CKey* self, sbyte* pszValue)
    {
        SetKeyStringValue(self, 0, pszValue);
    }

    internal unsafe static void DestroyItemMapHolder(Native.ItemMapHolder* self)
    {
        DestroyItemMap((Native.ItemMap*)self);
    }

    /// <summary>
    /// Uses the static registration strings. If any of them is null, the overload returns
    /// E_INVALIDARG without touching the registry.
    /// </summary>
    internal unsafe static int UpdateRegistry(COPCServer* self, [MarshalAs(UnmanagedType.U1)] bool newReg)
    {
        int result = UpdateRegistry(self, pszAPPId, pszCLSID, pszDescr, pszVendor, newReg);
        return result;
    }

    /// <summary>
    /// Only the string at offset 8 is constructed. The 2-byte field at 0 and the 4-byte field at 4
    /// keep whatever they held.
    /// </summary>
    internal unsafe static COPCServer.ITEM_ATTRIBUTES* ConstructItemAttributes(COPCServer.ITEM_ATTRIBUTES* self)
    {
        ConstructString((BasicString*)((nint)self + 8));
        return self;
    }

    internal unsafe static void DestroyItemAttributes(COPCServer.ITEM_ATTRIBUTES* self)
    {
        DestroyString((BasicString*)((nint)self + 8));
    }

    /// <summary>
    /// Copies the 2-byte field at 0 and the 4-byte field at 4, then assigns the string, so self's
    /// string must already be constructed.
    /// </summary>
    internal unsafe static COPCServer.ITEM_ATTRIBUTES* AssignItemAttributes(COPCServer.ITEM_ATTRIBUTES* self, COPCServer.ITEM_ATTRIBUTES* other)
    {
        *(ushort*)self = *(ushort*)other;
        *(int*)((nint)self + 4) = *(int*)((nint)other + 4);
        AssignString((BasicString*)((nint)self + 8), (BasicString*)((nint)other + 8));
        COPCServer.ITEM_ATTRIBUTES* result = self;
        return result;
    }

    /// <summary>
    /// Only control items are looked up. The requested type is ignored, and an ID that names no
    /// control item gives null.
    /// </summary>
    internal unsafe static CItem* LookupItem(COPCServer* self, sbyte* pszItemId, ushort vtRequestedDataType)
    {
        // The control item collection starts 96 bytes into the server object.
        CItem* result = FindControlItem((CControlItems*)((nint)self + 96), pszItemId);
        return result;
    }

    /// <summary>
    /// The head's left link holds the leftmost node. For an empty map that link is the head itself,
    /// so begin equals end.
    /// </summary>
    internal unsafe static Native.ItemMap.iterator* MapBegin(Native.ItemMap* self, Native.ItemMap.iterator* iterator)
    {
        ConstructMapIterator(iterator, (Native.MapNodes._Node*)(*(int*)LeftmostOf(self)), self);
        Native.ItemMap.iterator* result = iterator;
        return result;
    }

    /// <summary>
    /// The count is kept at offset 28. InitializeMap and ClearMap both set it to 0.
    /// </summary>
    internal unsafe static uint MapCount(Native.ItemMap* self)
    {
        uint result = (uint)(*(int*)((nint)self + 28));
        return result;
    }

    /// <summary>
    /// Frees every node, then points root, leftmost and rightmost back at the head and sets the
    /// count to zero, which matches a freshly initialized map.
    /// </summary>
    internal unsafe static void ClearMap(Native.ItemMap* self)
    {
        EraseSubtree(self, (Native.MapNodes._Node*)(*(int*)RootOf(self)));
        *(int*)RootOf(self) = *(int*)((nint)self + 24);
        *(int*)((nint)self + 28) = 0;
        *(int*)LeftmostOf(self) = *(int*)((nint)self + 24);
        *(int*)RightmostOf(self) = *(int*)((nint)self + 24);
    }

    internal unsafe static CControlItem** DerefControlItemIterator(Native.ControlItemIterator* self)
    {
        CControlItem** result = DerefControlItemConstIterator((Native.ControlItemConstIterator*)self);
        return result;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool MapIteratorsDiffer(Native.ItemMap.const_iterator* self, Native.ItemMap.const_iterator* _Right)
    {
        bool result = !MapIteratorsEqual(self, _Right);
        return result;
    }

    internal unsafe static uint VariableCount(Native.VariableVector* self)
    {
        // Variable descriptions are 40 bytes each. For example, 120 bytes between first and last
        // gives 3 descriptions.
        uint result = (uint)((*(int*)((nint)self + 16) - *(int*)((nint)self + 12)) / 40);
        return result;
    }

    /// <summary>
    /// Trace: position 2 gives first + 80. A position at or past the count is reported.
    /// </summary>
    internal unsafe static APIDymosim.VariableDescription* VariableAt(Native.VariableVector* self, uint _Pos)
    {
        if (_Pos >= VariableCount(self))
        {
            _invalid_parameter_noinfo();
        }
        APIDymosim.VariableDescription* result = (APIDymosim.VariableDescription*)(*(int*)((nint)self + 12) + (int)(_Pos * 40u));
        return result;
    }

    /// <summary>
    /// The destructor chain passes through several base levels and ends in DestroyMapAllocBase,
    /// which frees the aux object.
    /// </summary>
    internal unsafe static void DestroyMapDescriptor(Native.MapDescriptor* self)
    {
        DestroyMapStorage((Native.MapStorage*)self);
    }

    internal unsafe static void DestroyEntryList(Native.EntryList* self)
    {
        DestroyEntryListBase((Native.EntryListBase*)self);
    }

    internal unsafe static void DestroyMapStorage(Native.MapStorage* self)
    {
        DestroyMapNodes((Native.MapNodes*)self);
    }

    internal unsafe static void DestroyMapNodes(Native.MapNodes* self)
    {
        DestroyMapNodeBase((Native.MapNodeBase*)self);
    }

    internal unsafe static void DestroyMapNodeBase(Native.MapNodeBase* self)
    {
        DestroyMapAllocBase((Native.MapAllocBase*)self);
    }

    /// <summary>
    /// Recurses only into right subtrees and loops down the left side, so the stack depth follows
    /// right-branch nesting instead of tree size. The next left child is read before the current
    /// node is freed.
    /// </summary>
    internal unsafe static void EraseSubtree(Native.ItemMap* self, Native.MapNodes._Node* _Rootnode)
    {
        Native.MapNodes._Node* node = _Rootnode;
        while (*IsNil(node) == 0)
        {
            EraseSubtree(self, (Native.MapNodes._Node*)(*(int*)RightOf(node)));
            node = (Native.MapNodes._Node*)(*(int*)LeftOf(node));
            // The node freed here is the current one. Its left child was saved on the line above,
            // so the walk continues from there.
            DestroyMapNode((Native.NodeAllocator*)((nint)self + 12), _Rootnode);
            DeallocateMapNode((Native.NodeAllocator*)((nint)self + 12), _Rootnode, 1u);
            _Rootnode = node;
        }
    }

    internal unsafe static Native.MapNodes._Node** LeftmostOf(Native.ItemMap* self)
    {
        Native.MapNodes._Node** result = LeftOf((Native.MapNodes._Node*)(*(int*)((nint)self + 24)));
        return result;
    }

    /// <summary>
    /// The head's right link holds the rightmost node. DecrementMapNode reads it when stepping back
    /// from end.
    /// </summary>
    internal unsafe static Native.MapNodes._Node** RightmostOf(Native.ItemMap* self)
    {
        Native.MapNodes._Node** result = RightOf((Native.MapNodes._Node*)(*(int*)((nint)self + 24)));
        return result;
    }

    internal unsafe static Native.MapEntryAllocator* ConstructMapEntryAllocator(Native.MapEntryAllocator* self)
    {
        return self;
    }

    internal unsafe static Native.ControlItemIterator* IncrementControlItemIterator(Native.ControlItemIterator* self)
    {
        IncrementControlItemConstIterator((Native.ControlItemConstIterator*)self);
        Native.ControlItemIterator* result = self;
        return result;
    }

    internal unsafe static Native.ItemMap.const_iterator* IncrementMapConstIterator(Native.ItemMap.const_iterator* self)
    {
        IncrementMapNode(self);
        Native.ItemMap.const_iterator* result = self;
        return result;
    }

    internal unsafe static Native.MapEntry* DerefMapIterator(Native.ItemMap.iterator* self)
    {
        Native.MapEntry* result = DerefMapConstIterator((Native.ItemMap.const_iterator*)self);
        return result;
    }

    /// <summary>
    /// Variable iterators step by 40 bytes, the size of one description.
    /// </summary>
    internal unsafe static Native.VariableIterator* VariablesBegin(Native.VariableVector* self, Native.VariableIterator* iterator)
    {
        ConstructVariableIterator(iterator, (APIDymosim.VariableDescription*)(*(int*)((nint)self + 12)), (Native._Container_base_aux*)self);
        Native.VariableIterator* result = iterator;
        return result;
    }

    internal unsafe static Native.VariableIterator* VariablesEnd(Native.VariableVector* self, Native.VariableIterator* iterator)
    {
        ConstructVariableIterator(iterator, (APIDymosim.VariableDescription*)(*(int*)((nint)self + 16)), (Native._Container_base_aux*)self);
        Native.VariableIterator* result = iterator;
        return result;
    }

    /// <summary>
    /// Trace with capacity 2: 80 bytes are allocated, first and last start together, and the
    /// storage end is first + 80.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool AllocateVariables(Native.VariableVector* self, uint _Capacity)
    {
        *(int*)((nint)self + 12) = 0;
        *(int*)((nint)self + 16) = 0;
        *(int*)((nint)self + 20) = 0;
        bool result;
        if (_Capacity == 0)
        {
            result = false;
        }
        else
        {
            if (VariableMaxSize(self) < _Capacity)
            {
                ThrowVariablesTooLong();
            }
            else
            {
                *(int*)((nint)self + 12) = (int)AllocateVariableStorage((Native.VariableAllocator*)((nint)self + 8), _Capacity);
                *(int*)((nint)self + 16) = *(int*)((nint)self + 12);
                *(int*)((nint)self + 20) = *(int*)((nint)self + 12) + (int)_Capacity * 40;
            }
            result = true;
        }
        return result;
    }

    /// <summary>
    /// Each description's name string is destroyed before the block is freed. The count passed to
    /// DeallocateVariables is the capacity divided by 40.
    /// </summary>
    internal unsafe static void TidyVariables(Native.VariableVector* self)
    {
        if (*(int*)((nint)self + 12) != 0)
        {
            DestroyVariableRange(self, (APIDymosim.VariableDescription*)(*(int*)((nint)self + 12)), (APIDymosim.VariableDescription*)(*(int*)((nint)self + 16)));
            DeallocateVariables((Native.VariableAllocator*)((nint)self + 8), (APIDymosim.VariableDescription*)(*(int*)((nint)self + 12)), (uint)((*(int*)((nint)self + 20) - *(int*)((nint)self + 12)) / 40));
        }
        *(int*)((nint)self + 12) = 0;
        *(int*)((nint)self + 16) = 0;
        *(int*)((nint)self + 20) = 0;
    }

    [SpecialName]
    internal unsafe static Native.VariableAllocator* ConstructVariableAllocator(Native.VariableAllocator* self, Native.VariableAllocator* other)
    {
        return self;
    }

    /// <summary>
    /// Copy-constructs the string, unlike AssignItemAttributes, which assigns into an existing one.
    /// </summary>
    [SpecialName]
    internal unsafe static COPCServer.ITEM_ATTRIBUTES* ConstructItemAttributes(COPCServer.ITEM_ATTRIBUTES* self, COPCServer.ITEM_ATTRIBUTES* other)
    {
        *(ushort*)self = *(ushort*)other;
        *(int*)((nint)self + 4) = *(int*)((nint)other + 4);
        ConstructString((BasicString*)((nint)self + 8), (BasicString*)((nint)other + 8));
        return self;
    }

    /// <summary>
    /// A new map has one head node flagged nil. Root, leftmost and rightmost all point at the head
    /// and the count is zero, so begin equals end.
    /// </summary>
    internal unsafe static void InitializeMap(Native.ItemMap* self)
    {
        *(int*)((nint)self + 24) = (int)BuildHeadNode(self);
        *IsNil((Native.MapNodes._Node*)(*(int*)((nint)self + 24))) = 1;
        *(int*)RootOf(self) = *(int*)((nint)self + 24);
        *(int*)LeftmostOf(self) = *(int*)((nint)self + 24);
        *(int*)RightmostOf(self) = *(int*)((nint)self + 24);
        *(int*)((nint)self + 28) = 0;
    }

    [SpecialName]
    internal unsafe static Native.MapEntryAllocator* ConstructMapEntryAllocator(Native.MapEntryAllocator* self, Native.MapEntryAllocator* other)
    {
        return self;
    }

    internal unsafe static void DeallocateMapNode(Native.NodeAllocator* self, Native.MapNodes._Node* _Ptr, uint count)
    {
        delete((void*)_Ptr);
    }

    /// <summary>
    /// Destroys the entry in place with flags 0 and leaves the node memory for DeallocateMapNode.
    /// </summary>
    internal unsafe static void DestroyMapNode(Native.NodeAllocator* self, Native.MapNodes._Node* _Ptr)
    {
        DestroyNodeObject(_Ptr);
    }

    internal unsafe static void DestroyNodePointer(Native.NodePointerAllocator* self, Native.MapNodes._Node** _Ptr)
    {
        DestroyNodePointerValue(_Ptr);
    }

    /// <summary>
    /// Leaves the iterator unowned and pointing at no node.
    /// </summary>
    internal unsafe static Native.ItemMap.const_iterator* ConstructMapConstIterator(Native.ItemMap.const_iterator* self)
    {
        ConstructMapIteratorBase((Native.MapIteratorBase*)self);
        *(int*)((nint)self + 4) = 0;
        return self;
    }

    internal unsafe static Native.ItemMap.const_iterator* DecrementMapConstIterator(Native.ItemMap.const_iterator* self)
    {
        DecrementMapNode(self);
        Native.ItemMap.const_iterator* result = self;
        return result;
    }

    /// <summary>
    /// When the node has a right subtree, the successor is the leftmost node of that subtree. Trace
    /// with root b and children a and c: from a, with no right child, the walk reaches b from the
    /// left side and stops there.
    /// </summary>
    internal unsafe static void IncrementMapNode(Native.ItemMap.const_iterator* self)
    {
        if (!HasContainer((Native._Iterator_base_aux*)self))
        {
            _invalid_parameter_noinfo();
        }
        // Stepping from the end is reported.
        if (*IsNil((Native.MapNodes._Node*)(*(int*)((nint)self + 4))) != 0)
        {
            _invalid_parameter_noinfo();
        }
        else if (*IsNil((Native.MapNodes._Node*)(*(int*)RightOf((Native.MapNodes._Node*)(*(int*)((nint)self + 4))))) == 0)
        {
            *(int*)((nint)self + 4) = (int)LeftmostNode((Native.MapNodes._Node*)(*(int*)RightOf((Native.MapNodes._Node*)(*(int*)((nint)self + 4)))));
        }
        else
        {
            Native.MapNodes._Node* parent;
            // Otherwise the walk climbs while coming up from a right child. The first ancestor
            // reached from a left child is the successor. Climbing past the root reaches the head,
            // which is the end position.
            while (true)
            {
                parent = (Native.MapNodes._Node*)(*(int*)ParentOf((Native.MapNodes._Node*)(*(int*)((nint)self + 4))));
                if (*IsNil(parent) != 0 || *(int*)((nint)self + 4) != *(int*)RightOf(parent))
                {
                    break;
                }
                *(int*)((nint)self + 4) = (int)parent;
            }
            *(int*)((nint)self + 4) = (int)parent;
        }
    }

    internal unsafe static uint VariableMaxSize(Native.VariableVector* self)
    {
        uint result = VariableAllocatorMaxSize((Native.VariableAllocator*)((nint)self + 8));
        return result;
    }

    internal unsafe static void DestroyVariableRange(Native.VariableVector* self, APIDymosim.VariableDescription* _First, APIDymosim.VariableDescription* _Last)
    {
        DestroyVariables(_First, _Last, (Native.VariableAllocator*)((nint)self + 8), VariablePointerCategory(&_First, &_Last));
    }

    internal unsafe static void DeallocateVariables(Native.VariableAllocator* self, APIDymosim.VariableDescription* _Ptr, uint count)
    {
        delete((void*)_Ptr);
    }

    internal unsafe static APIDymosim.VariableDescription* AllocateVariableStorage(Native.VariableAllocator* self, uint _Count)
    {
        APIDymosim.VariableDescription* result = AllocateVariableBlock(_Count, 0);
        return result;
    }

    internal unsafe static Native.VariableIterator* ConstructVariableIterator(Native.VariableIterator* self, APIDymosim.VariableDescription* _Ptr, Native._Container_base_aux* _Pvector)
    {
        ConstructVariableIteratorBase((Native.VariableIteratorBase*)self);
        if (_Pvector == null || (uint)(*(int*)((nint)_Pvector + 12)) > (nuint)_Ptr || (nuint)_Ptr > (uint)(*(int*)((nint)_Pvector + 16)))
        {
            _invalid_parameter_noinfo();
        }
        AdoptContainer((Native._Iterator_base_aux*)self, _Pvector);
        *(int*)((nint)self + 4) = (int)_Ptr;
        return self;
    }

    internal unsafe static Native.VariableIteratorBase* ConstructVariableIteratorBase(Native.VariableIteratorBase* self)
    {
        ConstructVariableIteratorCore((Native.VariableIteratorCore*)self);
        return self;
    }

    internal unsafe static Native.VariableIteratorCore* ConstructVariableIteratorCore(Native.VariableIteratorCore* self)
    {
        ConstructIteratorBase((Native._Iterator_base_aux*)self);
        return self;
    }

    /// <summary>
    /// Color byte at offset 76. BuildHeadNode writes 1 for the head.
    /// </summary>
    internal unsafe static sbyte* NodeColor(Native.MapNodes._Node* _Pnode)
    {
        sbyte* result = (sbyte*)((nint)_Pnode + 76);
        return result;
    }

    /// <summary>
    /// The entry allocator sits at offset 20 of the map.
    /// </summary>
    internal unsafe static uint MapMaxSize(Native.ItemMap* self)
    {
        uint result = MapEntryAllocatorMaxSize((Native.MapEntryAllocator*)((nint)self + 20));
        return result;
    }

    /// <summary>
    /// The right child takes the place of _Wherenode, and its left subtree becomes _Wherenode's
    /// right subtree. Parent links are updated on all three sides, and the root is replaced when
    /// _Wherenode was the root. The in-order sequence is unchanged.
    /// </summary>
    internal unsafe static void RotateLeft(Native.ItemMap* self, Native.MapNodes._Node* _Wherenode)
    {
        Native.MapNodes._Node* pivot = (Native.MapNodes._Node*)(*(int*)RightOf(_Wherenode));
        *(int*)RightOf(_Wherenode) = *(int*)LeftOf(pivot);
        // The parent link of a nil leaf is never written, because the head's links hold the
        // leftmost and rightmost nodes.
        if (*IsNil((Native.MapNodes._Node*)(*(int*)LeftOf(pivot))) == 0)
        {
            *(int*)ParentOf((Native.MapNodes._Node*)(*(int*)LeftOf(pivot))) = (int)_Wherenode;
        }
        *(int*)ParentOf(pivot) = *(int*)ParentOf(_Wherenode);
        // Compares with the root read through the head. When _Wherenode is the root, the pivot
        // becomes the new root instead of being linked under a parent.
        if ((nint)_Wherenode != (nint)(nuint)(uint)(*(int*)RootOf(self)))
        {
            if ((nint)_Wherenode != (nint)(nuint)(uint)(*(int*)LeftOf((Native.MapNodes._Node*)(*(int*)ParentOf(_Wherenode)))))
            {
                *(int*)RightOf((Native.MapNodes._Node*)(*(int*)ParentOf(_Wherenode))) = (int)pivot;
            }
            else
            {
                *(int*)LeftOf((Native.MapNodes._Node*)(*(int*)ParentOf(_Wherenode))) = (int)pivot;
            }
        }
        else
        {
            *(int*)RootOf(self) = (int)pivot;
        }
        *(int*)LeftOf(pivot) = (int)_Wherenode;
        *(int*)ParentOf(_Wherenode) = (int)pivot;
    }

    /// <summary>
    /// Walks left links until the left child is nil. The caller must pass a node that is not nil.
    /// </summary>
    internal unsafe static Native.MapNodes._Node* LeftmostNode(Native.MapNodes._Node* _Pnode)
    {
        while (*IsNil((Native.MapNodes._Node*)(*(int*)LeftOf(_Pnode))) == 0)
        {
            _Pnode = (Native.MapNodes._Node*)(*(int*)LeftOf(_Pnode));
        }
        Native.MapNodes._Node* result = _Pnode;
        return result;
    }

    /// <summary>
    /// Mirror of RotateLeft: the left child takes _Wherenode's place, and the left child's right
    /// subtree moves under _Wherenode.
    /// </summary>
    internal unsafe static void RotateRight(Native.ItemMap* self, Native.MapNodes._Node* _Wherenode)
    {
        Native.MapNodes._Node* pivot = (Native.MapNodes._Node*)(*(int*)LeftOf(_Wherenode));
        *(int*)LeftOf(_Wherenode) = *(int*)RightOf(pivot);
        if (*IsNil((Native.MapNodes._Node*)(*(int*)RightOf(pivot))) == 0)
        {
            *(int*)ParentOf((Native.MapNodes._Node*)(*(int*)RightOf(pivot))) = (int)_Wherenode;
        }
        *(int*)ParentOf(pivot) = *(int*)ParentOf(_Wherenode);
        if ((nint)_Wherenode != (nint)(nuint)(uint)(*(int*)RootOf(self)))
        {
            if ((nint)_Wherenode != (nint)(nuint)(uint)(*(int*)RightOf((Native.MapNodes._Node*)(*(int*)ParentOf(_Wherenode)))))
            {
                *(int*)LeftOf((Native.MapNodes._Node*)(*(int*)ParentOf(_Wherenode))) = (int)pivot;
            }
            else
            {
                *(int*)RightOf((Native.MapNodes._Node*)(*(int*)ParentOf(_Wherenode))) = (int)pivot;
            }
        }
        else
        {
            *(int*)RootOf(self) = (int)pivot;
        }
        *(int*)RightOf(pivot) = (int)_Wherenode;
        *(int*)ParentOf(_Wherenode) = (int)pivot;
    }

    /// <summary>
    /// Mirror of IncrementMapNode. When the node has a left subtree, the predecessor is the
    /// rightmost node of that subtree.
    /// </summary>
    internal unsafe static void DecrementMapNode(Native.ItemMap.const_iterator* self)
    {
        if (!HasContainer((Native._Iterator_base_aux*)self))
        {
            _invalid_parameter_noinfo();
        }
        // Stepping back from the end goes to the rightmost node, kept in the head's right link.
        // For an empty map that link is the head itself, and the step is reported.
        if (*IsNil((Native.MapNodes._Node*)(*(int*)((nint)self + 4))) != 0)
        {
            *(int*)((nint)self + 4) = *(int*)RightOf((Native.MapNodes._Node*)(*(int*)((nint)self + 4)));
            if (*IsNil((Native.MapNodes._Node*)(*(int*)((nint)self + 4))) != 0)
            {
                _invalid_parameter_noinfo();
            }
        }
        else if (*IsNil((Native.MapNodes._Node*)(*(int*)LeftOf((Native.MapNodes._Node*)(*(int*)((nint)self + 4))))) == 0)
        {
            *(int*)((nint)self + 4) = (int)RightmostNode((Native.MapNodes._Node*)(*(int*)LeftOf((Native.MapNodes._Node*)(*(int*)((nint)self + 4)))));
        }
        else
        {
            Native.MapNodes._Node* parent;
            while (true)
            {
                parent = (Native.MapNodes._Node*)(*(int*)ParentOf((Native.MapNodes._Node*)(*(int*)((nint)self + 4))));
                // Climbs while coming up from a left child. Reaching the head this way means the
                // iterator was already at the first element.
                if (*IsNil(parent) != 0 || *(int*)((nint)self + 4) != *(int*)LeftOf(parent))
                {
                    break;
                }
                *(int*)((nint)self + 4) = (int)parent;
            }
            if (*IsNil((Native.MapNodes._Node*)(*(int*)((nint)self + 4))) != 0)
            {
                _invalid_parameter_noinfo();
            }
            else
            {
                *(int*)((nint)self + 4) = (int)parent;
            }
        }
    }

    internal unsafe static Native.ItemMap.iterator* DecrementMapIterator(Native.ItemMap.iterator* self)
    {
        DecrementMapConstIterator((Native.ItemMap.const_iterator*)self);
        Native.ItemMap.iterator* result = self;
        return result;
    }

    internal unsafe static uint VariableAllocatorMaxSize(Native.VariableAllocator* self)
    {
        // 107374182 * 40 = 4294967280, the largest count of 40-byte variable descriptions that
        // still fits in 32 bits.
        uint count = 107374182;
        return (0 < count) ? count : 1;
    }

    internal unsafe static Native.MapNodes._Node* RightmostNode(Native.MapNodes._Node* _Pnode)
    {
        while (*IsNil((Native.MapNodes._Node*)(*(int*)RightOf(_Pnode))) == 0)
        {
            _Pnode = (Native.MapNodes._Node*)(*(int*)RightOf(_Pnode));
        }
        Native.MapNodes._Node* result = _Pnode;
        return result;
    }

    internal unsafe static uint MapEntryAllocatorMaxSize(Native.MapEntryAllocator* self)
    {
        // 67108863 * 64 = 4294967232, which still fits in 32 bits.
        uint count = 67108863;
        return (0 < count) ? count : 1;
    }

    /// <summary>
    /// Allocates 80 bytes per node through AllocateMapNodeBlock. The entry is not constructed here.
    /// </summary>
    internal unsafe static Native.MapNodes._Node* AllocateMapNode(Native.NodeAllocator* self, uint _Count)
    {
        Native.MapNodes._Node* result = AllocateMapNodeBlock(_Count, 0);
        return result;
    }

    internal unsafe static void ConstructNodePointer(Native.NodePointerAllocator* self, Native.MapNodes._Node** _Ptr, Native.MapNodes._Node** _Val)
    {
        ConstructNodePointerAt(_Ptr, _Val);
    }

    /// <summary>
    /// The iterators are taken by value, and their raw pointers are used without range checks.
    /// </summary>
    internal unsafe static APIDymosim.VariableDescription* CopyVariables(Native.VariableVector* self, Native.VariableIterator _First, Native.VariableIterator _Last, APIDymosim.VariableDescription* _Ptr)
    {
        APIDymosim.VariableDescription* result = CopyVariablesUnchecked(_First, _Last, _Ptr, (Native.VariableAllocator*)((nint)self + 8));
        return result;
    }

    /// <summary>
    /// Destroys with flags 0, so the node's memory stays allocated.
    /// </summary>
    internal unsafe static void DestroyNodeObject(Native.MapNodes._Node* _Ptr)
    {
        DeleteMapNode(_Ptr, 0u);
    }

    internal unsafe static void DestroyNodePointerValue(Native.MapNodes._Node** _Ptr)
    {
    }

    internal unsafe static Native.AuxAllocator* ConvertVariableAllocator(Native.AuxAllocator* self, Native.VariableAllocator* other)
    {
        return self;
    }

    /// <summary>
    /// Swapping a byte with itself is skipped.
    /// </summary>
    internal unsafe static void SwapBytes(sbyte* _Left, sbyte* _Right)
    {
        // Without the identity check the swap would still leave the byte unchanged, so the check
        // only saves the writes.
        if ((nint)_Left != (nint)_Right)
        {
            sbyte saved = *_Left;
            *_Left = *_Right;
            *_Right = saved;
        }
    }

    internal unsafe static Native.NodePointerAllocator* ConvertNodePointerAllocator(Native.NodePointerAllocator* self, Native.MapEntryAllocator* other)
    {
        return self;
    }

    internal unsafe static Native.NodeAllocator* ConvertNodeAllocator(Native.NodeAllocator* self, Native.MapEntryAllocator* other)
    {
        return self;
    }

    internal unsafe static void ConstructNodePointerAt(Native.MapNodes._Node** _Ptr, Native.MapNodes._Node** _Val)
    {
        void* value = (void*)_Ptr;
        // Constructs in place at _Ptr. No memory is allocated, and the null check only guards the
        // placement result.
        Native.MapNodes._Node** ptr = (Native.MapNodes._Node**)@new(4u, value);
        if (ptr != null)
        {
            *(int*)ptr = *(int*)_Val;
        }
    }

    internal unsafe static Native.AuxAllocator* ConvertMapEntryAllocator(Native.AuxAllocator* self, Native.MapEntryAllocator* other)
    {
        return self;
    }

    /// <summary>
    /// EraseSubtree destroys through the flags-0 path and then frees the node separately with
    /// DeallocateMapNode.
    /// </summary>
    internal unsafe static void* DeleteMapNode(Native.MapNodes._Node* self, uint flags)
    {
        DestroyMapNodeValue(self);
        if ((flags & 1) != 0)
        {
            delete((void*)self);
        }
        void* result = (void*)self;
        return result;
    }

    /// <summary>
    /// The entry lives 12 bytes into the node, after the three link fields.
    /// </summary>
    internal unsafe static void DestroyMapNodeValue(Native.MapNodes._Node* self)
    {
        DestroyMapEntry((Native.MapEntry*)((nint)self + 12));
    }

    internal unsafe static Native._Nonscalar_ptr_iterator_tag VariablePointerCategory(APIDymosim.VariableDescription** first, APIDymosim.VariableDescription** last)
    {
        return default(Native._Nonscalar_ptr_iterator_tag);
    }

    /// <summary>
    /// Destroys each description in place, stepping 40 bytes.
    /// </summary>
    internal unsafe static void DestroyVariables(APIDymosim.VariableDescription* _First, APIDymosim.VariableDescription* _Last, Native.VariableAllocator* _Al, Native._Nonscalar_ptr_iterator_tag pointerTag)
    {
        while ((nint)_First != (nint)_Last)
        {
            DestroyVariableAt(_Al, _First);
            _First = (APIDymosim.VariableDescription*)((nint)_First + 40);
        }
    }

    internal unsafe static void DestroyVariableAt(Native.VariableAllocator* self, APIDymosim.VariableDescription* _Ptr)
    {
        DestroyVariableObject(_Ptr);
    }

    /// <summary>
    /// The Different tag selects the overload that reads the iterator's pointer at offset 4 rather
    /// than its first field.
    /// </summary>
    internal unsafe static APIDymosim.VariableDescription* UncheckedVariablePointer(Native.VariableIterator* _It)
    {
        APIDymosim.VariableDescription* result = UncheckedVariablePointer(_It, default(Native._Different_checked_iterator_base_type_tag));
        return result;
    }

    internal unsafe static Native._Nonscalar_ptr_iterator_tag VariableIteratorCategory(Native.VariableIterator* first, APIDymosim.VariableDescription** last)
    {
        return default(Native._Nonscalar_ptr_iterator_tag);
    }

    internal unsafe static void DestroyVariableObject(APIDymosim.VariableDescription* _Ptr)
    {
        DeleteVariable(_Ptr, 0u);
    }

    internal unsafe static void* DeleteVariable(APIDymosim.VariableDescription* self, uint flags)
    {
        DestroyVariable(self);
        if ((flags & 1) != 0)
        {
            delete((void*)self);
        }
        void* result = (void*)self;
        return result;
    }

    /// <summary>
    /// Only the name string owns storage. The three 4-byte fields need no cleanup.
    /// </summary>
    internal unsafe static void DestroyVariable(APIDymosim.VariableDescription* self)
    {
        DestroyString((BasicString*)self);
    }

    /// <summary>
    /// Copy-constructs into raw storage through ConstructVariableCopy.
    /// </summary>
    internal unsafe static void ConstructVariableAt(Native.VariableAllocator* self, APIDymosim.VariableDescription* _Ptr, APIDymosim.VariableDescription* _Val)
    {
        ConstructVariableCopy(_Ptr, _Val);
    }

    internal unsafe static APIDymosim.VariableDescription* UncheckedVariablePointer(Native.VariableIterator* _It, Native._Different_checked_iterator_base_type_tag checkedTag)
    {
        APIDymosim.VariableDescription* result = VariableIteratorPointer(_It);
        return result;
    }

    internal unsafe static APIDymosim.VariableDescription* VariableIteratorPointer(Native.VariableIterator* self)
    {
        APIDymosim.VariableDescription* result = (APIDymosim.VariableDescription*)(*(int*)((nint)self + 4));
        return result;
    }

    /// <summary>
    /// A zero handle means no open key, so CloseKey skips RegCloseKey.
    /// </summary>
    internal unsafe static CKey* ConstructKey(CKey* self)
    {
        *(int*)self = 0;
        return self;
    }
}
