/*
 * Shapes SharePoint REST JSON: bodies wrapped in a "d" member, collections in a "results" list
 * that starts empty, errors with a code and a localized message, and objects holding a web URL or
 * a site name.
 */
using System.Collections.Generic;

namespace RallaVik.DMF.CommandExtensions.Models
{
    public class Error
    {
        public string code { get; set; }
        public ErrorMessage message { get; set; }
    }

    public class ErrorMessage
    {
        public string lang { get; set; }
        public string value { get; set; }
    }

    public class RestResponseBody<T>
    {
        public T d { get; set; }
    }

    public class Results<T>
    {
        public List<T> results { get; set; }= new List<T>();
    }

    public class ResultWeb
    {
        public string Url { get; set; }
    }

    public class SiteRequest
    {
        public string Name { get; set; }
    }
}
