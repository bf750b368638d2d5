/*
 * Serializable location of one file: its server, site, list, file name and full addresses, plus
 * two extra public fields.
 */
using System;

namespace RallaVik.DMF.ServiceTypes
{
    [Serializable]
    public class miveRenFileLocation
    {
        public Server Server { get; set; }
        public string Site { get; set; }
        public string ListName { get; set; }
        public string FileName { get; set; }
        public string ListFullUrl { get; set; }
        public string FullUrl { get; set; }

        public string _localFileFullName;

        public object listFileUploader;
    }
}
