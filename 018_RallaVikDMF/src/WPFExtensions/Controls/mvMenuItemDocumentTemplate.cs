/*
 * Builds a menu item that stands for an Office document template. The header is the template's
 * name without its extension, the icon comes from the separate fileName argument, and FileType is
 * derived from the template file.
 */
using RallaVik.DMF.WPFExtensions.CreateNewDocument.Helpers;
using RallaVik.DMF.WPFExtensions.Utilities;
using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;

namespace RallaVik.DMF.WPFExtensions.Controls
{
    public class mvMenuItemDocumentTemplate : mvMenuItem
    {
        public FileInfo DocumentTemplate { get; }
        public FileInfoHelper.OfficeFileType FileType { get; }


        public mvMenuItemDocumentTemplate(FileInfo documentTemplate, string fileName, bool isDefaultTemplate = false)
        {
            // A default-template item leaves DocumentTemplate null, while Header and FileType are
            // still filled from documentTemplate.
            if (!isDefaultTemplate)
            {
                DocumentTemplate = documentTemplate;
            }

            IconUri = FileIconUtility.CreateFileUri(fileName);

            Header = FileInfoHelper.NameWithoutExtension(documentTemplate);

            FileType = FileInfoHelper.Type(documentTemplate);
        }

    }
}
