/*
 * Filing kinds numbered 1 to 5, leaving 0 as no defined kind.
 */
namespace RallaVik.DMF.ServiceTypes
{
    public enum PredictiveFilingType
    {
        TrackingTag = 1,
        UserDefinedTag = 2,
        Keywords_Extracted_Profile_Properties_Dates = 3,
        Keywords_Groups = 4,
        DatabaseOnly = 5,
    }
}
