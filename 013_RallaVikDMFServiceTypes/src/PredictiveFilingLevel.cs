namespace RallaVik.DMF.ServiceTypes
{
    public enum PredictiveFilingLevel
    {
        /// <summary>
        /// Starts at 1, so a zero value matches no filing level.
        /// </summary>
        FullyAutomatic = 1,
        SemiAutomatic = 2,
        Manual = 3,
    }
}
