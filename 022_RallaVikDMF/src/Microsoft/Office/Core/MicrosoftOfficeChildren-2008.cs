using System;
using System.Collections;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
	//
	// Summary:
	//     Specifies a tri-state Boolean value.
	[TypeIdentifier("2df8d04c-5bfa-101b-bde5-00aa0044de52", "Microsoft.Office.Core.MsoTriState")]
	public enum MsoTriState
	{
		//
		// Summary:
		//     True; use -1 where supported.
		msoTrue = -1,
		//
		// Summary:
		//     False; use 0 where supported.
		msoFalse = 0,
		//
		// Summary:
		//     Use 1 where supported.
		msoCTrue = 1,
		//
		// Summary:
		//     Use -3 where supported.
		msoTriStateToggle = -3,
		//
		// Summary:
		//     Use -2 where supported.
		msoTriStateMixed = -2
	}

	//
	// Summary:
	//     Specifies an enumerated constant used to set the picture compression for an embedded
	//     object.
	[TypeIdentifier("2df8d04c-5bfa-101b-bde5-00aa0044de52", "Microsoft.Office.Core.MsoPictureCompress")]
	public enum MsoPictureCompress
	{
		//
		// Summary:
		//     Use the default settings.
		msoPictureCompressDocDefault = -1,
		//
		// Summary:
		//     Set the compression to false.
		msoPictureCompressFalse = 0,
		//
		// Summary:
		//     Set the compression to true.
		msoPictureCompressTrue = 1
	}

	//
	// Summary:
	//     Specifies value that corresponds with the orientation and direction of text
	//     in a shape.
	[TypeIdentifier("2df8d04c-5bfa-101b-bde5-00aa0044de52", "Microsoft.Office.Core.MsoTextOrientation")]
	public enum MsoTextOrientation
	{
		//
		// Summary:
		//     A mix of orientations.
		msoTextOrientationMixed = -2,
		//
		// Summary:
		//     Horizontal text.
		msoTextOrientationHorizontal = 1,
		//
		// Summary:
		//     Vertical text that reads from bottom to top.
		msoTextOrientationUpward = 2,
		//
		// Summary:
		//     Vertical text that reads from top to bottom.
		msoTextOrientationDownward = 3,
		//
		// Summary:
		//     Vertical text for East Asian languages.
		msoTextOrientationVerticalFarEast = 4,
		//
		// Summary:
		//     Vertical text.
		msoTextOrientationVertical = 5,
		//
		// Summary:
		//     Horizontal text for East Asian languages, rotated.
		msoTextOrientationHorizontalRotatedFarEast = 6
	}

	// Summary:
	//     Exposes the properties of a COM add-in. Use the Item method of the
	//     Microsoft.Office.Core.COMAddIns collection to refer to a specific instance
	//     of a particular add-in.
	[TypeIdentifier("2df8d04c-5bfa-101b-bde5-00aa0044de52", "Microsoft.Office.Core.COMAddIn")]
	[ComImport]
	[Guid("000C033A-0000-0000-C000-000000000046")]
	[DefaultMember("Description")]
	public interface COMAddIn : _IMsoDispObj
	{
		//
		// Summary:
		//     Gets or sets the description of the add-in.
		[DispId(0)]
		string Description
		{
			// Dispatched by DispId 0, which is also the default member. BStr marshalling converts
			// to and from a managed string.
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(0)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			// The value is marshalled in as a BStr.
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(0)]
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}

		//
		// Summary:
		//     Gets or sets the object exposed by the add-in.
		[DispId(7)]
		object Object
		{
			// The add-in's exposed object comes back as IDispatch, so members on it are reached
			// late bound.
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(7)]
			[return: MarshalAs(UnmanagedType.IDispatch)]
			get;
			// Any assigned value must support IDispatch to be marshalled.
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(7)]
			[param: In]
			[param: MarshalAs(UnmanagedType.IDispatch)]
			set;
		}

	}

	//
	// Summary:
	//     Returns a collection of Microsoft.Office.Core.COMAddIn objects representing
	//     available add-ins that are displayed in the COM Add-Ins dialog box.
	[ComImport]
	[DefaultMember("Item")]
	[Guid("000C0339-0000-0000-C000-000000000046")]
	[TypeIdentifier("2df8d04c-5bfa-101b-bde5-00aa0044de52", "Microsoft.Office.Core.COMAddIns")]
	public interface COMAddIns : _IMsoDispObj, IEnumerable
	{
		//
		// Summary:
		//     Returns a single Microsoft.Office.Core.COMAddIn object from a collection.
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(0)]
		[return: MarshalAs(UnmanagedType.Interface)]
		COMAddIn Item([In][MarshalAs(UnmanagedType.Struct)] ref object Index);
	}

	//
	// Summary:
	//     Returns a collection of Microsoft.Office.Core.DocumentProperty objects from
	//     a document, presentation, or worksheet.
	[ComImport]
	[Guid("2DF8D04D-5BFA-101B-BDE5-00AA0044DE52")]
	[TypeIdentifier("2df8d04c-5bfa-101b-bde5-00aa0044de52", "Microsoft.Office.Core.DocumentProperties")]
	public interface DocumentProperties : IEnumerable
	{
		//
		// Summary:
		//     Returns a single object from a collection. Read-only Microsoft.Office.Core.DocumentProperty.
		[DispId(0)]
		DocumentProperty this[[In][MarshalAs(UnmanagedType.Struct)] object Index]
		{
			// LCIDConversion(1) makes the runtime pass the locale id as the unmanaged argument
			// after Index, so callers supply only Index. Index is a VARIANT, so either a number or
			// a property name can be passed.
			[MethodImpl(MethodImplOptions.InternalCall)]
			[LCIDConversion(1)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		//
		// Summary:
		//     Returns the number of objects in the collection. Read-only Integer.
		[DispId(4)]
		int Count
		{
			// Read-only count of properties in the collection.
			[MethodImpl(MethodImplOptions.InternalCall)]
			get;
		}
	}

	// Summary:
	//     Represents a built-in or custom defined document property.
	[ComImport]
	[DefaultMember("Value")]
	[Guid("2DF8D04E-5BFA-101B-BDE5-00AA0044DE52")]
	[TypeIdentifier("2df8d04c-5bfa-101b-bde5-00aa0044de52", "Microsoft.Office.Core.DocumentProperty")]
	public interface DocumentProperty
	{
		//
		// Summary:
		//     Deletes a property from the collection.
		[MethodImpl(MethodImplOptions.InternalCall)]
		void Delete();

		//
		// Summary:
		//     Value of the property as a VARIANT data type. Note: Items of type VT_DATE are
		//     returned as DOUBLE in which the fraction part represents the fraction of a day
		//     since midnight. Read/write variant expression.
		[DispId(0)]
		object Value
		{
			// LCIDConversion(0) inserts the locale id as the first unmanaged argument. Dates come
			// back as a double giving days, with the fraction as part of a day. For example, 0.5
			// means noon.
			[MethodImpl(MethodImplOptions.InternalCall)]
			[LCIDConversion(0)]
			[return: MarshalAs(UnmanagedType.Struct)]
			get;
			// The value is marshalled as a VARIANT, so the stored type follows the managed type
			// passed in.
			[MethodImpl(MethodImplOptions.InternalCall)]
			[LCIDConversion(0)]
			[param: In]
			[param: MarshalAs(UnmanagedType.Struct)]
			set;
		}
	}

	/// <summary>
	/// TypeIdentifier allows this locally declared interface to be treated as equivalent to the
	/// Office type with the same identifier, so it can be passed where that type is expected.
	/// </summary>
	[Guid("000C03A7-0000-0000-C000-000000000046")]
	[ComImport]
	[TypeIdentifier("2df8d04c-5bfa-101b-bde5-00aa0044de52", "Microsoft.Office.Core.IRibbonUI")]
	public interface IRibbonUI
	{
		//
		// Summary:
		//     Invalidates the UI, so that all controls in the ribbon are refreshed.
		[DispId(1)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void Invalidate();
	}

	//
	// Summary:
	//     Control in custom UI generated from RibbonX XML markup.
	[ComImport]
	[Guid("000C0395-0000-0000-C000-000000000046")]
	[TypeIdentifier("2df8d04c-5bfa-101b-bde5-00aa0044de52", "Microsoft.Office.Core.IRibbonControl")]
	public interface IRibbonControl
	{
		//
		// Summary:
		//     Gets the id attribute value.
		[DispId(1)]
		string Id
		{
			// Returns the id attribute from the ribbon markup, which identifies the control that
			// raised a callback.
			[DispId(1)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}
	}

	/// <summary>
	/// Declared only so that the type name exists for equivalence with the Office delegate.
	/// </summary>
	[TypeIdentifier("2df8d04c-5bfa-101b-bde5-00aa0044de52", "Microsoft.Office.Core._CommandBarsEvents_OnUpdateEventHandler")]
	public delegate void _CommandBarsEvents_OnUpdateEventHandler();

	/// <summary>
	/// Declared members are called by DispId, so each DispId must match the library's value
	/// exactly.
	/// </summary>
	[ComImport]
	[DefaultMember("Item")]
	[Guid("000CDB09-0000-0000-C000-000000000046")]
	[TypeIdentifier("2df8d04c-5bfa-101b-bde5-00aa0044de52", "Microsoft.Office.Core._CustomXMLParts")]
	public interface _CustomXMLParts : _IMsoDispObj, IEnumerable
	{
		//
		// Summary:
		//     Adds a Microsoft.Office.Core.CustomXMLPart to the Microsoft.Office.Core.CustomXMLparts
		//     collection.
		//
		// Returns:
		//     Microsoft.Office.Core.CustomXMLPart
		//
		// Parameters:
		//   XML:
		//     Optional. The string to be used as the value of the part.
		//
		//   SchemaCollection:
		//     The Microsoft.Office.interop.XMLSchemaCollection containing the schemas to
		//     be used to validate the part's markup.
		[DispId(1610809347)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.Interface)]
		CustomXMLPart Add([In][Optional][DefaultParameterValue("")][MarshalAs(UnmanagedType.BStr)]
			string XML, [In][Optional][MarshalAs(UnmanagedType.Struct)] object SchemaCollection);

		//
		// Summary:
		//     Returns an enumerator that can iterate the Microsoft.Office.Core.CustomXMLparts
		//     collection.
		[DispId(-4)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
		IEnumerator GetEnumerator();
	}
}

namespace Microsoft.Office.Interop.Excel
{
	/// <summary>
	/// Only Count is declared. Enumeration comes through IEnumerable.
	/// </summary>
	[ComImport]
	[Guid("000208DB-0000-0000-C000-000000000046")]
	[DefaultMember("_Default")]
	[TypeIdentifier("00020813-0000-0000-c000-000000000046", "Microsoft.Office.Interop.Excel.Workbooks")]
	public interface Workbooks : IEnumerable
	{
		//
		// Summary:
		//     Returns the number of objects in the collection (read-only Integer ).
		[DispId(118)]
		int Count
		{
			// DispId 118 must match Excel's Count member.
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(118)]
			get;
		}
	}
	//
	// Summary:
	//     Represents a window in Microsoft Excel. The window that has the focus or was
	//     displayed last is the active window.
	[ComImport]
	[TypeIdentifier("00020813-0000-0000-c000-000000000046", "Microsoft.Office.Interop.Excel.Window")]
	[Guid("00020893-0000-0000-C000-000000000046")]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	public interface Window
	{
		//
		// Summary:
		//     Gets or sets the height of the window, in points.
		[DispId(123)]
		double Height
		{
			// Calls on this IDispatch interface bind by DispId, so declaration order does not
			// matter but DispId values must match Excel.
			[MethodImpl(MethodImplOptions.InternalCall | MethodImplOptions.PreserveSig)]
			[DispId(123)]
			get;
			// Sets the window height in points.
			[MethodImpl(MethodImplOptions.InternalCall | MethodImplOptions.PreserveSig)]
			[DispId(123)]
			set;
		}
		//
		// Summary:
		//     Gets or sets the width of the window, in points.
		[DispId(122)]
		double Width
		{
			// Width in points, bound by DispId 122.
			[MethodImpl(MethodImplOptions.InternalCall | MethodImplOptions.PreserveSig)]
			[DispId(122)]
			get;
			// Sets the width in points.
			[MethodImpl(MethodImplOptions.InternalCall | MethodImplOptions.PreserveSig)]
			[DispId(122)]
			set;
		}
		//
		// Summary:
		//     Gets or sets the distance, in points, from the left edge of the client area
		//     to the left edge of the window.
		[DispId(127)]
		double Left
		{
			// Left is measured in points from the client area edge.
			[MethodImpl(MethodImplOptions.InternalCall | MethodImplOptions.PreserveSig)]
			[DispId(127)]
			get;
			// Sets the left offset in points.
			[MethodImpl(MethodImplOptions.InternalCall | MethodImplOptions.PreserveSig)]
			[DispId(127)]
			set;
		}
		//
		// Summary:
		//     Gets or sets the distance, in points, from the top edge of the client area
		//     to the top edge of the window.
		[DispId(126)]
		double Top
		{
			// Top is measured in points from the client area edge.
			[MethodImpl(MethodImplOptions.InternalCall | MethodImplOptions.PreserveSig)]
			[DispId(126)]
			get;
			// Sets the top offset in points.
			[MethodImpl(MethodImplOptions.InternalCall | MethodImplOptions.PreserveSig)]
			[DispId(126)]
			set;
		}
	}

	//
	// Summary:
	//     Represents a cell, a row, a column, a selection of cells containing one or
	//     more contiguous blocks of cells, or a 3-D range.
	//
	//     Each contiguous block of cells within a range object is referred to as an area,
	//     For example, the following range object, which consists of the range A1:B3
	//     and the range D5:E9, has two areas:
	//
	//     Range("A1:B3,D5:E9").Areas.Count returns 2.
	//
	//     The following three-dimensional range has 12 areas:
	//
	//     Range("Sheet1:Sheet12!A1").Areas.Count returns 12
	[ComImport]
	[Guid("00020846-0000-0000-C000-000000000046")]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	[TypeIdentifier("00020813-0000-0000-c000-000000000046", "Microsoft.Office.Interop.Excel.Range")]
	public interface Range : IEnumerable
	{
		//
		// Summary:
		//     Returns/sets an object that represents the value of a Microsoft.Office.Interop.Excel.Range
		//     object. Read/write Variant.
		//
		// Returns:
		//     An object that represents the value of the specified Range.
		[IndexerName("Value")]
		[DispId(6)]
		object this[[In][Optional][MarshalAs(UnmanagedType.Struct)] object RangeValueDataType]
		{
			// IndexerName exposes this as Value. The argument is optional, so callers may omit the
			// data type.
			[MethodImpl(MethodImplOptions.InternalCall | MethodImplOptions.PreserveSig)]
			[DispId(6)]
			[return: MarshalAs(UnmanagedType.Struct)]
			get;
			// Writes the range value as a VARIANT, with the optional data type argument.
			[MethodImpl(MethodImplOptions.InternalCall | MethodImplOptions.PreserveSig)]
			[DispId(6)]
			[param: In]
			[param: Optional]
			[param: MarshalAs(UnmanagedType.Struct)]
			set;
		}
	}
}

namespace Microsoft.Office.Interop.Excel
{
	//
	// Summary:
	//     Returns an object that enumerates the workbooks. Provides properties to get
	//     the workbook in which the macro is running and to get the active workbook.
	//     Used to create a new workbook.
	[ComImport]
	[Guid("000208D5-0000-0000-C000-000000000046")]
	[DefaultMember("_Default")]
	[TypeIdentifier("00020813-0000-0000-c000-000000000046", "Microsoft.Office.Interop.Excel._Application")]
	public interface _Application
	{
		//
		// Summary:
		//     Returns a Microsoft.Office.Interop.Excel.Range object that represents the active
		//     cell in the active window. (Read-only Range)
		//
		// Returns:
		//     Microsoft.Office.Interop.Excel.Range
		[DispId(305)]
		Range ActiveCell
		{
			// Returns the active cell in the active window.
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(305)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}
		//
		// Summary:
		//     Returns a Window object that represents the active window (the visible window
		//     on top). (Read-only Window)
		//
		// Returns:
		//     Microsoft.Office.Interop.Excel.Window
		[DispId(759)]
		Window ActiveWindow
		{
			// Returns the window on top.
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(759)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}
		//
		// Summary:
		//     Returns a Workbook object that represents the workbook in the active window
		//     (the window on top). If no workbook is open, then ActiveWorkbook returns Nothing.
		//     (Read-only Workbook)
		//
		// Returns:
		//     Microsoft.Office.Interop.Excel.Workbook representing the workbook in the active
		//     window (the window on top). If no workbook is open, then ActiveWorkbook returns
		//     Nothing.
		[DispId(308)]
		Workbook ActiveWorkbook
		{
			// Null when no workbook is open, so callers must check before use.
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(308)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}
		//
		// Summary:
		//     Returns an object that represents all available Microsoft.Office.Interop.Excel.CommandBar
		//     objects (both built-in and custom) in Microsoft Excel. (Read-only CommandBars)
		//
		// Returns:
		//     Microsoft.Office.Core.CommandBars
		[DispId(1439)]
		Microsoft.Office.Core.CommandBars CommandBars
		{
			// CommandBars for Excel, typed with the Office core interface.
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1439)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}
		// Summary:
		//     Returns a Workbooks object that represents the collection of Microsoft.Office.Interop.Excel.Workbook
		//     objects currently open in Microsoft Excel. (Read-only Workbooks)
		//
		// Returns:
		//     Workbooks representing the collection of Microsoft.Office.Interop.Excel.Workbook
		//     objects currently open in Microsoft Excel.
		[DispId(572)]
		Workbooks Workbooks
		{
			// Count on the returned collection gives the number of open workbooks.
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(572)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}
		/// <summary>
		/// Default member with DispId 0, matching DefaultMember("_Default") on the type.
		/// </summary>
		[DispId(0)]
		string _Default
		{
			// Returned as a BStr string.
			[DispId(0)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}
		//
		// Summary:
		//     Gets the version of Microsoft Excel.
		[DispId(392)]
		string Version
		{
			// The version is returned as a string, so compare it by parsing rather than as text.
			[DispId(392)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			[LCIDConversion(0)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}
		//
		// Summary:
		//     Returns a collection of Microsoft.Office.Core.COMAddIn objects representing
		//     available add-ins that are displayed in the COM Add-Ins dialog box.
		[DispId(1796)]
		Microsoft.Office.Core.COMAddIns COMAddIns
		{
			// Item on the returned collection takes a ref VARIANT index, so it accepts a number or
			// a name.
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1796)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}
		//
		// Summary:
		//     Returns a Long value that represents the handle of the Microsoft Excel
		//     window. Read-only.
		//
		// Returns:
		//     Long value representing the handle of the Microsoft Excel window.
		[DispId(1950)]
		int Hwnd
		{
			// The window handle comes back as a 32-bit int. Convert it to IntPtr before passing it
			// to Win32 calls.
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1950)]
			get;
		}
	}

	//
	// Summary:
	//     Represents a Microsoft Excel workbook. All references to a Workbook object
	//     in this Help are references to a member of the Microsoft.Office.Interop.Excel.Workbooks
	//     collection. It is not a separate object type.
	[ComImport]
	[Guid("000208DA-0000-0000-C000-000000000046")]
	[TypeIdentifier("00020813-0000-0000-C000-000000000046", "Microsoft.Office.Interop.Excel._Workbook")]
	public interface _Workbook
	{
		//
		// Summary:
		//     Returns an Microsoft.Office.Interop.Excel.Application object that represents
		//     Microsoft Excel. (Read-only Application)
		//
		// Returns:
		//     Microsoft.Office.Interop.Excel.Application
		[DispId(148)]
		Application Application
		{
			// Returns the owning Excel application.
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(148)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		//
		// Summary:
		//     Returns an object that represents the active sheet (the sheet on top) in the
		//     active window (the window on top) or in the specified window or workbook. If
		//     no workbook is open, then returns Nothing.
		[DispId(307)]
		object ActiveSheet
		{
			// Returned as IDispatch because the active sheet may be a worksheet or a chart.
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(307)]
			[return: MarshalAs(UnmanagedType.IDispatch)]
			get;
		}
		//
		// Summary:
		//     Closes an open workbook.
		//
		// Parameters:
		//   SaveChanges:
		//     true to save changes to the workbook.
		//
		//   Filename:
		//     The name that Microsoft Excel uses to save the workbook. If you omit this argument,
		//     Microsoft Excel uses the current workbook name. Optional.
		//
		//   RouteWorkbook:
		//     true to route the workbook to the next recipient when finished.
		[MethodImpl(MethodImplOptions.InternalCall)]
		[LCIDConversion(3)]
		[DispId(277)]
		void Close([In][Optional][MarshalAs(UnmanagedType.Struct)] object SaveChanges, [In][Optional][MarshalAs(UnmanagedType.Struct)]
			object Filename, [In][Optional][MarshalAs(UnmanagedType.Struct)] object RouteWorkbook);
		//
		// Summary:
		//     Returns a String value that represents the name of the workbook, including
		//     its path on disk. Read-only.
		//
		// Returns:
		//     String value that represents the name of the workbook, including its path.
		[DispId(289)]
		string FullName
		{
			// LCIDConversion(0) supplies the locale id as the first unmanaged argument.
			[DispId(289)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			[LCIDConversion(0)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}
		//
		// Summary:
		//     Indicates whether the active workbook is open and in a checked-out state. Returns
		//     TRUE if you can perform the Microsoft.Office.Interop.Excel.Workbook.CheckIn
		//     method. Otherwise, it is FALSE. (Read-only Boolean)
		//
		// Returns:
		//     TRUE if you can perform the Microsoft.Office.Interop.Excel.Workbook.CheckIn
		//     method. Otherwise, it is FALSE.
		[DispId(2053)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		bool CanCheckIn();
		//
		// Summary:
		//     Deletes any data in a workbook that can't be deleted by using the user interface.
		//     This can include, but isn't limited to, deleting personal information, or document
		//     statistics (such as the number of bytes of data).
		//
		// Parameters:
		//   RemoveDocInfoType:
		//     Required Microsoft.Office.Interop.Excel.XlRemoveDocInfoType. The type of data
		//     to be deleted.
		[DispId(2514)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void RemoveDocumentInformation([In] XlRemoveDocInfoType RemoveDocInfoType);
	}

	//
	// Summary:
	//     Specified the type of document information to delete in the RemoveDocumentInformation
	//     method.
	[TypeIdentifier("00020813-0000-0000-c000-000000000046", "Microsoft.Office.Interop.Excel.XlRemoveDocInfoType")]
	public enum XlRemoveDocInfoType
	{
		//
		// Summary:
		//     Remove comments.
		xlRDIComments = 1,
		//
		// Summary:
		//     Remove personal information.
		xlRDIRemovePersonalInformation = 4,
		//
		// Summary:
		//     Remove email header.
		xlRDIEmailHeader = 5,
		//
		// Summary:
		//     Remove routing slip.
		xlRDIRoutingSlip = 6,
		//
		// Summary:
		//     Remove send for review.
		xlRDISendForReview = 7,
		//
		// Summary:
		//     Remove document properties.
		xlRDIDocumentProperties = 8,
		//
		// Summary:
		//     Remove document workspace.
		xlRDIDocumentWorkspace = 10,
		//
		// Summary:
		//     Remove ink annotations.
		xlRDIInkAnnotations = 11,
		//
		// Summary:
		//     Remove scenario comments.
		xlRDIScenarioComments = 12,
		//
		// Summary:
		//     Remove publish info.
		xlRDIPublishInfo = 13,
		//
		// Summary:
		//     Remove document server properties.
		xlRDIDocumentServerProperties = 14,
		//
		// Summary:
		//     Remove document management policy.
		xlRDIDocumentManagementPolicy = 15,
		//
		// Summary:
		//     Remove content type.
		xlRDIContentType = 16,
		//
		// Summary:
		//     Remove defined name comments.
		xlRDIDefinedNameComments = 18,
		//
		// Summary:
		//     Remove inactive data connections.
		xlRDIInactiveDataConnections = 19,
		//
		// Summary:
		//     Remove printer path.
		xlRDIPrinterPath = 20,
		//
		// Summary:
		//     Remove inline web extensions.
		xlRDIInlineWebExtensions = 21,
		//
		// Summary:
		//     Remove task pane web extensions.
		xlRDITaskpaneWebExtensions = 22,
		//
		// Summary:
		//     Remove Excel data model.
		xlRDIExcelDataModel = 23,
		//
		// Summary:
		//     Remove all.
		xlRDIAll = 99
	}
}
