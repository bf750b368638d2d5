namespace RallaVik.DMF.ServiceTypes
{
    public enum UploadJobState
    {
        /// <summary>
        /// Created is zero, the default; values run 0 to 5 in this order. None marks a job the
        /// service does not know; NotStarted and Cancelled are other names of Created and Canceled.
        /// </summary>
        Created, Running, Completed, Canceled, Faulted, None,
        NotStarted = Created, Cancelled = Canceled
    }
}
