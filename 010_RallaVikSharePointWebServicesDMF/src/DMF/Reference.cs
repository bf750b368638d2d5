/*
 * Wraps the outcome of asynchronous web-service calls in event-argument objects, with one class
 * per remote operation. Each constructor passes the error, the cancellation flag and the caller's
 * state to AsyncCompletedEventArgs and keeps only the raw results array for itself. Reading Result
 * first calls RaiseExceptionIfNecessary, so a failed or cancelled call throws instead of yielding
 * data. On success the first array element is cast to the declared type: XmlNode for most classes
 * and byte[] for two of them. The classes share no state and can be read in any order once an
 * instance exists.
 */
#pragma warning disable 1591

namespace RallaVik.SharePoint.WebServices.DMF.DMF {
    
    
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetBulkVersionsCompletedEventArgs : global::System.ComponentModel.AsyncCompletedEventArgs {
        /// <summary>
        /// Holds the raw values returned by the call; only index 0 is ever read, so any further
        /// elements are ignored.
        /// </summary>
        private object[] results;
        
        /// <summary>
        /// The exception, the flag and the state go to AsyncCompletedEventArgs, which exposes them
        /// as Error, Cancelled and UserState.
        /// </summary>
        internal GetBulkVersionsCompletedEventArgs(object[] results, global::System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            // Stored by reference, not copied, so later changes to the array show through Result.
            this.results = results;
        }
        
        /// <summary>
        /// Recomputed on every read: each access repeats the error check and the cast, and returns
        /// the same object each time.
        /// </summary>
        public global::System.Xml.XmlNode Result {
            get {
                // Throws before the array is touched: a TargetInvocationException wrapping Error
                // when the call failed, otherwise an InvalidOperationException when it was
                // cancelled, so the array may be null in those cases without harm.
                this.RaiseExceptionIfNecessary();
                // A null element yields null. A null array throws NullReferenceException, an empty
                // one throws IndexOutOfRangeException, and an element of another type throws
                // InvalidCastException.
                return ((global::System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetVersionDataCompletedEventArgs : global::System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        
        internal GetVersionDataCompletedEventArgs(object[] results, global::System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        /// <summary>
        /// Check Error and Cancelled before reading this, or read it inside a try block, because a
        /// failed call makes this getter throw.
        /// </summary>
        public global::System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                // The node is handed back as is, so editing it alters what later reads of Result
                // return.
                return ((global::System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetServerConfigCompletedEventArgs : global::System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        
        /// <summary>
        /// Internal, so only code in this assembly can build an instance; outside callers only
        /// receive them.
        /// </summary>
        internal GetServerConfigCompletedEventArgs(object[] results, global::System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        public global::System.Xml.XmlNode Result {
            get {
                // Error takes precedence: if a call both failed and was cancelled, the thrown
                // exception wraps Error rather than reporting the cancellation.
                this.RaiseExceptionIfNecessary();
                return ((global::System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetFieldDetailsCompletedEventArgs : global::System.ComponentModel.AsyncCompletedEventArgs {
        /// <summary>
        /// May be null or empty only while Error or Cancelled is set; on success it must hold at
        /// least one element or Result throws.
        /// </summary>
        private object[] results;
        
        internal GetFieldDetailsCompletedEventArgs(object[] results, global::System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        public global::System.Xml.XmlNode Result {
            get {
                // Nothing here parses or converts, so the service layer must have produced an
                // XmlNode already.
                this.RaiseExceptionIfNecessary();
                return ((global::System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetFolderItemDetailsCompletedEventArgs : global::System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        
        internal GetFolderItemDetailsCompletedEventArgs(object[] results, global::System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        public global::System.Xml.XmlNode Result {
            get {
                // The check is not cleared once it fires; if Error is set, every read throws
                // again.
                this.RaiseExceptionIfNecessary();
                return ((global::System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class FindUsersByGroupNameCompletedEventArgs : global::System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        
        internal FindUsersByGroupNameCompletedEventArgs(object[] results, global::System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            // UserState is passed through unchanged, which lets a handler tell which of several
            // concurrent calls has finished.
            this.results = results;
        }
        
        public global::System.Xml.XmlNode Result {
            get {
                // Placed before the cast, so a failed call reports its own exception rather than
                // an unrelated cast or index error.
                this.RaiseExceptionIfNecessary();
                return ((global::System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class FindUsersByGroupIDCompletedEventArgs : global::System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        
        internal FindUsersByGroupIDCompletedEventArgs(object[] results, global::System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        public global::System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                // Only the first slot is cast, and it must already be an XmlNode.
                return ((global::System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class FindUsersByGroupID2CompletedEventArgs : global::System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        
        /// <summary>
        /// Has the same layout as FindUsersByGroupIDCompletedEventArgs, but the two are distinct
        /// types, so neither can be passed where the other is expected.
        /// </summary>
        internal FindUsersByGroupID2CompletedEventArgs(object[] results, global::System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        public global::System.Xml.XmlNode Result {
            get {
                // Same rule as the other getters: a failed or cancelled call throws here instead
                // of returning data.
                this.RaiseExceptionIfNecessary();
                return ((global::System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class FindUsersAndGroupsCompletedEventArgs : global::System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        
        internal FindUsersAndGroupsCompletedEventArgs(object[] results, global::System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        public global::System.Xml.XmlNode Result {
            get {
                // When Cancelled is true, reading this throws InvalidOperationException rather
                // than returning null, so test the flag first.
                this.RaiseExceptionIfNecessary();
                return ((global::System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetFarmLicenceCompletedEventArgs : global::System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        
        internal GetFarmLicenceCompletedEventArgs(object[] results, global::System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            // Kept as given; a null array is harmless only if the base state already marks failure
            // or cancellation.
            this.results = results;
        }
        
        public global::System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                // A null slot is returned as null without error, so a successful call can still
                // yield no node.
                return ((global::System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetValidSitesStructuredCompletedEventArgs : global::System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        
        internal GetValidSitesStructuredCompletedEventArgs(object[] results, global::System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            // The array is not validated here; any mismatch surfaces only when Result is read.
            this.results = results;
        }
        
        public global::System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                // The cast runs on every read, so a wrong element type throws each time rather
                // than once.
                return ((global::System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetValidSitesGUIDCompletedEventArgs : global::System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        
        internal GetValidSitesGUIDCompletedEventArgs(object[] results, global::System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            // Nothing checks the array's length at construction, so a short array fails only on
            // access.
            this.results = results;
        }
        
        public global::System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                // The returned node is shared with any other reader of this instance.
                return ((global::System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetValidSitesGUIDFromCurrentSiteCompletedEventArgs : global::System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        
        internal GetValidSitesGUIDFromCurrentSiteCompletedEventArgs(object[] results, global::System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            // Kept privately; Result is the only way this class exposes the array.
            this.results = results;
        }
        
        public global::System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                // The node is taken from index 0 exactly as the service layer stored it.
                return ((global::System.Xml.XmlNode)(this.results[0]));
            }
        }
    }
    
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetDocumentLibrariesAndFoldersCompletedEventArgs : global::System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        
        internal GetDocumentLibrariesAndFoldersCompletedEventArgs(object[] results, global::System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            // The same instance may be read from several handlers; reads do not change its state.
            this.results = results;
        }
        
        public global::System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                // Errors are raised before this cast, so a cast failure here means the call
                // succeeded with data of an unexpected type.
                return ((global::System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetFilesInFolderCompletedEventArgs : global::System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        
        internal GetFilesInFolderCompletedEventArgs(object[] results, global::System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            // Ownership stays with whoever built the array; this class neither clones nor clears
            // it.
            this.results = results;
        }
        
        public global::System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                // An empty results array throws IndexOutOfRangeException here even on success.
                return ((global::System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetContentTypesForFolderCompletedEventArgs : global::System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        
        internal GetContentTypesForFolderCompletedEventArgs(object[] results, global::System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            // The array is kept only for Result; the base class never reads it.
            this.results = results;
        }
        
        public global::System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                // Only XmlNode or null can come back; any other element type throws
                // InvalidCastException.
                return ((global::System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetContentTypesCompletedEventArgs : global::System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        
        internal GetContentTypesCompletedEventArgs(object[] results, global::System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            // No copying takes place, so an edit to the array between construction and reading
            // changes the outcome.
            this.results = results;
        }
        
        public global::System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                // Callers wanting to skip exceptions must inspect Error and Cancelled on the base
                // instead of this getter.
                return ((global::System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetContentTypesByUrlCompletedEventArgs : global::System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        
        internal GetContentTypesByUrlCompletedEventArgs(object[] results, global::System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            // Holds the service reply; the outcome flags live in the base.
            this.results = results;
        }
        
        public global::System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                // The first element is returned once the base confirms neither failure nor
                // cancellation.
                return ((global::System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetItemsWithSchemaCompletedEventArgs : global::System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        
        internal GetItemsWithSchemaCompletedEventArgs(object[] results, global::System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            // The array reference is the instance's only state beyond what the base keeps.
            this.results = results;
        }
        
        public global::System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                // A null slot gives null; callers must handle an empty answer separately from a
                // thrown error.
                return ((global::System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetListNameFromURLCompletedEventArgs : global::System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        
        internal GetListNameFromURLCompletedEventArgs(object[] results, global::System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            // Assigned after the base constructor has stored error, flag and state, so all four
            // are set before any handler sees the object.
            this.results = results;
        }
        
        public global::System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                // Index 0 only; a reply with several values would lose the rest here.
                return ((global::System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetListViewsCompletedEventArgs : global::System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        
        internal GetListViewsCompletedEventArgs(object[] results, global::System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            // The array is not inspected at this point, so even an invalid reply constructs
            // without error.
            this.results = results;
        }
        
        public global::System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                // Reading repeatedly is harmless; each read rechecks the state and recasts the
                // same element.
                return ((global::System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetDocumentInfosFromFileNamesCompletedEventArgs : global::System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        
        internal GetDocumentInfosFromFileNamesCompletedEventArgs(object[] results, global::System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            // Stored as given; validation waits until Result is read.
            this.results = results;
        }
        
        public global::System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                // A cast failure here follows a successful call whose reply had an unexpected
                // type.
                return ((global::System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetVersionFromFileNameCompletedEventArgs : global::System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        
        internal GetVersionFromFileNameCompletedEventArgs(object[] results, global::System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            // Holds the reply, whose first element is expected to be a byte array.
            this.results = results;
        }
        
        /// <summary>
        /// Unlike most classes here, this hands out a byte array, and the caller receives the
        /// stored array itself, so writing into it changes what later reads return.
        /// </summary>
        public byte[] Result {
            get {
                this.RaiseExceptionIfNecessary();
                // A null element returns null rather than an empty array, so check for null before
                // reading Length.
                return ((byte[])(this.results[0]));
            }
        }
    }

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class GetFileFromFileNameCompletedEventArgs : global::System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        
        internal GetFileFromFileNameCompletedEventArgs(object[] results, global::System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            // The same storage rules apply here; only the element type expected at index 0
            // differs.
            this.results = results;
        }
        
        /// <summary>
        /// Returns the stored byte array, not a copy, so all readers share one buffer.
        /// </summary>
        public byte[] Result {
            get {
                this.RaiseExceptionIfNecessary();
                // An empty array and null are distinct results, and both pass through unchanged
                // once the error check succeeds.
                return ((byte[])(this.results[0]));
            }
        }
    }

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    [global::System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class DeleteFilesAndFoldersCompletedEventArgs : global::System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        
        internal DeleteFilesAndFoldersCompletedEventArgs(object[] results, global::System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            // Kept for Result, which reads an XmlNode from it again rather than bytes.
            this.results = results;
        }
        
        public global::System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                // As in the other classes, a failed or cancelled call throws before this cast, and
                // otherwise index 0 must hold an XmlNode or null.
                return ((global::System.Xml.XmlNode)(this.results[0]));
            }
        }
    }
}

#pragma warning restore 1591
