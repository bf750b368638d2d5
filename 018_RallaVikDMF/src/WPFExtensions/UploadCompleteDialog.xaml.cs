/*
 * Child window that reports the result of a batch file operation and, after a full success, offers
 * a box to stop showing the message again. One constructor takes ready-made counts and an error
 * text; the other takes the per-file IUploadFileInfo list, counts it in one pass and picks one of
 * three layouts: a full details listing, a list of files that failed to decrypt, or a compact
 * success view. The details text is built by sorting files into cancelled, decrypt-failed, errored
 * and successful groups and appending one line per file. Closing brings the main application
 * window forward, and Dispose releases the file list and its field values.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using DMFUtilities;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.WPFExtensions.FileOperations;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows;

namespace RallaVik.DMF.WPFExtensions
{
   public partial class UploadCompleteDialog : ChildWindow, IDisposable
   {
      private bool _disposed;

      /// <summary>
      /// Kept so the details text can be built after the constructor has counted it; Dispose clears
      /// and nulls it.
      /// </summary>
      private List<IUploadFileInfo> _uploadFileInfos;

      /// <summary>
      /// Chooses the summary wording in ShowDetails; only Verb1 changes it, so the list constructor
      /// leaves it at upload.
      /// </summary>
      private Verb _verb = Verb.upload;

      public int SuccessCount { get; }
      public int TotalCount { get; }

       /// <summary>
       /// Shared setup run first by both other constructors; the thread language is set before any
       /// localized text is read.
       /// </summary>
       public UploadCompleteDialog()
      {
         InitializeComponent();
         WindowHelper.InitializePlacement(this);
         DMFLanguageCentre.SetLanguageForCurrentThread();

            cbDontShow.Content = DMFLanguageCentre._DontShowMessageAgain();
      }

      /// <summary>
      /// Shows the given counts directly; when they match, the details area is hidden and the
      /// don't-show box offered, otherwise errors is shown as ready-made text.
      /// </summary>
      public UploadCompleteDialog(int totalCount, int successCount, string errors, Verb verb) : this()
      {
         ResizeMode = ResizeMode.NoResize;
         DataContext = this;
         TotalCount = totalCount;
         SuccessCount = successCount;
         // Goes through the Verb1 setter so the label texts follow the verb, not just the field.
         Verb1 = verb;
         SizeToContent = SizeToContent.Height;

         // Equal counts mean nothing failed, e.g. 4 of 4; 3 of 4 takes the else branch.
         if (SuccessCount == TotalCount)
         {
            Details.Visibility = Visibility.Collapsed;
            cbDontShow.Visibility = Visibility.Visible;
         }
         else
         {
            cbDontShow.Visibility = Visibility.Collapsed;
            MinHeight = 297;

            outof.Text = DMFLanguageCentre._FilesOutOf();
            Details.Header = lblSharePointUploadDetails.Text;
            Results.Text = errors;
            Results.VerticalScrollBarVisibility = ScrollBarVisibility.Auto;
         }
      }

      /// <summary>
      /// Derives the counts from the list itself, so TotalCount is the list length; a null list
      /// throws inside the try and ends in the catch.
      /// </summary>
      public UploadCompleteDialog(List<IUploadFileInfo> uploadFileInfos) : this()
      {
         try
         {
            Loaded += UploadCompleteDialog_Loaded;
            lblSharePointUploadDetails.Text = DMFLanguageCentre.P124_SharePointUploadDetails();
            outof.Text = DMFLanguageCentre._FilesOutOf();
            lblSuccessfullyUploadedToSharePoint.Text = DMFLanguageCentre._FilesUploaded();
            btnOK.Content = DMFLanguageCentre.P80_OKAccept();
            Details.Header = DMFLanguageCentre.P82_UploadDetails();
            _uploadFileInfos = uploadFileInfos;
            TotalCount = uploadFileInfos.Count;

            var (successCount, failedToDecryptCount, _) = 
               GetUploadFileInfoCounts(uploadFileInfos);
            SuccessCount = successCount;

            // Any unsuccessful file, or any file carrying an Error even when marked successful,
            // forces the full listing. Example: 5 files, 5 successes, none with Error and 1
            // FailedToDecrypt go to ShowEncryptedFiles; with no decrypt failures the compact view
            // is shown.
            if(successCount != TotalCount ||
               _uploadFileInfos.Any(_ => _.Error != null))
            {
               ShowDetails();
            }
            else if(failedToDecryptCount > 0)
            {
               ShowEncryptedFiles();
            }
            else
            {
               cbDontShow.Visibility = Visibility.Visible;
               Details.Visibility = Visibility.Collapsed;
            }

            ResizeMode = ResizeMode.NoResize;
            DataContext = this;
            Closing += UploadCompleteDialog_Closing;
         }
         catch(Exception e)
         {
            // The failure is logged and reported but not rethrown, so the caller still gets a
            // partly filled window.
            Trace.WriteError(e);
            DMFMessageBox.ShowError();
         }
      }

      /// <summary>
      /// Counts in one pass; the flags are independent, so one file can add to several counts. The
      /// error count is returned but the constructor discards it.
      /// </summary>
      private static (int successCount, int failedToDecryptCount, int errorCount) GetUploadFileInfoCounts(
         IEnumerable<IUploadFileInfo> uploadFileInfos)
      {
         int successCount = 0, failedToDecryptCount = 0, errorCount = 0;
         
         foreach(var fi in uploadFileInfos)
         {
            successCount += fi.Success ? 1 : 0;
            failedToDecryptCount += fi.FailedToDecrypt ? 1 : 0;
            errorCount += fi.Error != null ? 1 : 0;
         }

         return (successCount, failedToDecryptCount, errorCount);
      }

      private void UploadCompleteDialog_Loaded(object sender, RoutedEventArgs e)
      {
         Focus();
         Activate();
      }

      /// <summary>
      /// Needs no instance state; it hands the foreground back to the main window as the dialog
      /// closes.
      /// </summary>
      private static void UploadCompleteDialog_Closing(object sender, CancelEventArgs e)
      {
         WindowHelper.SetToForeground(DMFApplication.Current.MainWindowHandle);
      }



      /// <summary>
      /// Builds the full listing: a summary line worded by _verb, then errors, cancellations,
      /// decrypt failures and finally successful file names, one per line. Example: 3 of 5 uploaded
      /// gives "3 &lt;files out of&gt; 5 &lt;files uploaded&gt; :" as the first line. The delete
      /// verb has no case here, so it gets no summary line.
      /// </summary>
      private void ShowDetails()
      {
         cbDontShow.Visibility = Visibility.Collapsed;
         MinHeight = 297;

         var stringBuilder = new StringBuilder();
         switch(_verb)
         {
            case Verb.upload:
               stringBuilder.Append(SuccessCount + " " + DMFLanguageCentre._FilesOutOf() + " " + TotalCount + " " +
                                    DMFLanguageCentre._FilesUploaded() + " :" + Environment.NewLine);
               break;
            case Verb.move:
               stringBuilder.Append(SuccessCount + " " + DMFLanguageCentre._FilesOutOf() + " " + TotalCount + " " +
                                    DMFLanguageCentre._FilesMoved() + "." + Environment.NewLine);
               break;
            case Verb.copy:
               stringBuilder.Append(SuccessCount + " " + DMFLanguageCentre._FilesOutOf() + " " + TotalCount + " " +
                                    DMFLanguageCentre._FilesCopied() + "." + Environment.NewLine);
               break;
         }

         var (successfulUploadFileInfos, 
              errorUploadFileInfos, 
              cancelledFileInfos, 
              failedToDecryptUploadFileInfos) = BreakUploadFileInfosIntoMessageTypes();

         AddErrorMessages(stringBuilder, errorUploadFileInfos);
         AddCancelledMessages(stringBuilder, cancelledFileInfos);
         AddFailedToDecryptMessages(stringBuilder, failedToDecryptUploadFileInfos);

         foreach(var i in successfulUploadFileInfos)
         {
            stringBuilder.Append("*" + i.fileName + Environment.NewLine);
         }

         Results.Text = stringBuilder.ToString();
         Results.VerticalScrollBarVisibility = ScrollBarVisibility.Auto;
         SizeToContent = SizeToContent.Height;
      }

      /// <summary>
      /// Puts each file into at most one group, tested in the order cancelled, decrypt failure,
      /// error, success; a file with none of these flags is left out. A cancelled file that also
      /// has an Error is therefore listed as cancelled only.
      /// </summary>
      private (IList<IUploadFileInfo>, IList<IUploadFileInfo>, IList<IUploadFileInfo>, IList<IUploadFileInfo>) BreakUploadFileInfosIntoMessageTypes()
      {
         var successfulUploadFileInfos = new List<IUploadFileInfo>();
         var errorUploadFileInfos = new List<IUploadFileInfo>();
         var cancelledFileInfos = new List<IUploadFileInfo>();
         var failedToDecryptUploadFileInfos = new List<IUploadFileInfo>();

         foreach(var fi in _uploadFileInfos)
         {
            if(fi.Cancelled)
            {
               cancelledFileInfos.Add(fi);
            }
            else if(fi.FailedToDecrypt)
            {
               failedToDecryptUploadFileInfos.Add(fi);
            }
            else if(fi.Error != null)
            {
               errorUploadFileInfos.Add(fi);
            }
            else if(fi.Success)
            {
               successfulUploadFileInfos.Add(fi);

            }
         }

         return (successfulUploadFileInfos, errorUploadFileInfos, cancelledFileInfos, failedToDecryptUploadFileInfos);
      }
      

      /// <summary>
      /// Reached only when every file succeeded without an Error but some failed to decrypt; it
      /// lists just those files.
      /// </summary>
      private void ShowEncryptedFiles()
      {
         cbDontShow.Visibility = Visibility.Collapsed;
         MinHeight = 297;

         var stringBuilder = new StringBuilder();
         
         AddFailedToDecryptMessages(stringBuilder, _uploadFileInfos.FindAll(x => x.FailedToDecrypt));

         cbDontShow.Visibility = Visibility.Collapsed;
         Results.Text = stringBuilder.ToString();
         Results.VerticalScrollBarVisibility = ScrollBarVisibility.Auto;
         SizeToContent = SizeToContent.Height;
      }

      /// <summary>
      /// One line per file chosen by CancelReason; any other reason falls back to the generic
      /// cancelled text. The checked-out case formats a string from the application resources with
      /// the file name as argument 0.
      /// </summary>
      private static void AddCancelledMessages(StringBuilder stringBuilder, IEnumerable<IUploadFileInfo> uploadFileInfos)
      {
         foreach(var fi in uploadFileInfos)
         {
            switch(fi.CancelReason)
            {
               case CancelReasons.RuleSetToCancel:
                  stringBuilder.Append(DMFLanguageCentre._AutoCancelDuplicate(fi.fileName) + Environment.NewLine);
                  break;
               case CancelReasons.NoContentTypeSpecified:
                  stringBuilder.Append(DMFLanguageCentre._AutoCancelNoContentType(fi.fileName) + Environment.NewLine);
                  break;
               case CancelReasons.AtLeastOneCheckedOutOrHold:
                  stringBuilder.Append(string.Format(Application.Current.Resources["_DMF_AutoCancelCheckedOutOrHold"].ToString(), fi.fileName) + Environment.NewLine);
                  break;
               default:
                  stringBuilder.Append(DMFLanguageCentre._Cancelled(fi.fileName) + Environment.NewLine);
                  break;
            }
         }
      }

      /// <summary>
      /// Each line is the resource text for a decrypt failure, a colon and the file name.
      /// </summary>
      private static void AddFailedToDecryptMessages(StringBuilder stringBuilder, IEnumerable<IUploadFileInfo> uploadFileInfos)
      {
         foreach(var fi in uploadFileInfos)
         {
            stringBuilder.Append($"{Application.Current.Resources["_DMF_FailedToDecryptFile"]}: {fi.fileName}" + Environment.NewLine);
         }
      }

      /// <summary>
      /// Every item must have a non-null Error, which the grouping guarantees since only such files
      /// reach the error list. A message equal to the file name prints the name alone; otherwise
      /// the message follows it. Each full error is also written to the trace.
      /// </summary>
      private static void AddErrorMessages(StringBuilder stringBuilder, IEnumerable<IUploadFileInfo> uploadFileInfos)
      {
         foreach(var fi in uploadFileInfos)
         {
            if(fi.fileName == fi.Error.Message)
            {
               stringBuilder.Append("*" + fi.fileName + Environment.NewLine);
            }
            else
            {
               // Keeps only the text before the second "--->" marker. Example: "A ---> B ---> C"
               // finds markers at 2 and 9 and prints "A ---> B ". With a single marker the second
               // search returns -1, Substring throws and the catch prints the whole message.
               if(fi.Error.Message.Contains("--->"))
               {
                  try
                  {
                     int index = fi.Error.Message.IndexOf("--->",
                        fi.Error.Message.IndexOf("--->", StringComparison.Ordinal) + 1,
                        StringComparison.Ordinal);
                     stringBuilder.Append("*" + fi.fileName + " - Error: " + fi.Error.Message.Substring(0, index) +
                                          Environment.NewLine);
                  }
                  catch
                  {
                     stringBuilder.Append("*" + fi.fileName + " - Error: " + fi.Error.Message + Environment.NewLine);
                  }
               }
               else
               {
                  stringBuilder.Append("*" + fi.fileName + " - Error: " + fi.Error.Message + Environment.NewLine);
               }
            }

            Trace.WriteError(fi.Error.ToString());
         }
      }

      /// <summary>
      /// With the box ticked, the success message is switched off in the settings and they are
      /// saved through the registry service before closing; if saving throws, the dialog stays open
      /// and an error box is shown.
      /// </summary>
      private void Button_Click(object sender, RoutedEventArgs e)
      {
         try
         {
            if(cbDontShow.IsChecked.GetValueOrDefault())
            {
               DMFSettings.Current.InformOfGoodSave.Value = false;
               ServiceClient.RegistryServiceNoCallBack.RunOnChannel(proxy =>
               {
                  proxy.SaveUserOptions(DMFSettings.Current);
               });
            }

            Close();
         }
         catch(Exception ex)
         {
            Trace.WriteError(ex);
            DMFMessageBox.ShowError();
         }
      }

      /// <summary>
      /// Sets both label texts to match the verb, then stores it for ShowDetails.
      /// </summary>
      public Verb Verb1
      {
         get { return _verb; }
         set
         {
            switch(value)
            {
               case Verb.upload:
                  lblSuccessfullyUploadedToSharePoint.Text = DMFLanguageCentre._FilesUploaded();
                  lblSharePointUploadDetails.Text = DMFLanguageCentre.P124_SharePointUploadDetails();
                  break;
               case Verb.move:
                  lblSuccessfullyUploadedToSharePoint.Text = DMFLanguageCentre._FilesMoved();
                  lblSharePointUploadDetails.Text = DMFLanguageCentre.P145_SharePointMoveDetails();
                  break;
               case Verb.copy:
                  lblSuccessfullyUploadedToSharePoint.Text = DMFLanguageCentre._FilesCopied();
                  lblSharePointUploadDetails.Text = DMFLanguageCentre.P141_SharePointCopyDetails();
                  break;
               case Verb.delete:
                  lblSuccessfullyUploadedToSharePoint.Text = DMFLanguageCentre._FilesDeleted();
                  lblSharePointUploadDetails.Text = DMFLanguageCentre._SharePointDeleteDetails();
                  break;
            }

            _verb = value;
         }
      }
      
      public enum Verb { upload, move, copy, delete }

      /// <summary>
      /// Cleanup inside the try runs once and only when called with disposing true; each file's
      /// field values are cleared before the list itself. Clearing DataContext and removing the
      /// Closing handler sit outside the try, so they run on every call.
      /// </summary>
      protected virtual void Dispose(bool disposing)
      {
         try
         {
            if(!disposing) return;
            if(_disposed) return;
            _disposed = true;

            if(_uploadFileInfos != null)
            {
               foreach(var fi in _uploadFileInfos)
               {
                  fi.fieldValues?.Clear();
                  fi.fieldValues = null;
               }

               _uploadFileInfos.Clear();
               _uploadFileInfos = null;
            }

            Loaded -= UploadCompleteDialog_Loaded;
         }
         catch
         {
             // If cleanup fails partway, the list is still dropped.
             _uploadFileInfos?.Clear();
             _uploadFileInfos = null;
         }

         DataContext = null;
         Closing -= UploadCompleteDialog_Closing;
      }

      /// <summary>
      /// Full cleanup, then the finalizer is suppressed since nothing remains for it to do.
      /// </summary>
      public void Dispose()
      {
         Dispose(true);
         GC.SuppressFinalize(this);
      }

      ~UploadCompleteDialog()
      {
         Dispose(false);
      }
   }
}
