/*
 * Describes one selectable library type: its name and label, configuration type, validation rules,
 * library name and number, an extended property and its folder structure choices.
 */
using RallaVik.DMF.CommandExtensions.Configurations;
using RallaVik.DMF.CommandExtensions.NewLibrary.Configurations;
using System.Collections.Generic;

namespace RallaVik.DMF.CommandExtensions.NewLibrary.ViewModel
{
    public class LibraryOption
    {
        public string Name { get; set; }
        public string Label { get; set; }
        public LibraryConfigurationType LibraryConfigurationType { get; set; }
        /// <summary>
        /// Both list properties start as empty lists rather than null.
        /// </summary>
        public List<ValidationModel> ValidationModels { get; set; } = new List<ValidationModel>();
        public string LibraryName { get; set; }
        public string LibraryNumber { get; set; }
        public ExtendedProperty UserExtendedProperty { get; set; }
        public List<FolderStructureOption> folderStructureOptions { get; set; } = new List<FolderStructureOption>();
    }
}
