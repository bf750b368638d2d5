namespace RallaVik.DMF.ServiceTypes
{
    /// <summary>
    /// Starts at 1, so numerically Exception &lt; Warning &lt; Information.
    /// </summary>
    public enum TraceLevel { Exception = 1, Warning, Information }

}
