/*
 * Declares the managed class through which the viewer reaches one plot section held by an external
 * COM object. Each member is an extern stub whose body the runtime supplies by forwarding the call
 * to that object. The class answers to eight interfaces at once. One group reads general section
 * data, IAdEPlotSection2 adds layers, named views, view setting and point transforms, and the
 * private interfaces expose thumbnail, markup and state members. Most members are explicit
 * implementations, so the interface reference a caller holds decides which declaration runs. The
 * class has no fields, so nothing is cached on the managed side and every read goes back to the
 * COM object.
 */
namespace EPlotViewer {
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using stdole;
    
    
    /// <summary>
    /// Because of ComImport, new CAdEPlotSectionClass() asks COM to create the object registered
    /// under this Guid, and FCanCreate marks the class as creatable. If nothing is registered under
    /// that identifier, construction throws a COM exception instead of returning null.
    /// ClassInterface None exposes no extra class interface, so late-bound callers see only the
    /// interfaces listed on the declaration.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [Guid("4E042983-5FB4-45E6-91AA-976B396249FA")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComImport()]
    public class CAdEPlotSectionClass : IAdEPlotSection, CAdEPlotSection, IAdEPlotSection2, IAdSection, IAdEPlotSectionPrivate, IAdSectionPrivate, IAdComProxy2, IAdComProxy {
        /// <summary>
        /// ReservedMethod01 to ReservedMethod10 here are public and carry dispatch identifiers 201
        /// to 210 in order. They take and return nothing, so a call has only whatever effect the
        /// COM object gives that slot. As public virtual members they satisfy any listed interface
        /// that declares a matching member without an explicit implementation. They are distinct
        /// from the explicit IAdEPlotSection2 and IAdSection methods of the same names further
        /// down.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [DispId(201)]
        public extern virtual void ReservedMethod01();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [DispId(202)]
        public extern virtual void ReservedMethod02();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [DispId(203)]
        public extern virtual void ReservedMethod03();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [DispId(204)]
        public extern virtual void ReservedMethod04();
        
        /// <summary>
        /// The DispId values in this run must stay in step with the identifiers the COM object
        /// assigns. Renumbering one would send a late-bound call to a different slot rather than
        /// fail.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [DispId(205)]
        public extern virtual void ReservedMethod05();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [DispId(206)]
        public extern virtual void ReservedMethod06();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [DispId(207)]
        public extern virtual void ReservedMethod07();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [DispId(208)]
        public extern virtual void ReservedMethod08();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [DispId(209)]
        public extern virtual void ReservedMethod09();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [DispId(210)]
        public extern virtual void ReservedMethod10();
        
        /// <summary>
        /// The four bounds go straight through as doubles with no managed check. Whether MinX may
        /// exceed MaxX, and in what units the rectangle is read, is decided by the COM object. For
        /// example, SetView(0, 0, 100, 50) sends a rectangle 100 wide and 50 tall. A failed HRESULT
        /// comes back as an exception. This public method is separate from the explicit
        /// IAdEPlotSection2.SetView below.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [DispId(1005)]
        public extern virtual void SetView([In()] double MinX, [In()] double MinY, [In()] double MaxX, [In()] double MaxY);
        
        /// <summary>
        /// Takes a point as three source coordinates plus an integer source kind and an integer
        /// destination kind, all passed unchanged to the COM object, and returns three coordinates.
        /// The coordinates travel as VARIANTs. A double passed as SrcX arrives as a double VARIANT,
        /// and DstX comes back as a boxed object whose type the COM object chooses, so the caller
        /// must check or cast it. Being out parameters, DstX, DstY and DstZ send no value in.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [DispId(1006)]
        public extern virtual void TransformPoint([In()] int SrcType, [In()] [MarshalAs(UnmanagedType.Struct)] object SrcX, [In()] [MarshalAs(UnmanagedType.Struct)] object SrcY, [In()] [MarshalAs(UnmanagedType.Struct)] object SrcZ, [In()] int DstType, [MarshalAs(UnmanagedType.Struct)] out object DstX, [MarshalAs(UnmanagedType.Struct)] out object DstY, [MarshalAs(UnmanagedType.Struct)] out object DstZ);
        
        /// <summary>
        /// Explicit implementation: it can be reached only through an IAdEPlotSection2 reference,
        /// not as a member of the class itself. The value arrives as a BSTR that the marshaler
        /// turns into a managed string.
        /// </summary>
        extern string IAdEPlotSection2.Descriptor {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }
        
        /// <summary>
        /// Only a getter is declared, so the href cannot be changed through this interface.
        /// </summary>
        extern string IAdEPlotSection2.Href {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }
        
        /// <summary>
        /// Returned as an IDispatch pointer wrapped in a managed object. Callers reach its members
        /// late-bound or by casting to an interface the object supports. The wrapper keeps a COM
        /// reference until it is collected or released with Marshal.ReleaseComObject.
        /// </summary>
        extern object IAdEPlotSection2.Hyperlinks {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.IDispatch)]
            get;
        }
        
        /// <summary>
        /// The indexer takes one VARIANT argument and returns a dispatch object. Passing null sends
        /// an empty VARIANT. Only the read half exists on this interface; the write half is
        /// declared on IAdSectionPrivate further down.
        /// </summary>
        extern object IAdEPlotSection2.this[[In()] [MarshalAs(UnmanagedType.Struct)] object vReserved] {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.IDispatch)]
            get;
        }
        
        /// <summary>
        /// Each read calls the COM object again. A caller waiting for the section to load has to
        /// read it again rather than hold an earlier result.
        /// </summary>
        extern bool IAdEPlotSection2.Loaded {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            get;
        }
        
        extern object IAdEPlotSection2.MissingFonts {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.IDispatch)]
            get;
        }
        
        /// <summary>
        /// Returned as a double, so it may carry a fraction. No rounding or conversion happens on
        /// the managed side.
        /// </summary>
        extern double IAdEPlotSection2.Order {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Like the other object-typed getters here, this returns a dispatch wrapper. It is a fresh
        /// COM call each time, not a cached field.
        /// </summary>
        extern object IAdEPlotSection2.Paper {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.IDispatch)]
            get;
        }
        
        /// <summary>
        /// One of the few writable members on this interface. The setter sends the string in as a
        /// BSTR and returns nothing, so rejected text shows up only as an exception from a failed
        /// HRESULT.
        /// </summary>
        extern string IAdEPlotSection2.Parameters {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        
        extern object IAdEPlotSection2.Properties {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.IDispatch)]
            get;
        }
        
        /// <summary>
        /// Typed as a dispatch object rather than an enum or string, so comparing section kinds
        /// means reading members of the returned object.
        /// </summary>
        extern object IAdEPlotSection2.SectionType {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.IDispatch)]
            get;
        }
        
        extern string IAdEPlotSection2.Title {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }
        
        /// <summary>
        /// Content, like Properties and Paper, returns an IDispatch wrapper. A null result is
        /// passed through unchanged.
        /// </summary>
        extern object IAdEPlotSection2.Content {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.IDispatch)]
            get;
        }
        
        /// <summary>
        /// Unlike ReservedProperty02 to ReservedProperty10, this one declares only a setter, so
        /// reading it through IAdEPlotSection2 does not compile.
        /// </summary>
        extern object IAdEPlotSection2.ReservedProperty01 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        /// <summary>
        /// ReservedProperty02 to ReservedProperty10 carry a VARIANT both ways. The wrapper does not
        /// remember a written value, so a later read returns whatever the COM object reports.
        /// </summary>
        extern object IAdEPlotSection2.ReservedProperty02 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        extern object IAdEPlotSection2.ReservedProperty03 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        extern object IAdEPlotSection2.ReservedProperty04 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        extern object IAdEPlotSection2.ReservedProperty05 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        extern object IAdEPlotSection2.ReservedProperty06 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        extern object IAdEPlotSection2.ReservedProperty07 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        extern object IAdEPlotSection2.ReservedProperty08 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        extern object IAdEPlotSection2.ReservedProperty09 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        extern object IAdEPlotSection2.ReservedProperty10 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        /// <summary>
        /// These explicit ReservedMethod01 to ReservedMethod10 run only through an IAdEPlotSection2
        /// reference. The public methods of the same names at the top of the class are separate
        /// members.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdEPlotSection2.ReservedMethod01();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdEPlotSection2.ReservedMethod02();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdEPlotSection2.ReservedMethod03();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdEPlotSection2.ReservedMethod04();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdEPlotSection2.ReservedMethod05();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdEPlotSection2.ReservedMethod06();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdEPlotSection2.ReservedMethod07();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdEPlotSection2.ReservedMethod08();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdEPlotSection2.ReservedMethod09();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdEPlotSection2.ReservedMethod10();
        
        /// <summary>
        /// The layers come back as a dispatch object. This interface lists no setter for it, so
        /// layer visibility is driven through LayersExpression or other members rather than by
        /// assigning here.
        /// </summary>
        extern object IAdEPlotSection2.Layers {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.IDispatch)]
            get;
        }
        
        /// <summary>
        /// Read and write string. The setter returns nothing, so the only sign that an expression
        /// was refused is an exception from the COM call.
        /// </summary>
        extern string IAdEPlotSection2.LayersExpression {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        
        extern object IAdEPlotSection2.NamedViews {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.IDispatch)]
            get;
        }
        
        /// <summary>
        /// Setting sends the value as an IDispatch pointer. The object must be something the
        /// marshaler can expose through IDispatch; otherwise the call fails before reaching the
        /// section. The getter returns a new wrapper each read.
        /// </summary>
        extern object IAdEPlotSection2.View {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.IDispatch)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.IDispatch)]
            set;
        }
        
        /// <summary>
        /// Same signature as the public SetView. This explicit copy runs when the caller holds an
        /// IAdEPlotSection2, and the public one runs otherwise.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdEPlotSection2.SetView([In()] double MinX, [In()] double MinY, [In()] double MaxX, [In()] double MaxY);
        
        /// <summary>
        /// Explicit counterpart of the public TransformPoint with identical parameters and VARIANT
        /// marshaling. The interface reference used picks between the two.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdEPlotSection2.TransformPoint([In()] int SrcType, [In()] [MarshalAs(UnmanagedType.Struct)] object SrcX, [In()] [MarshalAs(UnmanagedType.Struct)] object SrcY, [In()] [MarshalAs(UnmanagedType.Struct)] object SrcZ, [In()] int DstType, [MarshalAs(UnmanagedType.Struct)] out object DstX, [MarshalAs(UnmanagedType.Struct)] out object DstY, [MarshalAs(UnmanagedType.Struct)] out object DstZ);
        
        /// <summary>
        /// The object is passed as a typed IAdObject interface pointer rather than a VARIANT, so
        /// the argument must implement IAdObject at compile time. A null argument goes across as a
        /// null interface pointer, and the COM object decides the result.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.IDispatch)]
        public extern virtual object GetObjectLayers([In()] [MarshalAs(UnmanagedType.Interface)] IAdObject pObj);
        
        /// <summary>
        /// The IAdSection block repeats the IAdEPlotSection2 members from Descriptor through
        /// ReservedMethod10 name for name, with the same types and marshaling. Each interface's
        /// explicit members are separate slots, so a change to one block is not seen through the
        /// other interface.
        /// </summary>
        extern string IAdSection.Descriptor {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }
        
        extern string IAdSection.Href {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }
        
        extern object IAdSection.Hyperlinks {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.IDispatch)]
            get;
        }
        
        /// <summary>
        /// Read half of the IAdSection indexer: a VARIANT key goes in and a dispatch object comes
        /// out, as in the IAdEPlotSection2 version.
        /// </summary>
        extern object IAdSection.this[[In()] [MarshalAs(UnmanagedType.Struct)] object vReserved] {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.IDispatch)]
            get;
        }
        
        extern bool IAdSection.Loaded {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            get;
        }
        
        extern object IAdSection.MissingFonts {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.IDispatch)]
            get;
        }
        
        extern double IAdSection.Order {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            get;
        }
        
        extern object IAdSection.Paper {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.IDispatch)]
            get;
        }
        
        /// <summary>
        /// Writable as in IAdEPlotSection2. Writing through one interface and reading through the
        /// other both reach the same COM object, since the wrapper keeps no copy.
        /// </summary>
        extern string IAdSection.Parameters {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        
        extern object IAdSection.Properties {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.IDispatch)]
            get;
        }
        
        extern object IAdSection.SectionType {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.IDispatch)]
            get;
        }
        
        extern string IAdSection.Title {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }
        
        extern object IAdSection.Content {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.IDispatch)]
            get;
        }
        
        /// <summary>
        /// Setter only, matching ReservedProperty01 on IAdEPlotSection2, so it cannot be read
        /// through IAdSection.
        /// </summary>
        extern object IAdSection.ReservedProperty01 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        /// <summary>
        /// ReservedProperty02 to ReservedProperty10 here mirror the IAdEPlotSection2 set, with
        /// VARIANT values in both directions.
        /// </summary>
        extern object IAdSection.ReservedProperty02 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        extern object IAdSection.ReservedProperty03 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        extern object IAdSection.ReservedProperty04 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        extern object IAdSection.ReservedProperty05 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        extern object IAdSection.ReservedProperty06 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        extern object IAdSection.ReservedProperty07 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        extern object IAdSection.ReservedProperty08 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        extern object IAdSection.ReservedProperty09 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        extern object IAdSection.ReservedProperty10 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        /// <summary>
        /// The IAdSection reserved methods take no arguments and return nothing. A failing HRESULT
        /// is their only visible result.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdSection.ReservedMethod01();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdSection.ReservedMethod02();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdSection.ReservedMethod03();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdSection.ReservedMethod04();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdSection.ReservedMethod05();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdSection.ReservedMethod06();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdSection.ReservedMethod07();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdSection.ReservedMethod08();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdSection.ReservedMethod09();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdSection.ReservedMethod10();
        
        /// <summary>
        /// MarkupTree is a property that takes an argument, which C# cannot declare by name, so its
        /// accessors appear as plain methods marked SpecialName. The setter takes the key vReserved
        /// first and the new value pVal last, the order the accessor convention expects. Swapping
        /// them would send the tree as the key.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [SpecialName()]
        public extern virtual void set_MarkupTree([In()] [MarshalAs(UnmanagedType.Struct)] object vReserved, [In()] [MarshalAs(UnmanagedType.IDispatch)] object pVal);
        
        /// <summary>
        /// Read half of MarkupTree, called from C# as a method. For example,
        /// section.get_MarkupTree(null) sends an empty VARIANT as the key and returns a dispatch
        /// object or null.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [SpecialName()]
        [return: MarshalAs(UnmanagedType.IDispatch)]
        public extern virtual object get_MarkupTree([In()] [MarshalAs(UnmanagedType.Struct)] object vReserved);
        
        /// <summary>
        /// A call through an IAdSectionPrivate reference runs the explicit ClearProperties further
        /// down, not this one. This public method runs when called on the class directly or through
        /// another listed interface that declares it without an explicit implementation.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        public extern virtual void ClearProperties();
        
        /// <summary>
        /// ReservedMethod11 to ReservedMethod20 here carry no DispId. IAdSectionPrivate has its own
        /// explicit methods with these names, so these public ones serve direct calls and any other
        /// listed interface that declares them.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        public extern virtual void ReservedMethod11();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        public extern virtual void ReservedMethod12();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        public extern virtual void ReservedMethod13();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        public extern virtual void ReservedMethod14();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        public extern virtual void ReservedMethod15();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        public extern virtual void ReservedMethod16();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        public extern virtual void ReservedMethod17();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        public extern virtual void ReservedMethod18();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        public extern virtual void ReservedMethod19();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        public extern virtual void ReservedMethod20();
        
        /// <summary>
        /// This member and the five after it are marked restricted and hidden in the type library.
        /// That keeps them out of object browsers and away from macro languages, but from C# they
        /// remain ordinary public methods on the class.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [TypeLibFunc(TypeLibFuncFlags.FRestricted | TypeLibFuncFlags.FHidden)]
        public extern virtual void ClearLayerExpressions();
        
        /// <summary>
        /// No arguments and no result, so the only observable outcome on the managed side is
        /// success or an exception.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [TypeLibFunc(TypeLibFuncFlags.FRestricted | TypeLibFuncFlags.FHidden)]
        public extern virtual void RestoreColors();
        
        /// <summary>
        /// X and Y are integers, unlike the doubles of SetView, so fractional positions cannot be
        /// passed. The result is a dispatch object, and what it holds when nothing lies at that
        /// point is up to the COM object.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [TypeLibFunc(TypeLibFuncFlags.FRestricted | TypeLibFuncFlags.FHidden)]
        [return: MarshalAs(UnmanagedType.IDispatch)]
        public extern virtual object Select([In()] int X, [In()] int Y);
        
        /// <summary>
        /// Like SetClearScale below, it takes nothing and returns nothing. Any state it changes
        /// lives in the COM object and is not reflected in a managed field.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [TypeLibFunc(TypeLibFuncFlags.FRestricted | TypeLibFuncFlags.FHidden)]
        public extern virtual void SetBlackAndWhite();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [TypeLibFunc(TypeLibFuncFlags.FRestricted | TypeLibFuncFlags.FHidden)]
        public extern virtual void SetClearScale();
        
        /// <summary>
        /// Colors travel as OLE_COLOR values in a uint. For a plain RGB color the low byte is red,
        /// then green, then blue, so pure red is 0x000000FF and pure blue is 0x00FF0000.
        /// ComAliasName only records the type-library alias; the marshaled value is still 32 bits.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [TypeLibFunc(TypeLibFuncFlags.FRestricted | TypeLibFuncFlags.FHidden)]
        public extern virtual void SwapColors([In()] [ComAliasName("stdole.OLE_COLOR")] uint oldColor, [In()] [ComAliasName("stdole.OLE_COLOR")] uint newColor);
        
        /// <summary>
        /// Write half of an indexer whose read half is on IAdEPlotSection2 and IAdSection.
        /// Assigning through an IAdSectionPrivate reference compiles, but reading through it does
        /// not. The value is sent as an IDispatch pointer.
        /// </summary>
        extern object IAdSectionPrivate.this[[In()] [MarshalAs(UnmanagedType.Struct)] object vReserved] {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.IDispatch)]
            set;
        }
        
        /// <summary>
        /// The thumbnail members are read-only here. The file path comes back as a BSTR and is not
        /// checked for existence on the managed side.
        /// </summary>
        extern string IAdSectionPrivate.ThumbnailFile {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }
        
        /// <summary>
        /// Returned as a VARIANT, so the caller must inspect the boxed type before use. An empty
        /// result arrives as null.
        /// </summary>
        extern object IAdSectionPrivate.ThumbnailStream {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
        }
        
        /// <summary>
        /// ThumbnailHeight and ThumbnailWidth are plain ints with no unit given here. Zero or
        /// negative values are passed through unchanged.
        /// </summary>
        extern int IAdSectionPrivate.ThumbnailHeight {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            get;
        }
        
        extern int IAdSectionPrivate.ThumbnailWidth {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// PrintState, MarkupState, MarkupEditState, MarkupDeleteState and DimensionState are
        /// read-only flags. Each read is a separate COM call, so reading all five takes five calls
        /// and does not give one consistent snapshot.
        /// </summary>
        extern bool IAdSectionPrivate.PrintState {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            get;
        }
        
        extern bool IAdSectionPrivate.MarkupState {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            get;
        }
        
        extern bool IAdSectionPrivate.MarkupEditState {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            get;
        }
        
        extern bool IAdSectionPrivate.MarkupDeleteState {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            get;
        }
        
        extern bool IAdSectionPrivate.DimensionState {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// This explicit implementation is what runs for callers holding an IAdSectionPrivate. The
        /// public ClearProperties above is a different member.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdSectionPrivate.ClearProperties();
        
        /// <summary>
        /// The only flag here with a setter. The wrapper does not remember the written value, so
        /// the next read reflects whatever the COM object reports.
        /// </summary>
        extern bool IAdSectionPrivate.HasSelectedMarkups {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            set;
        }
        
        /// <summary>
        /// ReservedProperty12 to ReservedProperty20 carry VARIANTs both ways like the reserved
        /// properties of the other interfaces.
        /// </summary>
        extern object IAdSectionPrivate.ReservedProperty12 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        extern object IAdSectionPrivate.ReservedProperty13 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        extern object IAdSectionPrivate.ReservedProperty14 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        extern object IAdSectionPrivate.ReservedProperty15 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        extern object IAdSectionPrivate.ReservedProperty16 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        extern object IAdSectionPrivate.ReservedProperty17 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        extern object IAdSectionPrivate.ReservedProperty18 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        extern object IAdSectionPrivate.ReservedProperty19 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        extern object IAdSectionPrivate.ReservedProperty20 {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }
        
        /// <summary>
        /// Explicit ReservedMethod11 to ReservedMethod20 for IAdSectionPrivate. They run only
        /// through that interface and are separate from the public methods of the same names.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdSectionPrivate.ReservedMethod11();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdSectionPrivate.ReservedMethod12();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdSectionPrivate.ReservedMethod13();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdSectionPrivate.ReservedMethod14();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdSectionPrivate.ReservedMethod15();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdSectionPrivate.ReservedMethod16();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdSectionPrivate.ReservedMethod17();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdSectionPrivate.ReservedMethod18();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdSectionPrivate.ReservedMethod19();
        
        /// <summary>
        /// Last member. The class declares no constructor or field, so creation goes through the
        /// implicit COM constructor, and the only cleanup is releasing the COM reference.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        extern void IAdSectionPrivate.ReservedMethod20();
    }
}
