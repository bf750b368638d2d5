using Microsoft.Office.Core;

namespace rallavik.office.utilities
{
    /// <summary>
    /// Options and conversions shared by the Word, Excel and PowerPoint wrappers.
    /// </summary>
    public static class OfficeUtils
    {
        /// <summary>
        /// What to do with unsaved changes on close; the values are those of Word's WdSaveOptions.
        /// </summary>
        public enum MsoSaveOptions
        {
            PromptToSaveChanges = -2,
            SaveChanges = -1,
            DoNotSaveChanges = 0
        }

        /// <summary>
        /// The version a check-in creates; the values are those Office takes for every application.
        /// </summary>
        public enum MsoCheckInVersionType
        {
            msoCheckInMinorVersion = 0,
            msoCheckInMajorVersion = 1,
            msoCheckInOverwriteVersion = 2
        }

        public static bool ToBool(MsoTriState value)
        {
            return value == MsoTriState.msoTrue || value == MsoTriState.msoCTrue;
        }

        public static MsoTriState ToMsoTriState(bool value)
        {
            return value ? MsoTriState.msoTrue : MsoTriState.msoFalse;
        }

        /// <summary>
        /// PowerPoint takes the version type as a plain number.
        /// </summary>
        public static object GetPowerPointCheckInVersionType(MsoCheckInVersionType type)
        {
            return (int)type;
        }
    }
}
