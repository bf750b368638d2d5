namespace RallaVik.DMF.WPFExtensions.Windows.Dialogs
{
    /// <summary>What the check-in prompt returns; checkInType -1 means cancelled, otherwise SharePoint's CheckinType values.</summary>
    public class CheckInDialogResult
    {
        public enum CheckInTypeEnum
        {
            MinorType = 0,
            MajorType = 1,
            OverwriteType = 2,
        }

        public CheckInTypeEnum checkInType { get; set; }
        public string Comment { get; set; }
    }
}
