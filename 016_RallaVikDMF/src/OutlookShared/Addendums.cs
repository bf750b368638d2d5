/*
 * Appends a "saved to" addendum to Outlook mail items and tags them with a saved category.
 * AddAddendum is the entry point: it uses the settings and the message class to decide whether to
 * change the body, then picks a custom or default addendum text. It passes HTML bodies and plain
 * bodies to the matching private helper. Each helper first strips an earlier addendum found after
 * the shared divider line, so saving the same item again leaves one addendum. The category step
 * runs whether or not the body changed, and failures are logged rather than thrown.
 */
using DMFOutlookCore;
using DMFUtilities;
using Microsoft.Office.Interop.Outlook;
using System;
using System.Collections.Generic;

namespace RallaVik.DMF.OutlookShared
{
    class Addendums
    {
        #region addendums
        /// <summary>
        /// Marker line placed before every addendum; both helpers search for it to find and remove
        /// an earlier addendum, so changing it stops older addendums from being recognised.
        /// </summary>
        private const string AddendumDivider = "-------------------------------------------------------------------------";
        /// <summary>
        /// applies addendum to HTML email content
        /// </summary>
        private static string AddAddendumToHTMLEmailContent(string sDesiredAddendum, string sHTML)
        {
            // The test ignores spaces, line breaks and case, so "<html>" followed by a line break
            // and " <body>" counts as already present.
            if (!sHTML.Replace(Environment.NewLine, "").Replace(" ", "").Trim().ToUpper().Contains("<HTML><BODY>"))
            {
                //if sHTML does Not Contain html body tags -put it in.
                sHTML = "<HTML><BODY>" + sHTML + "</BODY></HTML>";
            }

            // Content whose stripped form does not end with the closing tags is returned without
            // an addendum.
            if (sHTML.Replace(Environment.NewLine, "").Replace(" ", "").ToUpper().EndsWith("</BODY></HTML>"))
            {
                //check for previous addendums where the user has saved this email more than one time:

                if (sHTML.Contains(AddendumDivider + sDesiredAddendum.Substring(0, 8)))
                {
                    int iDividerPosStart = sHTML.IndexOf(AddendumDivider + sDesiredAddendum.Substring(0, 8), StringComparison.Ordinal);
                    // Searches the upper-cased copy from the divider position, so the cut runs
                    // from the old divider to the first closing body tag after it, whatever its
                    // case.
                    int iEndBodyPos = sHTML.ToUpper().IndexOf("</BODY>", iDividerPosStart, StringComparison.Ordinal);
                    string beforeDivider = sHTML.Substring(0, iDividerPosStart);
                    string fromBodyEnd = sHTML.Substring(iEndBodyPos);
                    sHTML = beforeDivider + fromBodyEnd;
                }

                // The line breaks, divider, addendum and closing tags are appended after the
                // existing content.
                sHTML = sHTML + "<br><br>" + AddendumDivider +
                        sDesiredAddendum + "</BODY></HTML>" + Environment.NewLine;
            }
            return sHTML;
        }
        /// <summary>
        /// Can not only set the addendum on the supplied OutlookItem, but can handle replacement of any custom addendum
        /// </summary>
        public void AddAddendum(OutlookItem mi, string sKnownNonFileURL, Dictionary<string, string> values)
        {
            try
            {
                // Becomes true only when the addendum setting is on and the message class,
                // compared case-insensitively, is a note or sharing message.
                bool bAdd;
                if (DMFUtilities.DMFSettings.Current.EmailAddendums.Value)
                {
                    if (mi.MessageClass.ToUpper() == "IPM.NOTE" || mi.MessageClass.ToUpper() == "IPM.SHARING") // email messages only
                    {
                        bAdd = true;
                    }
                    else
                    {
                        bAdd = false;
                    }
                }
                else
                {
                    bAdd = false;
                }

                new clsOutlook();

                if (bAdd)
                {  //addendums are on.
                    string mailBody;
                    string sCustAddendum;

                    // Bodies that are neither HTML nor plain text are left unchanged, yet the item
                    // is still saved below.
                    if (mi.BodyFormat == OlBodyFormat.olFormatHTML)
                    {
                        mailBody = mi.HTMLBody;
                        sCustAddendum = clsOutlook.GetCustomHTMLAddendum(values, sKnownNonFileURL);
                        // With no custom text configured, builds the default: the HTML-encoded
                        // location as a link, the local time as day, short month name, year and
                        // 24-hour time, and the brand name from the application resources.
                        if (string.IsNullOrEmpty(sCustAddendum))
                        {
                            mailBody = AddAddendumToHTMLEmailContent("<br>This message has been saved to:<br><a href=\"" + DMFStringProcessing.HTMLEncode(sKnownNonFileURL) + "\">" +
                                                                     DMFStringProcessing.HTMLEncode(sKnownNonFileURL) + "</a><br> on " + DateTime.Now.ToString("dd MMM yyyy HH:mm:ss") + " using " + System.Windows.Application.Current.Resources["_DMF_BrandNameLong"].ToString(), mailBody);
                        }
                        else
                        {
                            mailBody = AddAddendumToHTMLEmailContent(sCustAddendum, mailBody);
                        }
                        mi.HTMLBody = mailBody;
                    }
                    else if (mi.BodyFormat == OlBodyFormat.olFormatPlain)
                    {
                        mailBody = mi.Body;
                        sCustAddendum = clsOutlook.GetCustomTextAddendum(values, sKnownNonFileURL);
                        // The plain default begins with a line break and "This message has been
                        // saved to:", which is the wording the plain helper looks for when it
                        // removes an earlier addendum.
                        if (string.IsNullOrEmpty(sCustAddendum))
                        {
                            mailBody = AddAddendumToNonHTMLEmailContent(Environment.NewLine + "This message has been saved to:" +
                                                                        Environment.NewLine + DMFStringProcessing.HTMLEncode(sKnownNonFileURL) + Environment.NewLine + " on " + DateTime.Now.ToString("dd MMM yyyy HH:mm:ss") + " using " + System.Windows.Application.Current.Resources["_DMF_BrandNameLong"].ToString(),
                                mailBody);
                        }
                        else
                        {
                            mailBody = AddAddendumToNonHTMLEmailContent(sCustAddendum, mailBody);
                        }
                        mi.Body = mailBody;
                    }

                    mi.Save();
                }

                #region: add saved flag
                //To cover the scenario where we show the yellow saved it bar but the addendums are off & hence we don't save the email.
                try
                {
                    // Makes sure the category exists in the mailbox's master list with a yellow
                    // colour. An exception from the lookup or add is only logged, and the item is
                    // still tagged.
                    NameSpace ns = mi.Application.GetNamespace("MAPI");
                    try
                    {
                        if (ns.Categories[DMFLanguageCentre._SavedToSharePoint()] == null)
                        {
                            ns.Categories.Add(DMFLanguageCentre._SavedToSharePoint(), OlCategoryColor.olCategoryColorYellow, Type.Missing);
                        }
                    }
                    catch (System.Exception e)
                    {
                        DMFUtilities.Trace.WriteInformation("Saved flag already existed." + e);
                    }
                    // Contains is a substring test on the comma-separated list, so any category
                    // name containing the saved name counts as present and the item is not saved
                    // again.
                    if (mi.Categories == null || !mi.Categories.Contains(DMFLanguageCentre._SavedToSharePoint()))
                    {   // will NOT save if already saved.  
                        //the following ensures that the save flag does not overwrite any other categories
                        mi.Categories = mi.Categories + ", " + DMFLanguageCentre._SavedToSharePoint();
                        mi.Save();

                        DMFUtilities.Trace.WriteInformation("Addendums - addSavedFlag - Saved Flag category was added successfully");
                    }
                }
                catch (System.Exception ex)
                {
                    DMFUtilities.Trace.WriteWarning("Outlook Saved flag could not be created. " + ex);
                }
                #endregion

            }
            catch (System.Exception ex)
            {
                // Nothing is rethrown, so callers cannot tell whether the addendum or the flag was
                // applied.
                DMFUtilities.Trace.WriteWarning("Outlook addendum or save flag could not be set. " + ex);
            }
        }
        /// <summary>
        /// Appends the addendum on NonHTML bodied emails.
        /// </summary>
        private static string AddAddendumToNonHTMLEmailContent(string sDesiredAddendum, string sBody)
        {
            string sOutput;
            // Only addendums that start with the default plain-text wording are found. Everything
            // from the first such divider to the end of the body is dropped.
            if (sBody.Contains(AddendumDivider + Environment.NewLine + "This message has been saved to:"))
            {
                //remove previous rows of the addendum up to the end of the current:
                int endPos = sBody.IndexOf(AddendumDivider + Environment.NewLine + "This message has been saved to:", StringComparison.Ordinal);
                sBody = sBody.Substring(0, endPos);
            }

            string s = Environment.NewLine + Environment.NewLine + AddendumDivider;
            // For example, "Hello" becomes "Hello", two line breaks, the divider, the addendum
            // text and two more line breaks.
            sOutput = sBody + s +
                      sDesiredAddendum + Environment.NewLine + Environment.NewLine;
            return sOutput;
        }
        #endregion
    }
}
