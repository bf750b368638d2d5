/*
 * Tells which of the two recycle bin stages an item is in.
 */
namespace RallaVik.DMF.WPFExtensions
{
    public enum RecycleBinItemState
    {
        FirstStageRecycleBin,
        SecondStageRecycleBin
    }
}
