/*
 * Declares the COM-visible callbacks an extension implements. Three receive the metadata prompter,
 * and of these only the validation call returns a bool. The others receive the file uploader or an
 * IOfficeFileSave.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Profiling
{
    [ComVisible(true)]
    [Guid("2A5EAF29-FBB9-4497-BBB7-F1D106BEA77A")]
    public interface IMetadataProvider
    {
        void OnInitialized(IMetadataPrompter prompter);
        void OnAfterProfiling(IMetadataPrompter prompter);
        bool OnValidateProfiling(IMetadataPrompter prompter);
        void OnNewUpload(IFileUploader uploader);

        void OnOfficeFileSave(IOfficeFileSave fileSave);
    }
}
