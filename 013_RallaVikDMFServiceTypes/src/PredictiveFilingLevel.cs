namespace RallaVik.DMF.ServiceTypes
{
    public enum PredictiveFilingLevel
    {
        /// <summary>
        /// Starts at 1, so a zero value matches no filing level.
        /// </summary>
        FullyAutomatic = 1,
        /// <summary>The Outlook add-in's (024) name of FullyAutomatic.</summary>
        Automatic = FullyAutomatic,
        SemiAutomatic = 2,
        Manual = 3,
        /// <summary>Suggested locations only: an item's tagged location is used without the save dialog (Outlook core).</summary>
        LocationSuggestion = 4,
        /// <summary>Predictive filing turned off for the user.</summary>
        DisablePEF = 5,
    }
}
