/*
 * Child window that shows the progress of a file batch: the current file, the destination, the
 * file count and localized labels, all held in dependency properties the XAML binds to through
 * DataContext set to the window itself. The caller advances CurrentFileIndex and CurrentFile; when
 * the file changes at the last index the Cancel button is disabled. Pressing Cancel asks for
 * confirmation with the number of files left and then raises Cancelled so the caller can stop the
 * work.
 */
using System;
using System.Windows;
using DMFUtilities;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows;

namespace RallaVik.DMF.WPFExtensions
{
   public partial class UploadProgressDialog : ChildWindow
   {
      #region Dependancy Properties
      /// <summary>
      /// Registered without metadata, so the int properties start at 0 and the string ones at null
      /// until set.
      /// </summary>
      public static DependencyProperty CurrentFileIndexProperty { get; } =
          DependencyProperty.Register("CurrentFileIndex", typeof(int), typeof(UploadProgressDialog));
      /// <summary>
      /// Only this property has a change callback, which is where the Cancel button gets disabled.
      /// </summary>
      public static DependencyProperty CurrentFileProperty { get; } =
          DependencyProperty.Register("CurrentFile", typeof(string), typeof(UploadProgressDialog),
          new FrameworkPropertyMetadata(OnCurrentFileChange));
      public static DependencyProperty UploadLocationProperty { get; } =
          DependencyProperty.Register("UploadLocation", typeof(string), typeof(UploadProgressDialog));
      public static DependencyProperty TotalFilesProperty { get; } =
          DependencyProperty.Register("TotalFiles", typeof(int), typeof(UploadProgressDialog));
      public static DependencyProperty VerbProperty { get; } =
          DependencyProperty.Register("Verb", typeof(string), typeof(UploadProgressDialog));
      public static DependencyProperty CurrentFileTextProperty { get; } =
          DependencyProperty.Register("CurrentFileText", typeof(string), typeof(UploadProgressDialog));
      public static DependencyProperty DestinationTextProperty { get; } =
          DependencyProperty.Register("DestinationText", typeof(string), typeof(UploadProgressDialog));
      public static DependencyProperty FileTextProperty { get; } =
          DependencyProperty.Register("FileText", typeof(string), typeof(UploadProgressDialog));
      public static DependencyProperty OfTextProperty { get; } =
          DependencyProperty.Register("OfText", typeof(string), typeof(UploadProgressDialog));
      #endregion
      /// <summary>
      /// Fills the localized label properties once, after setting the thread language, and then
      /// binds the window to itself.
      /// </summary>
      public UploadProgressDialog()
      {
         InitializeComponent();
         WindowHelper.InitializePlacement(this);
         DMFLanguageCentre.SetLanguageForCurrentThread();
         CurrentFileText = DMFLanguageCentre.P204_CurrentFile() + ":";
         DestinationText = DMFLanguageCentre._Destination() + ":";
         OfText = DMFLanguageCentre.P118_of();
         FileText = DMFLanguageCentre._Files();
         Cancel.Content = DMFLanguageCentre.P81_Cancel();

         DataContext = this;
      }

      
      /// <summary>
      /// Runs only when CurrentFile actually changes and reads the index at that moment, so callers
      /// must set CurrentFileIndex first. Example: TotalFiles 4, index set to 4, then a new file
      /// name gives 4 - 4 = 0 and disables Cancel; at index 3 it stays enabled.
      /// </summary>
      private static void OnCurrentFileChange(DependencyObject source, DependencyPropertyChangedEventArgs e)
      {
         try
         {
            if((int) source.GetValue(TotalFilesProperty) - (int) source.GetValue(CurrentFileIndexProperty) == 0)
               ((UploadProgressDialog) source).Cancel.IsEnabled = false;
         }
         catch(Exception ex)
         {
            // A failed cast is only logged as information, leaving the button as it was.
            Trace.WriteInformation(@"Could not disable cancel button on progress dialog, possible due to invalid cast of dependency object. " + ex);
         }
      }

      public string CurrentFileText
      {
         get { return (string) GetValue(CurrentFileTextProperty); }
         set { SetValue(CurrentFileTextProperty, value); }
      }

      public string DestinationText
      {
         get { return (string) GetValue(DestinationTextProperty); }
         set { SetValue(DestinationTextProperty, value); }
      }

      public string CurrentFile
      {
         get { return (string) GetValue(CurrentFileProperty); }
         set { SetValue(CurrentFileProperty, value); }
      }

      public string UploadLocation
      {
         get { return (string) GetValue(UploadLocationProperty); }
         set { SetValue(UploadLocationProperty, value); }
      }

      public string FileText
      {
         get { return (string) GetValue(FileTextProperty); }
         set { SetValue(FileTextProperty, value); }
      }

      public string OfText
      {
         get { return (string) GetValue(OfTextProperty); }
         set { SetValue(OfTextProperty, value); }
      }

      public int TotalFiles
      {
         get { return (int) GetValue(TotalFilesProperty); }
         set { SetValue(TotalFilesProperty, value); }
      }

      public int CurrentFileIndex
      {
         get { return (int) GetValue(CurrentFileIndexProperty); }
         set { SetValue(CurrentFileIndexProperty, value); }
      }

      public string Verb
      {
         get { return (string) GetValue(VerbProperty); }
         set { SetValue(VerbProperty, value); }
      }


      /// <summary>
      /// Raised only after the user confirms; the sender and arguments passed on are the Cancel
      /// button's own.
      /// </summary>
      public event EventHandler Cancelled;
      private void Cancel_Click(object sender, RoutedEventArgs e)
      {
         try
         {
            // Example: 10 files with index 4 asks about 6 remaining.
            int filesRemaining = TotalFiles - CurrentFileIndex;

            if (MessageBox.Show(string.Format(DMFLanguageCentre.doYouWishToCancelTheRemainingXFiles(), filesRemaining), "", MessageBoxButton.OKCancel) != MessageBoxResult.OK)
               return;

            EventHandler handler = Cancelled;
            if (handler != null)
               handler(sender, e);

            // Disabled after raising the event so the button cannot raise it a second time.
            Cancel.IsEnabled = false;
         }
         catch(Exception ex)
         {
            Trace.WriteError(ex);
            DMFMessageBox.ShowError();
         }
      }
   }
}
