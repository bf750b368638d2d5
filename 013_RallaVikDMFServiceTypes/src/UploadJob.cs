/*
 * Serializable data contracts for an upload job: the inputs used to create it, its reported state
 * with any error message, and the item identifiers it produced. The status flags on UploadJobInfo
 * are computed from State and have no DataMember, so only State is serialized.
 */
using System;
using System.Runtime.Serialization;
using System.Xml;

namespace RallaVik.DMF.ServiceTypes
{
    [DataContract]
    public class UploadJobCreationInfo
    {
        [DataMember]
        public string SourceUrlOrPath { get; set; }

        [DataMember]
        public string UploadUrl { get; set; }

        [DataMember]
        public string WebUrl { get; set; }

        [DataMember]
        public XmlElement XmlPropertyUpdates { get; set; }

        [DataMember]
        public Guid CallbackId { get; set; }

        [DataMember]
        public int CheckInType { get; set; }

        [DataMember]
        public string CheckInComments { get; set; }

        [DataMember]
        public bool SkipExistingFileCheck { get; set; }
    }

    [DataContract]
    public class UploadJobInfo
    {
        [DataMember]
        public Guid JobId { get; set; }

        [DataMember]
        public UploadJobState State { get; set; }

        [DataMember]
        public UploadJobResult Result { get; set; }

        [DataMember]
        public string ErrorMessage { get; set; }

        /// <summary>
        /// Every state other than NotStarted and Running counts as completed, so Faulted and
        /// Canceled jobs are completed too; IsCompletedSuccessfully covers success alone.
        /// </summary>
        public bool IsCompleted => State != UploadJobState.NotStarted && State != UploadJobState.Running;
        public bool IsCompletedSuccessfully => State == UploadJobState.Completed;
        public bool IsFaulted => State == UploadJobState.Faulted;
        public bool IsCanceled => State == UploadJobState.Canceled;
    }

    [DataContract]
    public class UploadJobResult
    {
        [DataMember]
        public int ItemId { get; set; }

        [DataMember]
        public string UniqueId { get; set; }

        [DataMember]
        public string CheckOutStatus { get; set; }
    }
}
