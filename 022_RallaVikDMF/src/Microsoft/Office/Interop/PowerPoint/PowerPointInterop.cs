/*
 * Declares the slice of the PowerPoint COM object model that the program calls, as managed
 * interfaces and enums that the runtime binds to the application's objects by GUID and dispatch
 * ID. A typical path starts at _Application. From there, ActiveWindow leads to
 * DocumentWindow.Selection, and Selection.SlideRange.Shapes can add a picture or a textbox. The
 * returned Shape leads through TextFrame to a TextRange whose Text can be read or written. Every
 * member is InternalCall, so each property read or method call goes across to the running
 * application rather than to managed code.
 */
#pragma warning disable 1591

namespace Microsoft.Office.Interop.PowerPoint
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using Microsoft.Office.Core;


    /// <summary>
    /// The default member, Caption, uses DispId 0, which is the COM default-value ID. Left, Top,
    /// Width and Height are floats that can be both read and written, so assigning one moves or
    /// resizes the window. HWND comes back as an int.
    /// </summary>
    [DefaultMember("Caption")]
    [Guid("91493457-5A91-11CF-8700-00AA0060263B")]
    [ComImport]
    [TypeIdentifier]
    public interface DocumentWindow
    {
        [DispId(2020)]
        int HWND { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2020)] get; }

        [DispId(0)]
        string Caption { [MethodImpl(MethodImplOptions.InternalCall), DispId(0)][return: MarshalAs(UnmanagedType.BStr)] get; }

        [DispId(2010)]
        float Left { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2010)] get; [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2010)] [param: In] set; }

        [DispId(2011)]
        float Top { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2011)] get; [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2011)] [param: In] set; }

        [DispId(2012)]
        float Width { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2012)] get; [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2012)] [param: In] set; }

        [DispId(2013)]
        float Height { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2013)] get; [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2013)] [param: In] set; }

        [DispId(2003)]
        Selection Selection { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2003)][return: MarshalAs(UnmanagedType.Interface)] get; }
    }

    /// <summary>
    /// The explicit values are passed to the application as plain integers. Renumbering any member
    /// would change what the application receives. The gaps in the sequence, and ppRDIAll at 99,
    /// have to stay exactly as written.
    /// </summary>
    [Guid("3B006E87-E68C-4933-9095-BBB3336FE234")]
    [TypeIdentifier("91493440-5a91-11cf-8700-00aa0060263b", "Microsoft.Office.Interop.PowerPoint.PpRemoveDocInfoType")]
    public enum PpRemoveDocInfoType
    {
        ppRDIComments = 1,
        ppRDIRemovePersonalInformation = 4,
        ppRDIDocumentProperties = 8,
        ppRDIDocumentWorkspace = 10,
        ppRDIInkAnnotations = 11,
        ppRDIPublishPath = 13,
        ppRDIDocumentServerProperties = 14,
        ppRDIDocumentManagementPolicy = 15,
        ppRDIContentType = 16,
        ppRDISlideUpdateInformation = 17,
        ppRDIAll = 99,
    }

    /// <summary>
    /// With no explicit values, the members number 0 to 3 in order, so ppSelectionNone is 0 and
    /// ppSelectionText is 3. Inserting a member anywhere but the end would shift every later value.
    /// </summary>
    [Guid("68CF3B66-38FC-4CC7-88CA-07C394CC6A4A")]
    [TypeIdentifier("91493440-5a91-11cf-8700-00aa0060263b", "Microsoft.Office.Interop.PowerPoint.PpSelectionType")]
    public enum PpSelectionType
    {
        ppSelectionNone,
        ppSelectionSlides,
        ppSelectionShapes,
        ppSelectionText,
    }

    /// <summary>
    /// Count is the only member added to the inherited Collection interface and uses DispId 11.
    /// Item is named as the default member.
    /// </summary>
    [DefaultMember("Item")]
    [Guid("91493462-5A91-11CF-8700-00AA0060263B")]
    [ComImport]
    [TypeIdentifier]
    public interface Presentations : Collection
    {
        [DispId(11)]
        int Count { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(11)] get; }
    }

    /// <summary>
    /// TextRange, SlideRange and Type are separate dispatch calls. Reading one property twice asks
    /// the application twice.
    /// </summary>
    [Guid("91493454-5A91-11CF-8700-00AA0060263B")]
    [ComImport]
    [TypeIdentifier]
    public interface Selection
    {
        [DispId(2010)]
        TextRange TextRange { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2010)][return: MarshalAs(UnmanagedType.Interface)] get; }

        [DispId(2008)]
        SlideRange SlideRange { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2008)][return: MarshalAs(UnmanagedType.Interface)] get; }

        [DispId(2007)]
        PpSelectionType Type { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2007)] get; }
    }

    /// <summary>
    /// TextFrame is the step from a shape to its text, through TextFrame.TextRange. Select takes a
    /// tri-state Replace flag that is sent as msoTrue when the caller omits it.
    /// </summary>
    [Guid("91493479-5A91-11CF-8700-00AA0060263B")]
    [ComImport]
    [TypeIdentifier]
    public interface Shape
    {
        [DispId(121)]
        TextFrame TextFrame { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(121)][return: MarshalAs(UnmanagedType.Interface)] get; }

        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(2011)]
        void Select([In] MsoTriState Replace = MsoTriState.msoTrue);
    }

    [DefaultMember("Item")]
    [Guid("91493475-5A91-11CF-8700-00AA0060263B")]
    [ComImport]
    [TypeIdentifier]
    public interface Shapes : IEnumerable
    {
        /// <summary>
        /// Left and Top are required. Width and Height are sent as -1f when omitted. The returned
        /// Shape is the handle for selecting the new picture afterwards.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(15)]
        [return: MarshalAs(UnmanagedType.Interface)]
        Shape AddPicture([In, MarshalAs(UnmanagedType.BStr)] string FileName, [In] MsoTriState LinkToFile, [In] MsoTriState SaveWithDocument, [In] float Left, [In] float Top, [In] float Width = -1f, [In] float Height = -1f);
        
        /// <summary>
        /// All five arguments are required. The new shape's text is set through
        /// TextFrame.TextRange.Text on the returned Shape.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(19)]
        [return: MarshalAs(UnmanagedType.Interface)]
        Shape AddTextbox([In] MsoTextOrientation Orientation, [In] float Left, [In] float Top, [In] float Width, [In] float Height);
    }

    /// <summary>
    /// Shapes is the way from a slide range to AddPicture and AddTextbox, for example through
    /// Selection.SlideRange.Shapes.
    /// </summary>
    [DefaultMember("Item")]
    [Guid("9149346B-5A91-11CF-8700-00AA0060263B")]
    [ComImport]
    [TypeIdentifier]
    public interface SlideRange : IEnumerable
    {
        [DispId(2003)]
        Shapes Shapes { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2003)][return: MarshalAs(UnmanagedType.Interface)] get; }
    }

    [Guid("91493484-5A91-11CF-8700-00AA0060263B")]
    [ComImport]
    [TypeIdentifier]
    public interface TextFrame
    {
        [DispId(2004)]
        TextRange TextRange { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2004)][return: MarshalAs(UnmanagedType.Interface)] get; }
    }

    /// <summary>
    /// Text is both the default member and DispId 0, so reading or assigning the range's value
    /// means its Text. InsertAfter sends an empty string when called without an argument and
    /// returns a TextRange.
    /// </summary>
    [DefaultMember("Text")]
    [Guid("9149348F-5A91-11CF-8700-00AA0060263B")]
    [ComImport]
    [TypeIdentifier]
    public interface TextRange : Collection
    {
        [DispId(0)]
        string Text { [MethodImpl(MethodImplOptions.InternalCall), DispId(0)][return: MarshalAs(UnmanagedType.BStr)] get; [MethodImpl(MethodImplOptions.InternalCall), DispId(0)] [param: In, MarshalAs(UnmanagedType.BStr)] set; }

        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(2017)]
        [return: MarshalAs(UnmanagedType.Interface)]
        TextRange InsertAfter([In, MarshalAs(UnmanagedType.BStr)] string NewText = "");
    }

    /// <summary>
    /// The entry object from which Presentations, ActivePresentation, ActiveWindow and COMAddIns
    /// are reached. Name is the default member under DispId 0. Version is returned as a string, not
    /// a number.
    /// </summary>
    [DefaultMember("Name")]
    [Guid("91493442-5A91-11CF-8700-00AA0060263B")]
    [ComImport]
    [TypeIdentifier]
    public interface _Application
    {
        [DispId(0)]
        string Name { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(0)][return: MarshalAs(UnmanagedType.BStr)] get; }

        [DispId(2001)]
        Presentations Presentations { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2001)][return: MarshalAs(UnmanagedType.Interface)] get; }

        [DispId(2005)]
        Presentation ActivePresentation { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2005)][return: MarshalAs(UnmanagedType.Interface)] get; }

        [DispId(2035)]
        Microsoft.Office.Core.COMAddIns COMAddIns { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2035)][return: MarshalAs(UnmanagedType.Interface)]get; }
        
        [DispId(2014)]
        string Version { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2014)][return: MarshalAs(UnmanagedType.BStr)] get; }

        [DispId(2004)]
        DocumentWindow ActiveWindow { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2004)][return: MarshalAs(UnmanagedType.Interface)] get; }
    }
}
