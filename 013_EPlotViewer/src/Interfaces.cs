// The viewer's COM interop interfaces that CAdEPlotSectionClass implements or names, and IAdEPlotViewer,
// which DRHelper (004) prints through. Each interface declares exactly the members the class implements
// for it (its explicit implementations; for the public ones, the order of the class's interface list and
// the DispIds). The Guids are this project's own, not the type library's interface ids.
namespace EPlotViewer {
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// Dual interface: callers reach it through the vtable, where slot order follows the
    /// declaration order below, and through IDispatch, where the DispId numbers pick the member;
    /// moving or removing any member, reserved ones included, shifts every later slot.
    /// </summary>
    [ComImport()]
    [Guid("6CA670AD-20F0-4CDA-BA93-EDB4D3D4C8BC")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IAdEPlotSection {
        /// <summary>
        /// The ten reserved methods take no arguments and hold ids 201 to 210 and ten vtable slots,
        /// which places SetView and TransformPoint after them.
        /// </summary>
        [DispId(201)]
        void ReservedMethod01();
        [DispId(202)]
        void ReservedMethod02();
        [DispId(203)]
        void ReservedMethod03();
        [DispId(204)]
        void ReservedMethod04();
        [DispId(205)]
        void ReservedMethod05();
        [DispId(206)]
        void ReservedMethod06();
        [DispId(207)]
        void ReservedMethod07();
        [DispId(208)]
        void ReservedMethod08();
        [DispId(209)]
        void ReservedMethod09();
        [DispId(210)]
        void ReservedMethod10();
        /// <summary>
        /// The corners are passed positionally in the order MinX, MinY, MaxX, MaxY, so swapping two
        /// parameters here would silently swap them for the native side.
        /// </summary>
        [DispId(1005)]
        void SetView([In()] double MinX, [In()] double MinY, [In()] double MaxX, [In()] double MaxY);
        /// <summary>
        /// Each coordinate crosses as a VARIANT (UnmanagedType.Struct on object), so a boxed double
        /// or int is accepted; the three results come back the same way through out parameters,
        /// while SrcType and DstType pass as plain 32-bit ints.
        /// </summary>
        [DispId(1006)]
        void TransformPoint([In()] int SrcType, [In()] [MarshalAs(UnmanagedType.Struct)] object SrcX, [In()] [MarshalAs(UnmanagedType.Struct)] object SrcY, [In()] [MarshalAs(UnmanagedType.Struct)] object SrcZ, [In()] int DstType, [MarshalAs(UnmanagedType.Struct)] out object DstX, [MarshalAs(UnmanagedType.Struct)] out object DstY, [MarshalAs(UnmanagedType.Struct)] out object DstZ);
    }
    
    /// <summary>
    /// With CoClass, C# accepts new CAdEPlotSection() and creates a CAdEPlotSectionClass; the
    /// interface adds no members and carries the same Guid as IAdEPlotSection, so a cast to either
    /// one asks the object for the same interface id.
    /// </summary>
    [ComImport()]
    [Guid("6CA670AD-20F0-4CDA-BA93-EDB4D3D4C8BC")]
    [CoClass(typeof(CAdEPlotSectionClass))]
    public interface CAdEPlotSection : IAdEPlotSection {
    }
    
    /// <summary>
    /// Dual and standalone: it does not derive from IAdSection in C#, so its first 33 declarations
    /// repeat IAdSection's in the same order, and the members only this interface has come after
    /// them.
    /// </summary>
    [ComImport()]
    [Guid("AC4E002E-01E8-46E1-8B15-F2943C9F4593")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IAdEPlotSection2 {
        /// <summary>
        /// String properties marshal as BSTR, which the marshaler converts to and from managed
        /// strings.
        /// </summary>
        string Descriptor { [return: MarshalAs(UnmanagedType.BStr)] get; }
        string Href { [return: MarshalAs(UnmanagedType.BStr)] get; }
        /// <summary>
        /// Properties typed object with UnmanagedType.IDispatch hand back a bare IDispatch pointer,
        /// so callers reach its members late-bound or by casting to a known interface.
        /// </summary>
        object Hyperlinks { [return: MarshalAs(UnmanagedType.IDispatch)] get; }
        /// <summary>
        /// C# compiles the indexer to a property named Item whose getter takes the vReserved
        /// VARIANT, giving a parameterized getter in this slot.
        /// </summary>
        object this[[In()] [MarshalAs(UnmanagedType.Struct)] object vReserved] { [return: MarshalAs(UnmanagedType.IDispatch)] get; }
        /// <summary>
        /// A bool with no MarshalAs in a COM interface marshals as VARIANT_BOOL.
        /// </summary>
        bool Loaded { get; }
        object MissingFonts { [return: MarshalAs(UnmanagedType.IDispatch)] get; }
        double Order { get; }
        object Paper { [return: MarshalAs(UnmanagedType.IDispatch)] get; }
        /// <summary>
        /// Parameters is read-write; each of its accessors takes its own slot, get before set.
        /// </summary>
        string Parameters { [return: MarshalAs(UnmanagedType.BStr)] get; [param: In()] [param: MarshalAs(UnmanagedType.BStr)] set; }
        object Properties { [return: MarshalAs(UnmanagedType.IDispatch)] get; }
        object SectionType { [return: MarshalAs(UnmanagedType.IDispatch)] get; }
        string Title { [return: MarshalAs(UnmanagedType.BStr)] get; }
        object Content { [return: MarshalAs(UnmanagedType.IDispatch)] get; }
        /// <summary>
        /// ReservedProperty01 has only a set accessor, so it fills one slot while
        /// ReservedProperty02 to 10 fill two each; adding a getter here would shift every slot
        /// after it.
        /// </summary>
        object ReservedProperty01 { [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        object ReservedProperty02 { [return: MarshalAs(UnmanagedType.Struct)] get; [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        object ReservedProperty03 { [return: MarshalAs(UnmanagedType.Struct)] get; [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        object ReservedProperty04 { [return: MarshalAs(UnmanagedType.Struct)] get; [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        object ReservedProperty05 { [return: MarshalAs(UnmanagedType.Struct)] get; [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        object ReservedProperty06 { [return: MarshalAs(UnmanagedType.Struct)] get; [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        object ReservedProperty07 { [return: MarshalAs(UnmanagedType.Struct)] get; [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        object ReservedProperty08 { [return: MarshalAs(UnmanagedType.Struct)] get; [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        object ReservedProperty09 { [return: MarshalAs(UnmanagedType.Struct)] get; [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        object ReservedProperty10 { [return: MarshalAs(UnmanagedType.Struct)] get; [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        void ReservedMethod01();
        void ReservedMethod02();
        void ReservedMethod03();
        void ReservedMethod04();
        void ReservedMethod05();
        void ReservedMethod06();
        void ReservedMethod07();
        void ReservedMethod08();
        void ReservedMethod09();
        void ReservedMethod10();
        /// <summary>
        /// Members from here on exist only on IAdEPlotSection2.
        /// </summary>
        object Layers { [return: MarshalAs(UnmanagedType.IDispatch)] get; }
        string LayersExpression { [return: MarshalAs(UnmanagedType.BStr)] get; [param: In()] [param: MarshalAs(UnmanagedType.BStr)] set; }
        object NamedViews { [return: MarshalAs(UnmanagedType.IDispatch)] get; }
        /// <summary>
        /// View takes and returns an IDispatch pointer, so any object assigned to it must be
        /// reachable from COM as IDispatch.
        /// </summary>
        object View { [return: MarshalAs(UnmanagedType.IDispatch)] get; [param: In()] [param: MarshalAs(UnmanagedType.IDispatch)] set; }
        /// <summary>
        /// Same signature as IAdEPlotSection.SetView, declared again because this interface stands
        /// alone; its slot here is not the one it has in IAdEPlotSection.
        /// </summary>
        void SetView([In()] double MinX, [In()] double MinY, [In()] double MaxX, [In()] double MaxY);
        void TransformPoint([In()] int SrcType, [In()] [MarshalAs(UnmanagedType.Struct)] object SrcX, [In()] [MarshalAs(UnmanagedType.Struct)] object SrcY, [In()] [MarshalAs(UnmanagedType.Struct)] object SrcZ, [In()] int DstType, [MarshalAs(UnmanagedType.Struct)] out object DstX, [MarshalAs(UnmanagedType.Struct)] out object DstY, [MarshalAs(UnmanagedType.Struct)] out object DstZ);
        /// <summary>
        /// The argument passes as an IAdObject interface pointer and the result comes back as
        /// IDispatch.
        /// </summary>
        [return: MarshalAs(UnmanagedType.IDispatch)]
        object GetObjectLayers([In()] [MarshalAs(UnmanagedType.Interface)] IAdObject pObj);
    }
    
    /// <summary>
    /// Same declarations, in the same order, as the opening 33 of IAdEPlotSection2, without the
    /// layer and view members that follow there.
    /// </summary>
    [ComImport()]
    [Guid("658E6459-ECBE-40C9-90DC-D3890C34AC53")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IAdSection {
        string Descriptor { [return: MarshalAs(UnmanagedType.BStr)] get; }
        string Href { [return: MarshalAs(UnmanagedType.BStr)] get; }
        object Hyperlinks { [return: MarshalAs(UnmanagedType.IDispatch)] get; }
        object this[[In()] [MarshalAs(UnmanagedType.Struct)] object vReserved] { [return: MarshalAs(UnmanagedType.IDispatch)] get; }
        bool Loaded { get; }
        object MissingFonts { [return: MarshalAs(UnmanagedType.IDispatch)] get; }
        double Order { get; }
        object Paper { [return: MarshalAs(UnmanagedType.IDispatch)] get; }
        string Parameters { [return: MarshalAs(UnmanagedType.BStr)] get; [param: In()] [param: MarshalAs(UnmanagedType.BStr)] set; }
        object Properties { [return: MarshalAs(UnmanagedType.IDispatch)] get; }
        object SectionType { [return: MarshalAs(UnmanagedType.IDispatch)] get; }
        string Title { [return: MarshalAs(UnmanagedType.BStr)] get; }
        object Content { [return: MarshalAs(UnmanagedType.IDispatch)] get; }
        object ReservedProperty01 { [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        object ReservedProperty02 { [return: MarshalAs(UnmanagedType.Struct)] get; [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        object ReservedProperty03 { [return: MarshalAs(UnmanagedType.Struct)] get; [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        object ReservedProperty04 { [return: MarshalAs(UnmanagedType.Struct)] get; [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        object ReservedProperty05 { [return: MarshalAs(UnmanagedType.Struct)] get; [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        object ReservedProperty06 { [return: MarshalAs(UnmanagedType.Struct)] get; [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        object ReservedProperty07 { [return: MarshalAs(UnmanagedType.Struct)] get; [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        object ReservedProperty08 { [return: MarshalAs(UnmanagedType.Struct)] get; [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        object ReservedProperty09 { [return: MarshalAs(UnmanagedType.Struct)] get; [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        object ReservedProperty10 { [return: MarshalAs(UnmanagedType.Struct)] get; [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        void ReservedMethod01();
        void ReservedMethod02();
        void ReservedMethod03();
        void ReservedMethod04();
        void ReservedMethod05();
        void ReservedMethod06();
        void ReservedMethod07();
        void ReservedMethod08();
        void ReservedMethod09();
        void ReservedMethod10();
    }
    
    /// <summary>
    /// Declares ClearProperties and ReservedMethod11 to 20 like IAdSectionPrivate, but at different
    /// positions, so a slot number from one interface does not apply to the other.
    /// </summary>
    [ComImport()]
    [Guid("3F3AE814-2461-40BA-9392-2B22632E8138")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IAdEPlotSectionPrivate {
        /// <summary>
        /// MarkupTree needs the vReserved argument on both accessors, which a C# property other
        /// than an indexer cannot take, so its put and get are written as SpecialName methods; put
        /// is declared first and keeps the earlier slot.
        /// </summary>
        [SpecialName()]
        void set_MarkupTree([In()] [MarshalAs(UnmanagedType.Struct)] object vReserved, [In()] [MarshalAs(UnmanagedType.IDispatch)] object pVal);
        [SpecialName()]
        [return: MarshalAs(UnmanagedType.IDispatch)]
        object get_MarkupTree([In()] [MarshalAs(UnmanagedType.Struct)] object vReserved);
        void ClearProperties();
        void ReservedMethod11();
        void ReservedMethod12();
        void ReservedMethod13();
        void ReservedMethod14();
        void ReservedMethod15();
        void ReservedMethod16();
        void ReservedMethod17();
        void ReservedMethod18();
        void ReservedMethod19();
        void ReservedMethod20();
        /// <summary>
        /// FRestricted and FHidden mark these six methods in type information as hidden from object
        /// browsers and not callable from macro languages; they still occupy vtable slots, so
        /// early-bound calls through this interface reach them.
        /// </summary>
        [TypeLibFunc(TypeLibFuncFlags.FRestricted | TypeLibFuncFlags.FHidden)]
        void ClearLayerExpressions();
        [TypeLibFunc(TypeLibFuncFlags.FRestricted | TypeLibFuncFlags.FHidden)]
        void RestoreColors();
        /// <summary>
        /// X and Y pass as 32-bit ints and the result is an IDispatch pointer.
        /// </summary>
        [TypeLibFunc(TypeLibFuncFlags.FRestricted | TypeLibFuncFlags.FHidden)]
        [return: MarshalAs(UnmanagedType.IDispatch)]
        object Select([In()] int X, [In()] int Y);
        [TypeLibFunc(TypeLibFuncFlags.FRestricted | TypeLibFuncFlags.FHidden)]
        void SetBlackAndWhite();
        [TypeLibFunc(TypeLibFuncFlags.FRestricted | TypeLibFuncFlags.FHidden)]
        void SetClearScale();
        /// <summary>
        /// OLE_COLOR values pass as 32-bit unsigned ints; ComAliasName only records the type alias
        /// and does not change marshaling.
        /// </summary>
        [TypeLibFunc(TypeLibFuncFlags.FRestricted | TypeLibFuncFlags.FHidden)]
        void SwapColors([In()] [ComAliasName("stdole.OLE_COLOR")] uint oldColor, [In()] [ComAliasName("stdole.OLE_COLOR")] uint newColor);
    }
    
    /// <summary>
    /// Dual; properties and methods are interleaved, with ClearProperties between DimensionState
    /// and HasSelectedMarkups, and each keeps the slot its position gives it.
    /// </summary>
    [ComImport()]
    [Guid("3C8A3F81-1D21-4044-8692-03620E4B2CEA")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IAdSectionPrivate {
        /// <summary>
        /// Write-only indexer: C# turns it into a set-only Item property that takes the vReserved
        /// VARIANT and an IDispatch value.
        /// </summary>
        object this[[In()] [MarshalAs(UnmanagedType.Struct)] object vReserved] { [param: In()] [param: MarshalAs(UnmanagedType.IDispatch)] set; }
        string ThumbnailFile { [return: MarshalAs(UnmanagedType.BStr)] get; }
        /// <summary>
        /// ThumbnailStream comes back as a VARIANT, so its runtime type depends on what the native
        /// object puts in it.
        /// </summary>
        object ThumbnailStream { [return: MarshalAs(UnmanagedType.Struct)] get; }
        int ThumbnailHeight { get; }
        int ThumbnailWidth { get; }
        bool PrintState { get; }
        bool MarkupState { get; }
        bool MarkupEditState { get; }
        bool MarkupDeleteState { get; }
        bool DimensionState { get; }
        void ClearProperties();
        /// <summary>
        /// HasSelectedMarkups is the only writable bool here; its setter passes a VARIANT_BOOL.
        /// </summary>
        bool HasSelectedMarkups { get; [param: In()] set; }
        /// <summary>
        /// Numbering starts at 12; no ReservedProperty11 is declared here.
        /// </summary>
        object ReservedProperty12 { [return: MarshalAs(UnmanagedType.Struct)] get; [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        object ReservedProperty13 { [return: MarshalAs(UnmanagedType.Struct)] get; [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        object ReservedProperty14 { [return: MarshalAs(UnmanagedType.Struct)] get; [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        object ReservedProperty15 { [return: MarshalAs(UnmanagedType.Struct)] get; [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        object ReservedProperty16 { [return: MarshalAs(UnmanagedType.Struct)] get; [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        object ReservedProperty17 { [return: MarshalAs(UnmanagedType.Struct)] get; [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        object ReservedProperty18 { [return: MarshalAs(UnmanagedType.Struct)] get; [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        object ReservedProperty19 { [return: MarshalAs(UnmanagedType.Struct)] get; [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        object ReservedProperty20 { [return: MarshalAs(UnmanagedType.Struct)] get; [param: In()] [param: MarshalAs(UnmanagedType.Struct)] set; }
        void ReservedMethod11();
        void ReservedMethod12();
        void ReservedMethod13();
        void ReservedMethod14();
        void ReservedMethod15();
        void ReservedMethod16();
        void ReservedMethod17();
        void ReservedMethod18();
        void ReservedMethod19();
        void ReservedMethod20();
    }
    
    /// <summary>
    /// IUnknown-based and empty: it exposes no methods, so it serves only to carry an interface id
    /// for casts and QueryInterface.
    /// </summary>
    [ComImport()]
    [Guid("5204EBA9-CEBA-4E73-8162-FC7FB6DC2711")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IAdComProxy2 {
    }
    
    /// <summary>
    /// Also IUnknown-based with no methods; only its interface id is usable.
    /// </summary>
    [ComImport()]
    [Guid("880A96B1-3FE1-432C-8672-CD3B8775F035")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IAdComProxy {
    }
    
    /// <summary>
    /// Dual but declares no members; it is the typed parameter of IAdEPlotSection2.GetObjectLayers.
    /// </summary>
    [ComImport()]
    [Guid("C518FDD1-BD85-4EED-AA87-0772B437ADA0")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IAdObject {
    }
    
    /// <summary>
    /// Dual, with SimplePrint as its only slot after the IDispatch methods.
    /// </summary>
    [ComImport()]
    [Guid("5B2B74A5-402B-4800-9394-11D7A5497090")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IAdEPlotViewer {
        /// <summary>
        /// Prints the loaded document; DRHelper calls it with (true, true).
        /// </summary>
        void SimplePrint([In()] bool bShowDialog, [In()] bool bPrint);
    }
}
