namespace RallaVik.DMF.ServiceTypes
{
    public enum UploadJobState
    {
        /// <summary>
        /// Created is zero, the default; values run 0 to 4 in this order.
        /// </summary>
        Created, Running, Completed, Canceled, Faulted
    }
}
