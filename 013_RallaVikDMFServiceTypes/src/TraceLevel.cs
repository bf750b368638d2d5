namespace RallaVik.DMF.ServiceTypes
{
    /// <summary>
    /// Starts at 1, so numerically Exception &lt; Warning &lt; Information.
    /// Emergency, Problem and Diagnostic are the same levels under the names LorneLor's Log4NetConfig uses.
    /// </summary>
    public enum TraceLevel { Exception = 1, Warning, Information, Emergency = Exception, Problem = Warning, Diagnostic = Information }

}
