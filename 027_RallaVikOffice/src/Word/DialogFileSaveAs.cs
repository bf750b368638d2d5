/*
 * Wraps Word's built-in File Save As dialog behind the Word Dialog interface. The constructor
 * fetches the dialog object once from the application's Dialogs collection, and the members
 * forward to it. Name and Format are read and written by late binding through reflection on the
 * COM object. Display and Show store the button code they return, so OkPressed reports whether the
 * user confirmed. OkPressed is false until one of them has run.
 */
using System;
using Microsoft.Office.Interop.Word;
using System.Reflection;
using System.Runtime.InteropServices;

namespace RallaVik.Office.Word
{
    public class DialogFileSaveAs : Microsoft.Office.Interop.Word.Dialog
    {
        private readonly Microsoft.Office.Interop.Word.Dialog dlg;
        /// <summary>
        /// Last button code returned by Display or Show; null until one of them has been called.
        /// </summary>
        private int? result;
        public DialogFileSaveAs(Microsoft.Office.Interop.Word.Application app)
        {
            if (app == null)
                throw new ArgumentNullException("app");

            dlg = app.Dialogs[WdWordDialog.wdDialogFileSaveAs];
        }

        public string Name
        {
            get
            {
                object dlgObj = dlg;
                return Convert.ToString(dlgObj.GetType().InvokeMember(
                    "Name",
                    BindingFlags.GetProperty,
                    null,
                    dlgObj,
                    null));
            }
            set
            {
                object dlgObj = dlg;
                dlgObj.GetType().InvokeMember(
                    "Name",
                    BindingFlags.SetProperty,
                    null,
                    dlgObj,
                    new object[]
                        {
                            value
                        });
            }
        }

        public WdSaveFormat Format
        {
            get
            {
                // The cast to short assumes the value comes back boxed as a short; unboxing a
                // boxed short straight to the enum would throw InvalidCastException.
                return (WdSaveFormat)(short)dlg.GetType().InvokeMember(
                    "Format",
                    BindingFlags.GetProperty,
                    null,
                    dlg,
                    null);
            }
            set
            {
                object[] args = new object[1];
                args[0] = value;

                dlg.GetType().InvokeMember(
                    "Format",
                    BindingFlags.SetProperty,
                    null,
                    dlg,
                    args);
            }
        }

        public bool OkPressed()
        {
            if (!result.HasValue)
                return false;

            // Word returns -1 when OK closes the dialog, so any other code, such as 0 for Cancel,
            // counts as not pressed.
            return (result.Value == -1);
        }

        public Microsoft.Office.Interop.Word.Application Application
        {
            get { return dlg.Application; }
        }

        public int CommandBarId
        {
            get { return dlg.CommandBarId; }
        }

        public string CommandName
        {
            get { return dlg.CommandName; }
        }

        public int Creator
        {
            get { return dlg.Creator; }
        }

        public WdWordDialogTab DefaultTab
        {
            get
            {
                return dlg.DefaultTab;
            }
            set
            {
                dlg.DefaultTab = value;
            }
        }

        public int Display()
        {
            // Passing Missing.Value leaves Word's optional TimeOut argument unset.
            result = dlg.Display(Missing.Value);
            return result.Value;
        }

        public int Display([Optional]ref object TimeOut)
        {
            result = dlg.Display(ref TimeOut);
            return result.Value;
        }

        public void Execute()
        {
            dlg.Execute();
        }

        public object Parent
        {
            get { return dlg.Parent; }
        }

        /// <summary>
        /// Unlike Display, Show also carries out the user's choice, so a confirmed Save As saves
        /// the document; the code is still stored for OkPressed.
        /// </summary>
        public int Show([Optional]ref object TimeOut)
        {
            result = dlg.Show(ref TimeOut);
            return result.Value;
        }

        public WdWordDialog Type
        {
            get { return dlg.Type; }
        }

        public void Update()
        {
            dlg.Update();
        }
    }
}
