using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Threading;
using StandardLibrary;

internal partial class Module1
{
    internal const int E_INVALIDARG = -2147024809;

    internal static int domainCount;

    // uint.MaxValue until the loader records a reason; IsProcessDetaching reads it that way.
    internal static uint __native_dllmain_reason = uint.MaxValue;

    internal static uint __native_vcclrit_reason = uint.MaxValue;

    internal static __enative_startup_state __native_startup_state;

    internal static bool defaultDomainInitialized;

    internal static bool otherDomainInitialized;

    internal static bool crtStarted;

    [FixedAddressValueType]
    internal static uint exitListSize;

    [FixedAddressValueType]
    internal unsafe static delegate*<void>* exitListBegin;

    [FixedAddressValueType]
    internal unsafe static delegate*<void>* exitListEnd;

    // The server's registration strings. Their values are not part of this code.
    internal unsafe static sbyte* pszAPPId;

    internal unsafe static sbyte* pszCLSID;

    internal unsafe static sbyte* pszDescr;

    internal unsafe static sbyte* pszVendor;

    // The throw description that _CxxThrowException receives for a length error.
    [FixedAddressValueType]
    internal static _s__ThrowInfo lengthErrorThrowInfo;

    internal static bool IsDefaultDomain()
    {
        return AppDomain.CurrentDomain.IsDefaultAppDomain();
    }

    internal static bool IsNonDefaultDomain()
    {
        return !IsDefaultDomain();
    }

    /// <summary>
    /// The load stages in order. The error text is set before each, so a failure names its stage.
    /// Native startup runs only where IsInitializationNeeded says so, and the unload handler is
    /// marked registered last, so OnAppDomainUnload does nothing for a partial load.
    /// </summary>
    internal unsafe static void InitializeModuleParts(CrtDetails.LanguageSupport* self)
    {
        SetRootText((StringRoot*)self, "The C++ module failed to load during appdomain initialization.\n");
        _initatexit_app_domain();
        if (IsInitializationNeeded())
        {
            InitializeDefaultAppDomain(self);
        }
        RegisterUnloadEvents(self);
        unloadRegistered = 1;
    }

    /// <summary>
    /// Starts native code once per process, whichever domain comes first, then marks the calling
    /// domain as initialized. RunExitCallbacks undoes both.
    /// </summary>
    internal static void InitializeDefaultDomainCore()
    {
        if (__native_startup_state == __enative_startup_state.uninitialized)
        {
            __native_startup_state = __enative_startup_state.initializing;
            _initatexit_m();
            __native_startup_state = __enative_startup_state.initialized;
            crtStarted = true;
        }
        if (IsDefaultDomain())
        {
            defaultDomainInitialized = true;
        }
        else
        {
            otherDomainInitialized = true;
        }
    }

    /// <summary>
    /// Runs when the last domain unloads: the process exit list, then the CRT teardown.
    /// </summary>
    internal unsafe static void FinalizeModule()
    {
        RunExitCallbacks(null);
    }

    internal unsafe static void _app_exit_callback()
    {
        RunExitList(ref __onexitbegin_app_domain, ref __onexitend_app_domain);
    }

    internal unsafe static void _exit_callback()
    {
        RunExitList(ref exitListBegin, ref exitListEnd);
    }

    /// <summary>
    /// Calls the entries of an exit list newest first, then frees the list and releases the handle
    /// that its _initatexit call acquired. Both ends are stored encoded, and so is each entry. A
    /// list that was never set up (still null) or was already run (encoded null) is left alone.
    /// </summary>
    internal unsafe static void RunExitList(ref delegate*<void>* begin, ref delegate*<void>* end)
    {
        delegate*<void>* first = (begin != null) ? ((delegate*<void>*)_decode_pointer(begin)) : null;
        if (first != null)
        {
            delegate*<void>* last = (delegate*<void>*)_decode_pointer(end);
            while (last > first)
            {
                last--;
                delegate*<void> entry = (delegate*<void>)_decode_pointer(*last);
                if (entry != null)
                {
                    entry();
                }
            }
            Marshal.FreeHGlobal(new IntPtr(first));
            begin = (delegate*<void>*)_encoded_null();
            end = begin;
            ReleaseHandle();
        }
    }

    internal static object GetHandleTarget()
    {
        ValueType handle = GetManagedHandle();
        return (handle != null) ? ((GCHandle)handle).Target : null;
    }

    /// <summary>
    /// Stores the object in the managed handle, making the handle first when there is none.
    /// </summary>
    internal unsafe static void SetHandleTarget(object target)
    {
        if (managedHandle == null)
        {
            managedHandle = GCHandle.ToIntPtr(GCHandle.Alloc(target)).ToPointer();
        }
        else
        {
            GCHandle handle = GCHandle.FromIntPtr(new IntPtr(managedHandle));
            handle.Target = target;
        }
    }

    internal unsafe static void FreeManagedHandle()
    {
        if (managedHandle != null)
        {
            GCHandle.FromIntPtr(new IntPtr(managedHandle)).Free();
            managedHandle = null;
        }
    }

    /// <summary>
    /// The iterator's first field points at the container's aux object, whose first field is the
    /// container itself.
    /// </summary>
    internal unsafe static Native._Container_base_aux* GetContainer(Native._Iterator_base_aux* self)
    {
        return GetAuxContainer((Native._Aux_cont*)(*(int*)self));
    }

    internal unsafe static CItem** AllocateItemBlock(uint _Count, int hint)
    {
        return (CItem**)@new(_Count * 4u);
    }

    internal unsafe static CControlItem** AllocateControlItemBlock(uint _Count, int hint)
    {
        return (CControlItem**)@new(_Count * 4u);
    }

    internal unsafe static BasicString* AllocateStringBlock(uint _Count, int hint)
    {
        return (BasicString*)@new(_Count * 28u);
    }

    internal unsafe static APIDymosim.VariableDescription* AllocateVariableBlock(uint _Count, int hint)
    {
        return (APIDymosim.VariableDescription*)@new(_Count * 40u);
    }

    internal unsafe static Native.MapNodes._Node* AllocateMapNodeBlock(uint _Count, int hint)
    {
        return (Native.MapNodes._Node*)@new(_Count * 80u);
    }

    internal unsafe static Native._Aux_cont* AllocateAuxBlock(uint _Count, int hint)
    {
        return (Native._Aux_cont*)@new(_Count * 4u);
    }

    internal static void ThrowItemsTooLong()
    {
        ThrowLengthError("vector<T> too long");
    }

    internal static void ThrowControlItemsTooLong()
    {
        ThrowLengthError("vector<T> too long");
    }

    internal static void ThrowStringsTooLong()
    {
        ThrowLengthError("vector<T> too long");
    }

    internal static void ThrowVariablesTooLong()
    {
        ThrowLengthError("vector<T> too long");
    }

    /// <summary>
    /// Throws a native length error: a logic_error whose message string sits 12 bytes in, where
    /// LogicErrorText reads it.
    /// </summary>
    internal unsafe static void ThrowLengthError(string text)
    {
        IntPtr ansi = Marshal.StringToHGlobalAnsi(text);
        Native.logic_error* error = (Native.logic_error*)@new(40u);
        ConstructException((Native.exception*)error);
        ConstructString((BasicString*)((nint)error + 12), (sbyte*)ansi.ToPointer());
        Marshal.FreeHGlobal(ansi);
        fixed (_s__ThrowInfo* info = &lengthErrorThrowInfo)
        {
            _CxxThrowException(error, info);
        }
    }

    /// <summary>
    /// Copy-constructs a string in place at _Ptr, which holds no string yet.
    /// </summary>
    internal unsafe static void ConstructStringCopy(BasicString* _Ptr, BasicString* _Val)
    {
        BasicString* ptr = (BasicString*)@new(28u, _Ptr);
        if (ptr != null)
        {
            ConstructString(ptr, _Val);
        }
    }

    /// <summary>
    /// A variable description is its name string followed by three 4-byte fields at offsets 28 to
    /// 36. The copy is constructed in place at _Ptr.
    /// </summary>
    internal unsafe static void ConstructVariableCopy(APIDymosim.VariableDescription* _Ptr, APIDymosim.VariableDescription* _Val)
    {
        APIDymosim.VariableDescription* ptr = (APIDymosim.VariableDescription*)@new(40u, _Ptr);
        if (ptr != null)
        {
            ConstructString((BasicString*)ptr, (BasicString*)_Val);
            *(int*)((nint)ptr + 28) = *(int*)((nint)_Val + 28);
            *(int*)((nint)ptr + 32) = *(int*)((nint)_Val + 32);
            *(int*)((nint)ptr + 36) = *(int*)((nint)_Val + 36);
        }
    }

    /// <summary>
    /// Constructs _Count copies of _Val in the raw storage from _Ptr on, 28 bytes apart.
    /// </summary>
    internal unsafe static void FillStringsUnchecked(BasicString* _Ptr, uint _Count, BasicString* _Val, Native.StringAllocator* _Al)
    {
        while (_Count > 0)
        {
            ConstructStringAt(_Al, _Ptr, _Val);
            _Count -= 1;
            _Ptr = (BasicString*)((nint)_Ptr + 28);
        }
    }

    /// <summary>
    /// Copy-constructs the range into raw storage at _Dest and returns the end of the copies.
    /// </summary>
    internal unsafe static BasicString* CopyStringsUnchecked(BasicString* _First, BasicString* _Last, BasicString* _Dest, Native.StringAllocator* _Al)
    {
        while ((nint)_First != (nint)_Last)
        {
            ConstructStringAt(_Al, _Dest, _First);
            _Dest = (BasicString*)((nint)_Dest + 28);
            _First = (BasicString*)((nint)_First + 28);
        }
        return _Dest;
    }

    internal unsafe static APIDymosim.VariableDescription* CopyVariablesUnchecked(Native.VariableIterator _First, Native.VariableIterator _Last, APIDymosim.VariableDescription* _Dest, Native.VariableAllocator* _Al)
    {
        APIDymosim.VariableDescription* first = UncheckedVariablePointer(&_First);
        APIDymosim.VariableDescription* last = UncheckedVariablePointer(&_Last);
        while ((nint)first != (nint)last)
        {
            ConstructVariableAt(_Al, _Dest, first);
            _Dest = (APIDymosim.VariableDescription*)((nint)_Dest + 40);
            first = (APIDymosim.VariableDescription*)((nint)first + 40);
        }
        return _Dest;
    }

    /// <summary>
    /// The innermost base of the vectors and the map owns the aux object at offset 0, kept with its
    /// allocator at offset 4, and frees it.
    /// </summary>
    internal unsafe static void DestroyMapAllocBase(Native.MapAllocBase* self)
    {
        DeallocateAux((Native.AuxAllocator*)((nint)self + 4), (Native._Aux_cont*)(*(int*)self), 1u);
    }

    internal unsafe static void DestroyItemHolderBase(Native.ItemHolderBase* self)
    {
        DestroyMapAllocBase((Native.MapAllocBase*)self);
    }

    internal unsafe static void DestroyControlItemHolderBase(Native.ControlItemHolderBase* self)
    {
        DestroyMapAllocBase((Native.MapAllocBase*)self);
    }

    internal unsafe static void DestroyStringHolderBase(Native.StringHolderBase* self)
    {
        DestroyMapAllocBase((Native.MapAllocBase*)self);
    }

    internal unsafe static void DestroyEntryListBase(Native.EntryListBase* self)
    {
        DestroyMapAllocBase((Native.MapAllocBase*)self);
    }

    internal unsafe static void DestroyStringVector(Native.StringVector* self)
    {
        TidyStrings(self);
        DestroyStringHolder((Native.StringHolder*)self);
    }

    /// <summary>
    /// Frees every node and then the head, and last the aux object through the base classes.
    /// </summary>
    internal unsafe static void DestroyItemMap(Native.ItemMap* self)
    {
        ClearMap(self);
        DeallocateMapNode((Native.NodeAllocator*)((nint)self + 12), (Native.MapNodes._Node*)(*(int*)((nint)self + 24)), 1u);
        DestroyMapDescriptor((Native.MapDescriptor*)self);
    }

    /// <summary>
    /// The head has null links, is black (1) and is not yet flagged nil; InitializeMap sets the
    /// flag and points the links at the head.
    /// </summary>
    internal unsafe static Native.MapNodes._Node* BuildHeadNode(Native.ItemMap* self)
    {
        Native.MapNodes._Node* node = AllocateMapNode((Native.NodeAllocator*)((nint)self + 12), 1u);
        *(int*)LeftOf(node) = 0;
        *(int*)ParentOf(node) = 0;
        *(int*)RightOf(node) = 0;
        *NodeColor(node) = 1;
        *IsNil(node) = 0;
        return node;
    }

    /// <summary>
    /// An entry is the key string followed by the item attributes at offset 28.
    /// </summary>
    internal unsafe static void DestroyMapEntry(Native.MapEntry* self)
    {
        DestroyString((BasicString*)self);
        DestroyItemAttributes((COPCServer.ITEM_ATTRIBUTES*)((nint)self + 28));
    }

    /// <summary>
    /// Item layout: the value variant at offset 8, its time stamp at 24, the quality at 32, the
    /// error code at 36 and the item ID string at 48.
    /// </summary>
    internal unsafe static int SetItemValue(CItem* self, tagVARIANT* pvNewValue, int hrError, ushort wQuality)
    {
        int result = VariantCopy((tagVARIANT*)((nint)self + 8), pvNewValue);
        CoFileTimeNow((_FILETIME*)((nint)self + 24));
        *(ushort*)((nint)self + 32) = wQuality;
        *(int*)((nint)self + 36) = hrError;
        return result;
    }

    internal unsafe static void DestroyItem(CItem* self)
    {
        ClearVariant((_variant_t*)((nint)self + 8));
        DestroyString((BasicString*)((nint)self + 48));
    }

    /// <summary>
    /// The control items are held in the vector at the start of the collection, and their IDs are
    /// compared exactly. An ID that names none gives null.
    /// </summary>
    internal unsafe static CItem* FindControlItem(CControlItems* self, sbyte* pszItemId)
    {
        Native.ControlItemIterator iterator;
        Native.ControlItemIterator end;
        ControlItemsBegin((Native.ControlItemVector*)self, &iterator);
        ControlItemsEnd((Native.ControlItemVector*)self, &end);
        while (ControlIteratorsDiffer((Native.ControlItemConstIterator*)&iterator, (Native.ControlItemConstIterator*)&end))
        {
            CItem* item = (CItem*)(*(int*)DerefControlItemIterator(&iterator));
            if (strcmp(GetItemId(item), pszItemId) == 0)
            {
                return item;
            }
            IncrementControlItemIterator(&iterator);
        }
        return null;
    }

    internal unsafe static void DestroyItemNode(CItemNode* self)
    {
        DestroyString((BasicString*)((nint)self + 28));
    }

    /// <summary>
    /// A node belongs to the tree when climbing its parent links (offset 8) ends at a node of the
    /// root's peer list. Null belongs to no tree.
    /// </summary>
    internal unsafe static int IsValidNode(CItemTree* self, CItemNode* hNode)
    {
        if (hNode == null)
        {
            return 0;
        }
        CItemNode* top = hNode;
        while (*(int*)((nint)top + 8) != 0)
        {
            top = (CItemNode*)(*(int*)((nint)top + 8));
        }
        for (CItemNode* peer = GetRootNode(self); peer != null; peer = (CItemNode*)(*(int*)((nint)peer + 12)))
        {
            if (peer == top)
            {
                return 1;
            }
        }
        return 0;
    }

    /// <summary>
    /// Null and the tree's own nodes pass. Any other handle is reported and fails.
    /// </summary>
    internal unsafe static int ValidateNode(CItemTree* self, CItemNode* hNode)
    {
        if (hNode == null || IsValidNode(self, hNode) != 0)
        {
            return 1;
        }
        _invalid_parameter_noinfo();
        return 0;
    }

    internal unsafe static CItemNode* InsertRootNode(CItemTree* self, void* pData, sbyte* pszName, CItemNode* hInsertAfter)
    {
        return LinkItemNode(NewItemNode(pData, pszName, null), (int*)((nint)self + 4), null, hInsertAfter);
    }

    internal unsafe static CItemNode* InsertChildNode(CItemTree* self, void* pData, sbyte* pszName, CItemNode* hParent, CItemNode* hInsertAfter)
    {
        return LinkItemNode(NewItemNode(pData, pszName, hParent), (int*)((nint)hParent + 20), (int*)((nint)hParent + 24), hInsertAfter);
    }

    /// <summary>
    /// Node layout: data at offset 4, then the parent, next, previous, first-child and last-child
    /// links at 8 to 24, and the name string at 28.
    /// </summary>
    internal unsafe static CItemNode* NewItemNode(void* pData, sbyte* pszName, CItemNode* hParent)
    {
        CItemNode* node = (CItemNode*)@new(56u);
        *(int*)((nint)node + 4) = (int)pData;
        *(int*)((nint)node + 8) = (int)hParent;
        *(int*)((nint)node + 12) = 0;
        *(int*)((nint)node + 16) = 0;
        *(int*)((nint)node + 20) = 0;
        *(int*)((nint)node + 24) = 0;
        ConstructString((BasicString*)((nint)node + 28), pszName);
        return node;
    }

    /// <summary>
    /// Links the node into a peer list after hInsertAfter, or first when that is null. first and
    /// last are the list's end slots; a list with no last slot (the root level) passes null.
    /// </summary>
    internal unsafe static CItemNode* LinkItemNode(CItemNode* node, int* first, int* last, CItemNode* hInsertAfter)
    {
        int next = (hInsertAfter != null) ? (*(int*)((nint)hInsertAfter + 12)) : (*first);
        *(int*)((nint)node + 16) = (int)hInsertAfter;
        *(int*)((nint)node + 12) = next;
        if (hInsertAfter != null)
        {
            *(int*)((nint)hInsertAfter + 12) = (int)node;
        }
        else
        {
            *first = (int)node;
        }
        if (next != 0)
        {
            *(int*)((nint)next + 16) = (int)node;
        }
        else if (last != null)
        {
            *last = (int)node;
        }
        return node;
    }

    /// <summary>
    /// The fully qualified name holds one node name per level, separated by dots. Each is looked
    /// up among the peers of the level, starting at the root. A missing level gives null.
    /// </summary>
    internal unsafe static CItemNode* FindNodeByPath(CItemTree* self, sbyte* pszFQNodeName)
    {
        CItemNode* node = GetRootNode(self);
        sbyte* part = pszFQNodeName;
        while (node != null)
        {
            sbyte* dot = strchr(part, 46);
            BasicString name;
            if (dot != null)
            {
                ConstructStringRange(&name, part, dot);
            }
            else
            {
                ConstructString(&name, part);
            }
            node = FindPeerNode(self, StringText(&name), node);
            DestroyString(&name);
            if (dot == null || node == null)
            {
                return node;
            }
            node = GetChildNode(self, node);
            part = dot + 1;
        }
        return null;
    }

    /// <summary>
    /// Rebuilds the name list at offset 84 with the names of the nodes without children, from the
    /// current position (offset 12) through its next peers.
    /// </summary>
    internal unsafe static void CollectLeaves(CHierBrowser* self)
    {
        CItemTree* tree = (CItemTree*)(*(int*)((nint)self + 4));
        Native.StringVector* names = (Native.StringVector*)((nint)self + 84);
        uint count = 0;
        CItemNode* node;
        for (node = (CItemNode*)(*(int*)((nint)self + 12)); node != null; node = GetNextSibling(tree, node))
        {
            if (GetChildNode(tree, node) == null)
            {
                count++;
            }
        }
        TidyStrings(names);
        AllocateStrings(names, count);
        for (node = (CItemNode*)(*(int*)((nint)self + 12)); node != null; node = GetNextSibling(tree, node))
        {
            if (GetChildNode(tree, node) == null)
            {
                ConstructString((BasicString*)(*(int*)((nint)names + 16)), (BasicString*)((nint)node + 28));
                *(int*)((nint)names + 16) = *(int*)((nint)names + 16) + 28;
            }
        }
    }

    /// <summary>
    /// Writes a string value (REG_SZ, 1) with its terminator. A zero name writes the key's default
    /// value.
    /// </summary>
    internal unsafe static int SetKeyStringValue(CKey* self, nint pszValueName, sbyte* pszValue)
    {
        return RegSetValueExA((HKEY__*)(*(int*)self), (sbyte*)pszValueName, 0u, 1u, (byte*)pszValue, strlen(pszValue) + 1);
    }

    /// <summary>
    /// Registers the server under HKEY_CLASSES_ROOT: the ProgID key with its description, CLSID
    /// and OPC vendor, and the CLSID key with its description, ProgID and local server path.
    /// Unregistering deletes both keys. Without all four strings nothing is touched. The first
    /// failing registry call ends the registration and its status is returned.
    /// </summary>
    internal unsafe static int UpdateRegistry(COPCServer* self, sbyte* appId, sbyte* clsid, sbyte* description, sbyte* vendor, [MarshalAs(UnmanagedType.U1)] bool newReg)
    {
        if (appId == null || clsid == null || description == null || vendor == null)
        {
            return E_INVALIDARG;
        }
        string progId = new string(appId);
        string clsidKey = "CLSID\\" + new string(clsid);
        if (!newReg)
        {
            DeleteRegistryKey(progId);
            return DeleteRegistryKey(clsidKey);
        }
        sbyte* serverPath = stackalloc sbyte[260];
        GetModuleFileNameA(null, serverPath, 260u);
        int result = SetRegistryText(progId, description);
        if (result == 0)
        {
            result = SetRegistryText(progId + "\\CLSID", clsid);
        }
        if (result == 0)
        {
            result = SetRegistryText(progId + "\\OPC\\Vendor", vendor);
        }
        if (result == 0)
        {
            result = SetRegistryText(clsidKey, description);
        }
        if (result == 0)
        {
            result = SetRegistryText(clsidKey + "\\ProgID", appId);
        }
        if (result == 0)
        {
            result = SetRegistryText(clsidKey + "\\LocalServer32", serverPath);
        }
        return result;
    }

    /// <summary>
    /// Creates the key under HKEY_CLASSES_ROOT (0x80000000) with write access (0x20006) and sets
    /// its default value.
    /// </summary>
    internal unsafe static int SetRegistryText(string path, sbyte* value)
    {
        IntPtr subKey = Marshal.StringToHGlobalAnsi(path);
        HKEY__* created;
        uint disposition;
        int result = RegCreateKeyExA((HKEY__*)unchecked((int)0x80000000), (sbyte*)subKey.ToPointer(), 0u, null, 0u, 131078u, null, &created, &disposition);
        Marshal.FreeHGlobal(subKey);
        if (result == 0)
        {
            CKey key;
            ConstructKey(&key, created);
            result = SetKeyStringValue(&key, 0, value);
            CloseKey(&key);
        }
        return result;
    }

    internal unsafe static int DeleteRegistryKey(string path)
    {
        IntPtr subKey = Marshal.StringToHGlobalAnsi(path);
        int result = SHDeleteKeyA((HKEY__*)unchecked((int)0x80000000), (sbyte*)subKey.ToPointer());
        Marshal.FreeHGlobal(subKey);
        return result;
    }
}
