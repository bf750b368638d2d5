/*
 * Lists the clipboard formats of a Windows Forms data object as InputRecord entries for native
 * callers, and wraps a shell file descriptor record with typed accessors. FormatEnumerator builds
 * its list once in the constructor, giving each format its registered id and a storage-medium
 * code. Next then hands the records out one at a time from CurrentIndex, which Reset and Skip
 * move. FileDescriptor either copies the fields of a FileRecord or NativeShellInfo, or starts
 * empty with only the progress flag set. Each setter of an optional value also turns on the flag
 * bit that marks that value as valid.
 */
using System ;
using System . Runtime . InteropServices ;
namespace NativeInterop {
 internal class FormatEnumerator   : IEnumFormatEtc {
  private const int TYMED_HGLOBAL = 1 ;
  private const int TYMED_GDI = 16 ;
  private const int TYMED_ENHMF = 64 ;
  /// <summary>
  /// Position of the record that Next returns next; it starts at 0.
  /// </summary>
  internal int CurrentIndex  ;
  internal System . Collections . ArrayList Formats  ;
  internal System . Windows . Forms . IDataObject DataObject  ;
  /// <summary>
  /// Takes the format list from the data object itself, so a null dataObject fails here before the
  /// other constructor runs.
  /// </summary>
  public FormatEnumerator ( System . Windows . Forms . IDataObject   dataObject )
   : this ( dataObject , dataObject . GetFormats ( ) )  {
  }
  public FormatEnumerator ( System . Windows . Forms . IDataObject   dataObject ,
    string [ ]   formats )  {
   this . DataObject  = null ;
   this . Formats  = new System . Collections . ArrayList ( ) ;
   CurrentIndex   = 0 ;
   this . DataObject  = dataObject ;
   this . Formats . Clear ( ) ;
                 InputRecord   record ;
   string   bitmapFormat = System . Windows . Forms . DataFormats . Bitmap ;
   string   metafileFormat = System . Windows . Forms . DataFormats . EnhancedMetafile ;
   string   textFormat = System . Windows . Forms . DataFormats . Text ;
   string   unicodeTextFormat = System . Windows . Forms . DataFormats . UnicodeText ;
   string   stringFormat = System . Windows . Forms . DataFormats . StringFormat ;
   string   otherStringFormat = System . Windows . Forms . DataFormats . StringFormat ;
   // A null format array leaves Formats empty, so the first call to Next already reports that no
   // records are left.
   if ( formats   != null )
    for ( int   index = 0 ;
     index < formats . Length ;
     index ++ )  {
    string   format = formats [ index ] ;
    record = new InputRecord   ( ) ;
    // DataFormats.GetFormat registers a name it does not know and returns its id, which is cut to
    // 16 bits here.
    record . Code   = ( ushort   ) ( System . Windows . Forms . DataFormats . GetFormat ( format ) . Id ) ;
    // X, Payload and Y get the same fixed values on every record, and Next writes these values
    // again when it copies a record out.
    record . X   = 1 ;
    record . Payload   = IntPtr . Zero ;
    record . Y   = - 1 ;
    // Bitmap gets the GDI medium and enhanced metafile gets the ENHMF medium; every other format,
    // whether listed in the text branch or not, gets HGLOBAL.
    if (   format . Equals ( bitmapFormat ) )
     record . Delta   = TYMED_GDI ;
    else if (   format . Equals ( metafileFormat ) )
     record . Delta   = TYMED_ENHMF ;
    else if (   format . Equals ( textFormat ) || format . Equals ( unicodeTextFormat ) || format . Equals ( stringFormat ) || format . Equals ( otherStringFormat ) || format . Equals ( System . Windows . Forms . DataFormats . Rtf ) || format . Equals ( System . Windows . Forms . DataFormats . CommaSeparatedValue ) || format . Equals ( System . Windows . Forms . DataFormats . FileDrop ) || format . Equals ( LogicNP . EZNamespaceExtensions . NSEDataObject . CFSTR_FILENAME ) || format . Equals ( LogicNP . EZNamespaceExtensions . NSEDataObject . CFSTR_FILENAMEW ) )
     record . Delta   = TYMED_HGLOBAL ;
    else
     record . Delta   = TYMED_HGLOBAL ;
    // Delta is never zero after the branches above, so every format becomes a record.
    if (   record . Delta   != 0 )
     this . Formats . Add (   ( object ) record ) ;
    }
  }
  public virtual int CopyFormatsTo ( IEnumFormatEtc   [ ]   enumerators )  {
   InputRecord   [ ]   records = new InputRecord   [ Formats . Count ] ;
   Formats . CopyTo ( records , 0 ) ;
   return 0 ;
  }
  /// <summary>
  /// Returns at most one record per call: it copies the entry at CurrentIndex and advances,
  /// returning 0 with fetched[0] set to 1. Once the list is used up it returns 1 with fetched[0]
  /// set to 0; with two formats, the third call returns 1.
  /// </summary>
  public virtual int Next ( int   count ,
    ref InputRecord   record ,
    int [ ]   fetched )  {
   if (   CurrentIndex   < Formats . Count )  {
    InputRecord   stored = (   InputRecord   ) Formats [ CurrentIndex   ] ;
    record . Code   = stored . Code   ;
    record . Delta   = stored . Delta   ;
    record . X   = 1 ;
    record . Payload   = IntPtr . Zero ;
    record . Y   = - 1 ;
    if (   fetched   != null )
     fetched [ 0 ] = 1 ;
    CurrentIndex   ++ ;
    return 0 ;
    }
   if (   fetched   != null )
    fetched [ 0 ] = 0 ;
   return 1 ;
  }
  public virtual int Reset ( )  {
   CurrentIndex   = 0 ;
   return 0 ;
  }
  public virtual int Skip ( int   count )  {
   // Adds count to the index; once the index reaches Formats.Count, Next returns 1.
   CurrentIndex   = CurrentIndex   + count  ;
   return 0 ;
  }
 }
} namespace LogicNP.EZNamespaceExtensions {
    // Managed wrapper for a shell FILEDESCRIPTOR.
    [StructLayout(LayoutKind.Sequential, CharSet=CharSet.Unicode)]
    public class FileDescriptor
    {
        /// <summary>
        /// These bits in Flags mark which optional fields hold valid values, and the property
        /// setters below OR them in.
        /// </summary>
        private const uint FD_ATTRIBUTES = 0x4;
        private const uint FD_CREATETIME = 0x8;
        private const uint FD_ACCESSTIME = 0x10;
        private const uint FD_WRITESTIME = 0x20;
        private const uint FD_FILESIZE = 0x40;
        private const uint FD_PROGRESSUI = 0x4000;
        private const int MAX_PATH = 260;

        /// <summary>
        /// Starts at FD_PROGRESSUI from the default constructor, or takes the flag word copied from
        /// a native record.
        /// </summary>
        internal uint Flags;

        internal Guid ClassId = Guid.Empty;
        internal NativeInterop.IndexRange   Size;
        internal NativeInterop.SizeInfo   Point;

        internal uint AttributeBits;
        internal NativeInterop.FileTimeValue   CreationFileTime;
        internal NativeInterop.FileTimeValue   LastAccessFileTime;
        internal NativeInterop.FileTimeValue   LastWriteFileTime;
        internal uint SizeHigh;
        internal uint SizeLow;

        // MAX_PATH = 260
        [MarshalAs( UnmanagedType.ByValTStr, SizeConst=MAX_PATH )]
        internal String FileNameBuffer;

        public FileDescriptor ()
        {
            // FD_PROGRESSUI = use file progress dlg
            Flags = FD_PROGRESSUI;
        }

        /// <summary>
        /// Copies a FileRecord field by field: its Size supplies Flags, and HighFlags and Tag
        /// supply the upper and lower halves of the file size.
        /// </summary>
        internal FileDescriptor(ref NativeInterop.FileRecord   f)
        {
            this.Flags                = f.Size;
            this.ClassId              = f.Identifier;
            this.Size.Start=f.Origin.Start                   ;
            this.Size.End=f.Origin.End                   ;
            this.Point.Width=f.Extent.Width                ;
            this.Point.Height=f.Extent.Height                ;
            this.AttributeBits        = f.Attributes;
            this.CreationFileTime     = f.CreatedTime;
            this.LastAccessFileTime   = f.AccessedTime;
            this.LastWriteFileTime    = f.WrittenTime;
            this.SizeHigh             = f.HighFlags;
            this.SizeLow              = f.Tag;
            this.FileNameBuffer       = f.Path;
        }
        
        /// <summary>
        /// Does the same copy from NativeShellInfo: Mask supplies the attributes, Origin, Limit and
        /// Current the three times, and Width and Height the size halves.
        /// </summary>
        internal FileDescriptor(ref NativeInterop.NativeShellInfo   f)
        {
            this.Flags                = f.Size;
            this.ClassId              = f.Identifier;
            this.Size.Start=f.Format.Start                   ;
            this.Size.End=f.Format.End                   ;
            this.Point.Width=f.Bounds.Width                ;
            this.Point.Height=f.Bounds.Height                ;
            this.AttributeBits        = f.Mask;
            this.CreationFileTime     = f.Origin;
            this.LastAccessFileTime   = f.Limit;
            this.LastWriteFileTime    = f.Current;
            this.SizeHigh             = f.Width;
            this.SizeLow              = f.Height;
            this.FileNameBuffer       = f.Path;
        }

        public System.IO.FileAttributes Attributes {
            get { return (System.IO.FileAttributes)this.AttributeBits; }
            set {
                this.Flags |= FD_ATTRIBUTES;
                this.AttributeBits = (uint)value;
            }
        }

        public DateTime CreationTime {
            // The stored FILETIME is read as a 64-bit count and converted to local time by
            // DateTime.FromFileTime.
            get { return System.DateTime.FromFileTime(this.CreationFileTime.ToInt64()); }
            set {
                this.Flags |= FD_CREATETIME;
                this.CreationFileTime = NativeInterop.FileTimeValue  .FromLong(value.ToFileTime());
            }
        }

        public DateTime LastWriteTime {
            get { return System.DateTime.FromFileTime(LastWriteFileTime.ToInt64()); }
            set {
                this.Flags |= FD_WRITESTIME;
                this.LastWriteFileTime = NativeInterop.FileTimeValue  .FromLong(value.ToFileTime());
            }
        }

        public DateTime LastAccessTime {
            get { return System.DateTime.FromFileTime(LastAccessFileTime.ToInt64()); }
            set {
                this.Flags |= FD_ACCESSTIME;
                this.LastAccessFileTime = NativeInterop.FileTimeValue  .FromLong(value.ToFileTime());
            }
        }

        public long FileSize 
        { 
            // Joins the two 32-bit halves; for example SizeHigh 1 and SizeLow 5 give 4294967301.
            get { return (long)this.SizeLow | ((long)this.SizeHigh) << 32; }
            set { 
                this.Flags |= FD_FILESIZE;
                // Splits the value, with the low 32 bits going to SizeLow and the next 32 bits to
                // SizeHigh, so 4294967301 gives 5 and 1.
                this.SizeLow = (uint)value;
                this.SizeHigh = (uint)(value >> 32);
            }
        }

        public String FileName {
            get { return this.FileNameBuffer; }
            // Setting the name changes no flag bit.
            set { this.FileNameBuffer = value; }
        }

        public bool ShowProgressDialog {
            get { 
                return (this.Flags & FD_PROGRESSUI) != 0;
            }
            set { 
                // Sets or clears FD_PROGRESSUI alone and leaves the other flag bits unchanged.
                if (value)
                    this.Flags |= FD_PROGRESSUI;
                else
                    this.Flags &= ~FD_PROGRESSUI;
            }
        }


    } // FileDescriptor

} // end namespace
