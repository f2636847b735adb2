// Native C++ classes of the module, as the compiler laid them out for 32-bit code. Each
// struct only fixes a size: Module1 reaches the fields through pointer offsets.
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

/// <summary>
/// These structs have no fields, so Size alone sets their size. sizeof in unsafe code and
/// Marshal.SizeOf both return it, and pointer arithmetic steps by it. For example, on a CItem* p,
/// the expression p + 3 lands 3 × 76 = 228 bytes past p. A Size that differs from the native class
/// moves every offset computed this way onto the wrong bytes.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 76)]
[NativeCppClass]
internal struct CItem { }

/// <summary>
/// Same 76 bytes as CItem, so pointers to either type step through memory by the same amount. The
/// two Size values are independent, and changing one leaves the other as it is.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 76)]
[NativeCppClass]
internal struct CControlItem { }

[StructLayout(LayoutKind.Sequential, Size = 56)]
[NativeCppClass]
internal struct CItemNode { }

/// <summary>
/// 12 bytes is three 4-byte words in 32-bit code.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 12)]
[NativeCppClass]
internal struct CItemTree { }

/// <summary>
/// A Size of 4, used here and on many types below, gives exactly the room of one 32-bit pointer or
/// integer. No more than that can sit inside such a type.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 4)]
[NativeCppClass]
internal struct CAPIOPCServer { }

/// <summary>
/// 108 bytes, the second largest size in this file after COPCServer.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 108)]
[NativeCppClass]
internal struct CHierBrowser { }

[StructLayout(LayoutKind.Sequential, Size = 4)]
[NativeCppClass]
internal struct COPCCallback { }

[StructLayout(LayoutKind.Sequential, Size = 4)]
[NativeCppClass]
internal struct CTKItem { }

[StructLayout(LayoutKind.Sequential, Size = 4)]
[NativeCppClass]
internal struct CTKServerCallback { }

[StructLayout(LayoutKind.Sequential, Size = 4)]
[NativeCppClass]
internal struct CTKServerInterface { }

[StructLayout(LayoutKind.Sequential, Size = 4)]
[NativeCppClass]
internal struct CTKBrowser { }

[StructLayout(LayoutKind.Sequential, Size = 4)]
[NativeCppClass]
internal struct StringRoot { }

[StructLayout(LayoutKind.Sequential, Size = 4)]
[NativeCppClass]
internal struct CKey { }

/// <summary>
/// 16 bytes, the same as tagVARIANT below, so an array of either type has the same stride.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 16)]
[NativeCppClass]
internal struct _variant_t { }

[StructLayout(LayoutKind.Sequential, Size = 16)]
[NativeCppClass]
internal struct tagVARIANT { }

[StructLayout(LayoutKind.Sequential, Size = 36)]
[NativeCppClass]
internal struct tagOPCITEMVQT { }

/// <summary>
/// Windows declares strict handle types as a struct holding one int, which is why this is 4 bytes.
/// An HKEY is a pointer to it, and its fields are never read.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 4)]
[NativeCppClass]
internal struct HKEY__ { }

[StructLayout(LayoutKind.Sequential, Size = 4)]
[NativeCppClass]
internal struct HINSTANCE__ { }

/// <summary>
/// 16 bytes are one 4-byte field, two 2-byte fields and an 8-byte array: 4 + 2 + 2 + 8.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 16)]
[NativeCppClass]
internal struct _GUID { }

/// <summary>
/// In 32-bit code this Windows structure holds six 4-byte fields, which gives 6 × 4 = 24.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 24)]
[NativeCppClass]
internal struct _RTL_CRITICAL_SECTION { }

/// <summary>
/// Two 32-bit halves of one 64-bit count make 8 bytes.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 8)]
[NativeCppClass]
internal struct _FILETIME { }

/// <summary>
/// A 4-byte length, a 4-byte pointer and a 4-byte BOOL give 12 bytes in 32-bit code.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 12)]
[NativeCppClass]
internal struct _SECURITY_ATTRIBUTES { }

/// <summary>
/// Two 32-bit pointers, to the exception record and the context record, make 8 bytes.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 8)]
[NativeCppClass]
internal struct _EXCEPTION_POINTERS { }

[StructLayout(LayoutKind.Sequential, Size = 16)]
[NativeCppClass]
internal struct _s__ThrowInfo { }

[StructLayout(LayoutKind.Sequential, Size = 16)]
[NativeCppClass]
internal struct _com_error { }

/// <summary>
/// The 24 bytes cover only this type's own layout. The ten 76-byte types nested below are separate
/// types, not fields, so nesting adds nothing to this size and only scopes their names.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 24)]
[NativeCppClass]
internal struct CControlItems
{
    /// <summary>
    /// Each of the ten nested types here is 76 bytes, the same as CItem and CControlItem. Offsets
    /// computed for one therefore step the same way for all of them.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Size = 76)]
    [NativeCppClass]
    internal struct C_Run { }

    [StructLayout(LayoutKind.Sequential, Size = 76)]
    [NativeCppClass]
    internal struct C_Stop { }

    [StructLayout(LayoutKind.Sequential, Size = 76)]
    [NativeCppClass]
    internal struct C_Pause { }

    [StructLayout(LayoutKind.Sequential, Size = 76)]
    [NativeCppClass]
    internal struct C_Realtime { }

    [StructLayout(LayoutKind.Sequential, Size = 76)]
    [NativeCppClass]
    internal struct C_Initialized { }

    [StructLayout(LayoutKind.Sequential, Size = 76)]
    [NativeCppClass]
    internal struct C_Status { }

    [StructLayout(LayoutKind.Sequential, Size = 76)]
    [NativeCppClass]
    internal struct C_Initialize { }

    [StructLayout(LayoutKind.Sequential, Size = 76)]
    [NativeCppClass]
    internal struct C_Time { }

    [StructLayout(LayoutKind.Sequential, Size = 76)]
    [NativeCppClass]
    internal struct C_Delay { }

    [StructLayout(LayoutKind.Sequential, Size = 76)]
    [NativeCppClass]
    internal struct C_tScale { }
}

/// <summary>
/// At 896 bytes this is the largest type in the file. The 36-byte ITEM_ATTRIBUTES nested in it is a
/// separate type and is not part of those 896 bytes.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 896)]
[NativeCppClass]
internal struct COPCServer
{
    [StructLayout(LayoutKind.Sequential, Size = 36)]
    [NativeCppClass]
    internal struct ITEM_ATTRIBUTES { }
}

/// <summary>
/// The outer type has room for one 32-bit word, while its nested VariableDescription is 40 bytes. A
/// 40-byte value therefore cannot lie inside a 4-byte APIDymosim.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 4)]
[NativeCppClass]
internal struct APIDymosim
{
    [StructLayout(LayoutKind.Sequential, Size = 40)]
    [NativeCppClass]
    internal struct VariableDescription { }
}

[StructLayout(LayoutKind.Sequential, Size = 4)]
[NativeCppClass]
internal struct CCache
{
    [StructLayout(LayoutKind.Sequential, Size = 4)]
    [NativeCppClass]
    internal struct CLock { }
}

/// <summary>
/// 4 bytes cannot hold the 12-byte Data_t nested below. Any Data_t a _bstr_t refers to must
/// therefore lie elsewhere, reached through a 32-bit pointer.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 4)]
[NativeCppClass]
internal struct _bstr_t
{
    [StructLayout(LayoutKind.Sequential, Size = 12)]
    [NativeCppClass]
    internal struct Data_t { }
}

/// <summary>
/// A static class cannot be instantiated. It only groups the nested type names under the ATL
/// prefix.
/// </summary>
internal static class ATL
{
    /// <summary>
    /// 24 bytes, equal to _RTL_CRITICAL_SECTION above.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct CComCriticalSection { }

    /// <summary>
    /// An empty C++ class still occupies 1 byte, because every complete object must have a nonzero
    /// size. Size 1 mirrors that rule.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Size = 1)]
    [NativeCppClass]
    internal struct CAtlReleaseManagedClassFactories { }
}

internal static class CrtDetails
{
    internal static class Progress
    {
        /// <summary>
        /// The members take 0, 1 and 2 in the declared order. Reordering or inserting a member
        /// changes the numbers stored for the later ones.
        /// </summary>
        internal enum State
        {
            NotStarted,
            Started,
            Finished
        }
    }

    [StructLayout(LayoutKind.Sequential, Size = 4)]
    [NativeCppClass]
    internal struct LanguageSupport { }

    [StructLayout(LayoutKind.Sequential, Size = 1)]
    [NativeCppClass]
    internal struct ThisModule { }
}

/// <summary>
/// The implicit values are uninitialized 0, initializing 1 and initialized 2. The default value of
/// this enum is therefore uninitialized.
/// </summary>
internal enum __enative_startup_state
{
    uninitialized,
    initializing,
    initialized
}

/// <summary>
/// Counting starts at 1, so RUNNING is 1, FAILED 2, NOCONFIG 3, SUSPENDED 4 and TEST 5, matching
/// the OPC standard codes. The default value 0 names no member.
/// </summary>
internal enum tagOPCSERVERSTATE
{
    OPC_STATUS_RUNNING = 1,
    OPC_STATUS_FAILED,
    OPC_STATUS_NOCONFIG,
    OPC_STATUS_SUSPENDED,
    OPC_STATUS_TEST
}

/// <summary>
/// HIERARCHIAL is 1 and FLAT follows as 2. As above, 0 names no member.
/// </summary>
internal enum tagOPCNAMESPACETYPE
{
    OPC_NS_HIERARCHIAL = 1,
    OPC_NS_FLAT
}

internal static class Native
{
    [StructLayout(LayoutKind.Sequential, Size = 12)]
    [NativeCppClass]
    internal struct exception { }

    /// <summary>
    /// The C++ standard derives logic_error from exception. The 40 bytes here therefore include the
    /// 12-byte exception part plus 28 more.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Size = 40)]
    [NativeCppClass]
    internal struct logic_error { }

    [StructLayout(LayoutKind.Sequential, Size = 4)]
    [NativeCppClass]
    internal struct _Container_base_aux { }

    [StructLayout(LayoutKind.Sequential, Size = 4)]
    [NativeCppClass]
    internal struct _Iterator_base_aux { }

    [StructLayout(LayoutKind.Sequential, Size = 4)]
    [NativeCppClass]
    internal struct _Aux_cont { }

    /// <summary>
    /// 24 bytes are six 32-bit words. All four vector types share this size, as do the holder types
    /// further down.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct ItemVector { }

    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct ControlItemVector { }

    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct StringVector { }

    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct VariableVector { }

    /// <summary>
    /// An iterator takes two 32-bit words, 8 bytes, while each base and core type below takes one.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct ItemIterator { }

    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct ItemConstIterator { }

    [StructLayout(LayoutKind.Sequential, Size = 4)]
    [NativeCppClass]
    internal struct ItemIteratorBase { }

    [StructLayout(LayoutKind.Sequential, Size = 4)]
    [NativeCppClass]
    internal struct ItemIteratorCore { }

    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct ItemHolder { }

    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct ItemHolderBase { }

    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct ControlItemIterator { }

    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct ControlItemConstIterator { }

    [StructLayout(LayoutKind.Sequential, Size = 4)]
    [NativeCppClass]
    internal struct ControlItemIteratorBase { }

    [StructLayout(LayoutKind.Sequential, Size = 4)]
    [NativeCppClass]
    internal struct ControlItemIteratorCore { }

    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct ControlItemHolder { }

    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct ControlItemHolderBase { }

    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct StringIterator { }

    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct StringConstIterator { }

    [StructLayout(LayoutKind.Sequential, Size = 4)]
    [NativeCppClass]
    internal struct StringIteratorBase { }

    [StructLayout(LayoutKind.Sequential, Size = 4)]
    [NativeCppClass]
    internal struct StringIteratorCore { }

    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct StringHolder { }

    [StructLayout(LayoutKind.Sequential, Size = 24)]
    [NativeCppClass]
    internal struct StringHolderBase { }

    [StructLayout(LayoutKind.Sequential, Size = 8)]
    [NativeCppClass]
    internal struct VariableIterator { }

    [StructLayout(LayoutKind.Sequential, Size = 4)]
    [NativeCppClass]
    internal struct VariableIteratorBase { }

    [StructLayout(LayoutKind.Sequential, Size = 4)]
    [NativeCppClass]
    internal struct VariableIteratorCore { }

    /// <summary>
    /// Each entry takes 64 bytes, so p + 1 on a MapEntry* advances 64 bytes.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Size = 64)]
    [NativeCppClass]
    internal struct MapEntry { }

    [StructLayout(LayoutKind.Sequential, Size = 4)]
    [NativeCppClass]
    internal struct MapIteratorBase { }

    [StructLayout(LayoutKind.Sequential, Size = 4)]
    [NativeCppClass]
    internal struct MapIteratorCore { }

    [StructLayout(LayoutKind.Sequential, Size = 32)]
    [NativeCppClass]
    internal struct ItemMapHolder { }

    [StructLayout(LayoutKind.Sequential, Size = 32)]
    [NativeCppClass]
    internal struct MapDescriptor { }

    [StructLayout(LayoutKind.Sequential, Size = 32)]
    [NativeCppClass]
    internal struct MapStorage { }

    [StructLayout(LayoutKind.Sequential, Size = 32)]
    [NativeCppClass]
    internal struct MapNodeBase { }

    [StructLayout(LayoutKind.Sequential, Size = 32)]
    [NativeCppClass]
    internal struct MapAllocBase { }

    [StructLayout(LayoutKind.Sequential, Size = 32)]
    [NativeCppClass]
    internal struct EntryList { }

    [StructLayout(LayoutKind.Sequential, Size = 32)]
    [NativeCppClass]
    internal struct EntryListBase { }

    /// <summary>
    /// The allocator, comparer and tag types from here on carry no data. Each is 1 byte for the
    /// same nonzero-size rule as the empty ATL type.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Size = 1)]
    [NativeCppClass]
    internal struct ItemAllocator { }

    [StructLayout(LayoutKind.Sequential, Size = 1)]
    [NativeCppClass]
    internal struct ControlItemAllocator { }

    [StructLayout(LayoutKind.Sequential, Size = 1)]
    [NativeCppClass]
    internal struct StringAllocator { }

    [StructLayout(LayoutKind.Sequential, Size = 1)]
    [NativeCppClass]
    internal struct VariableAllocator { }

    [StructLayout(LayoutKind.Sequential, Size = 1)]
    [NativeCppClass]
    internal struct MapEntryAllocator { }

    [StructLayout(LayoutKind.Sequential, Size = 1)]
    [NativeCppClass]
    internal struct AuxAllocator { }

    [StructLayout(LayoutKind.Sequential, Size = 1)]
    [NativeCppClass]
    internal struct NodeAllocator { }

    [StructLayout(LayoutKind.Sequential, Size = 1)]
    [NativeCppClass]
    internal struct NodePointerAllocator { }

    [StructLayout(LayoutKind.Sequential, Size = 1)]
    [NativeCppClass]
    internal struct KeyCompare { }

    [StructLayout(LayoutKind.Sequential, Size = 1)]
    [NativeCppClass]
    internal struct random_access_iterator_tag { }

    [StructLayout(LayoutKind.Sequential, Size = 1)]
    [NativeCppClass]
    internal struct forward_iterator_tag { }

    [StructLayout(LayoutKind.Sequential, Size = 1)]
    [NativeCppClass]
    internal struct _Scalar_ptr_iterator_tag { }

    [StructLayout(LayoutKind.Sequential, Size = 1)]
    [NativeCppClass]
    internal struct _Nonscalar_ptr_iterator_tag { }

    [StructLayout(LayoutKind.Sequential, Size = 1)]
    [NativeCppClass]
    internal struct _Range_checked_iterator_tag { }

    [StructLayout(LayoutKind.Sequential, Size = 1)]
    [NativeCppClass]
    internal struct _Unchanged_checked_iterator_base_type_tag { }

    [StructLayout(LayoutKind.Sequential, Size = 1)]
    [NativeCppClass]
    internal struct _Different_checked_iterator_base_type_tag { }

    [StructLayout(LayoutKind.Sequential, Size = 1)]
    [NativeCppClass]
    internal struct _Undefined_move_tag { }

    [StructLayout(LayoutKind.Sequential, Size = 1)]
    [NativeCppClass]
    internal struct _Swap_move_tag { }

    /// <summary>
    /// ItemMap has the same 32 bytes as ItemMapHolder, MapDescriptor, MapStorage, MapNodeBase,
    /// MapAllocBase, EntryList and EntryListBase. Its nested iterators take two words each.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Size = 32)]
    [NativeCppClass]
    internal struct ItemMap
    {
        [StructLayout(LayoutKind.Sequential, Size = 8)]
        [NativeCppClass]
        internal struct iterator { }

        [StructLayout(LayoutKind.Sequential, Size = 8)]
        [NativeCppClass]
        internal struct const_iterator { }
    }

    [StructLayout(LayoutKind.Sequential, Size = 32)]
    [NativeCppClass]
    internal struct MapNodes
    {
        /// <summary>
        /// At 80 bytes a node is 16 bytes larger than a 64-byte MapEntry. Pointer steps over nodes
        /// must therefore use this size, not the entry size.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Size = 80)]
        [NativeCppClass]
        internal struct _Node { }
    }
}
