/*
 * Declares the part of the Word COM object model that the program uses, as managed interfaces and
 * enums bound to the application by GUID and dispatch ID. Selection is the hub. Its text can be
 * read or set directly or through its Range, a file can be inserted at it, and pictures are added
 * through its InlineShapes. Hyperlinks.Add takes an anchor object, and the two enums carry the
 * integer codes for protection type and for document-information removal.
 */
namespace Microsoft.Office.Interop.Word
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Caption can be both read and written under DispId 0. SetFocus is a call with no arguments
    /// and no result.
    /// </summary>
    [DefaultMember("Caption")]
    [Guid("00020962-0000-0000-C000-000000000046")]
    [ComImport]
    [TypeIdentifier]
    public interface Window
    {
        [DispId(0)]
        string Caption { [MethodImpl(MethodImplOptions.InternalCall), DispId(0)][return: MarshalAs(UnmanagedType.BStr)] get; [MethodImpl(MethodImplOptions.InternalCall), DispId(0)] [param: In, MarshalAs(UnmanagedType.BStr)] set; }

        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(109)]
        void SetFocus();
    }

    /// <summary>
    /// Count is read under DispId 2. Item is named as the default member.
    /// </summary>
    [DefaultMember("Item")]
    [Guid("0002096C-0000-0000-C000-000000000046")]
    [ComImport]
    [TypeIdentifier]
    public interface Documents : IEnumerable
    {
        [DispId(2)]
        int Count { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(2)] get; }
    }

    /// <summary>
    /// Text is the default member under DispId 0, read and written as a BSTR.
    /// </summary>
    [DefaultMember("Text")]
    [Guid("0002095E-0000-0000-C000-000000000046")]
    [ComImport]
    [TypeIdentifier]
    public interface Range
    {
        [DispId(0)]
        string Text { [MethodImpl(MethodImplOptions.InternalCall), DispId(0)][return: MarshalAs(UnmanagedType.BStr)] get; [MethodImpl(MethodImplOptions.InternalCall), DispId(0)] [param: In, MarshalAs(UnmanagedType.BStr)] set; }
    }

    /// <summary>
    /// Text can be set either directly here or through Range.Text. Both are separate dispatch calls
    /// to Word.
    /// </summary>
    [DefaultMember("Text")]
    [Guid("00020975-0000-0000-C000-000000000046")]
    [ComImport]
    [TypeIdentifier]
    public interface Selection
    {
        [DispId(0)]
        string Text { [MethodImpl(MethodImplOptions.InternalCall), DispId(0)][return: MarshalAs(UnmanagedType.BStr)] get; [MethodImpl(MethodImplOptions.InternalCall), DispId(0)] [param: In, MarshalAs(UnmanagedType.BStr)] set; }

        [DispId(0x190)]
        Range Range { [MethodImpl(MethodImplOptions.InternalCall), DispId(0x190)] [return: MarshalAs(UnmanagedType.Interface)] get; }

        /// <summary>
        /// The optional arguments are by-reference objects, so a C# caller may omit them and
        /// Type.Missing is sent in their place. Only FileName is required.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x7b)]
        void InsertFile([In, MarshalAs(UnmanagedType.BStr)] string FileName, [In, Optional, MarshalAs(UnmanagedType.Struct)] ref object Range, [In, Optional, MarshalAs(UnmanagedType.Struct)] ref object ConfirmConversions, [In, Optional, MarshalAs(UnmanagedType.Struct)] ref object Link, [In, Optional, MarshalAs(UnmanagedType.Struct)] ref object Attachment);

        [DispId(0x19b)]
        InlineShapes InlineShapes { [MethodImpl(MethodImplOptions.InternalCall), DispId(0x19b)] [return: MarshalAs(UnmanagedType.Interface)] get; }
    }

    /// <summary>
    /// wdNoProtection is -1, and the other members run from 0 to 3. A check for an unprotected
    /// state therefore compares with -1, not 0.
    /// </summary>
    [Guid("992D8289-31EF-3821-87EE-F4994C1C6F55")]
    [TypeIdentifier("00020905-0000-0000-c000-000000000046", "Microsoft.Office.Interop.Word.WdProtectionType")]
    public enum WdProtectionType
    {
        wdNoProtection = -1,
        wdAllowOnlyRevisions = 0,
        wdAllowOnlyComments = 1,
        wdAllowOnlyFormFields = 2,
        wdAllowOnlyReading = 3,
    }

    /// <summary>
    /// The values are sent to Word as integers. The gap after 11, and wdRDIAll at 99, must stay as
    /// written.
    /// </summary>
    [Guid("F52DEE7F-8295-3A23-9DB3-37609770B6B2")]
    [TypeIdentifier("00020905-0000-0000-c000-000000000046", "Microsoft.Office.Interop.Word.WdRemoveDocInfoType")]
    public enum WdRemoveDocInfoType
    {
        wdRDIComments = 1,
        wdRDIRevisions = 2,
        wdRDIVersions = 3,
        wdRDIRemovePersonalInformation = 4,
        wdRDIEmailHeader = 5,
        wdRDIRoutingSlip = 6,
        wdRDISendForReview = 7,
        wdRDIDocumentProperties = 8,
        wdRDITemplate = 9,
        wdRDIDocumentWorkspace = 10,
        wdRDIInkAnnotations = 11,
        wdRDIDocumentServerProperties = 14,
        wdRDIDocumentManagementPolicy = 15,
        wdRDIContentType = 16,
        wdRDITaskpaneWebExtensions = 17,
        wdRDIAll = 99,
    }

    [DefaultMember("Item")]
    [Guid("000209A9-0000-0000-C000-000000000046")]
    [ComImport]
    [TypeIdentifier]
    public interface InlineShapes : IEnumerable
    {
        /// <summary>
        /// FileName is required. LinkToFile, SaveWithDocument and Range are optional by-reference
        /// objects that may be omitted, in which case Type.Missing is sent.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(100)]
        [return: MarshalAs(UnmanagedType.Interface)]
        InlineShape AddPicture([In, MarshalAs(UnmanagedType.BStr)] string FileName, [In, Optional, MarshalAs(UnmanagedType.Struct)] ref object LinkToFile, [In, Optional, MarshalAs(UnmanagedType.Struct)] ref object SaveWithDocument, [In, Optional, MarshalAs(UnmanagedType.Struct)] ref object Range);
    }

    [DefaultMember("Item")]
    [Guid("0002099C-0000-0000-C000-000000000046")]
    [ComImport]
    [TypeIdentifier]
    public interface Hyperlinks : IEnumerable
    {
        /// <summary>
        /// Anchor is marshalled as IDispatch, so it must be a COM object such as a Range obtained
        /// from Word. The remaining arguments are optional by-reference objects.
        /// </summary>
        [DispId(101)]
        [return: MarshalAs(UnmanagedType.Interface)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        Hyperlink Add([In, MarshalAs(UnmanagedType.IDispatch)] object Anchor, [In, Optional, MarshalAs(UnmanagedType.Struct)] ref object Address, [In, Optional, MarshalAs(UnmanagedType.Struct)] ref object SubAddress, [In, Optional, MarshalAs(UnmanagedType.Struct)] ref object ScreenTip, [In, Optional, MarshalAs(UnmanagedType.Struct)] ref object TextToDisplay, [In, Optional, MarshalAs(UnmanagedType.Struct)] ref object Target);
    }
}
