/*
 * Types for reading change logs and building change requests. ChangeLogs is a Results collection
 * of ChangeLog entries converted by ResultsConverter. ChangeQuery is the request side: its
 * constructors set an optional start Changetoken, built either from a token string or from a type,
 * id and start time through CreateChangeStartToken. ToString serializes the query without null
 * members and wraps it as the value of a top-level query member.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace RallaVik.DMF.ServiceTypes.Rest
{
    [JsonConverter(typeof(ResultsConverter<ChangeLogs, ChangeLog>))]
    public class ChangeLogs : Results<ChangeLog>
    {
    }

    public class ChangeLog : RestObject
    {
        public Creator Creator { get; set; }
        public Changetoken ChangeToken { get; set; }
        public int ChangeType { get; set; }
        public string SiteId { get; set; }
        public string Time { get; set; }
        public int BaseTemplate { get; set; }
        public string Editor { get; set; }
        public bool Hidden { get; set; }
        public string ListId { get; set; }
        public string Title { get; set; }
        public string WebId { get; set; }
        public int ItemId { get; set; }
        public Guid UniqueId { get; set; }
    }

    public class Creator
    {
        public Deferred __deferred { get; set; }
    }

    public class Changetoken : RestObject
    {
        public Changetoken()
        {
            this.__metadata = new VerboseMetadata() { type = "SP.ChangeToken" };
        }

        public string StringValue { get; set; }
    }

    public class ChangeQuery : RestObject
    {
        public ChangeQuery()
        {
            this.__metadata = new VerboseMetadata() { type = "SP.ChangeQuery" };
        }
        public ChangeQuery(string changeTokenStart) : this()
        {
            // A blank or whitespace token leaves ChangeTokenStart null, and ToString then omits
            // it, so the query carries no start token.
            if (string.IsNullOrWhiteSpace(changeTokenStart))
                return;

            ChangeTokenStart = new Changetoken() { StringValue = changeTokenStart};
        }
        /// <summary>
        /// Chains through the string constructor, so the built token also gets the SP.ChangeToken
        /// metadata type.
        /// </summary>
        public ChangeQuery(ChangeTokenType type, Guid id, DateTime from) : this(CreateChangeStartToken(type, id, from)) { }
        public Changetoken ChangeTokenStart { get; set; }
        public Changetoken ChangeTokenEnd { get; set; }
        /// <summary>
        /// Every change kind defaults to true, and bools are never null, so each flag is always
        /// serialized; set a flag to false to exclude that kind.
        /// </summary>
        public bool List { get; set; } = true;
        public bool Update { get; set; } = true;
        public bool Add { get; set; } = true;
        public bool Rename { get; set; } = true;
        public bool Item { get; set; } = true;
        public bool Move { get; set; } = true;
        public bool Restore { get; set; } = true;
        public bool DeleteObject { get; set; } = true;
        public bool Web { get; set; } = true;
        public override string ToString()
        {
            var settings = new JsonSerializerSettings
            {
                NullValueHandling = NullValueHandling.Ignore
            };
            return "{\"query\":" + JsonConvert.SerializeObject(this, Formatting.None, settings) + "}";
        }

        public static string CreateChangeStartToken(ChangeTokenType type, Guid id)
        {
            // Starts ten minutes before now: local time minus ten minutes, converted to UTC before
            // its ticks are taken.
            return CreateChangeStartToken(type, id, DateTime.Now.AddMinutes(-10).ToUniversalTime());
        }
        public static string CreateChangeStartToken(ChangeTokenType type, Guid id, DateTime from)
        {
            // Joins a fixed 1, the enum's numeric value, the id, the raw tick count of from and a
            // fixed -1 with semicolons; e.g. type value 2 and from.Ticks 638000000000000000 give
            // 1;2;id;638000000000000000;-1. Ticks are used as given, whatever from's Kind is.
            return $"1;{type.ToString("d")};{id};{from.Ticks};-1";
        }
    }

}
