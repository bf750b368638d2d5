/*
 * Forms the serializable base for site, web, list and folder records: ID, display text,
 * description, a slash-trimmed full path and a raw permission mask, sorted by display text. Legacy
 * path members feed FullPathString through EnsureFullPathString, which keeps the first non-empty
 * value.
 */
using System;
using System.Runtime.Serialization;


namespace RallaVik.DMF.SharePointArtifacts
{
	[DataContract]
	public class miveRenArtifact : IComparable
	{
		[DataMember]
		public ulong EffectiveBasePermissionsRaw { get; set; }

		[IgnoreDataMember]
		public SPBasePermissions EffectiveBasePermissions
		{
			get { return (SPBasePermissions)EffectiveBasePermissionsRaw; }
			set { EffectiveBasePermissionsRaw = (ulong)value; }
		}

		[DataMember]
		public Guid ID { get; set; }
		
		[DataMember]
		public string DisplayText { get; set; }

		[DataMember]
		public string Description { get; set; }

		private string _fullPathString;
		[DataMember]
		public string FullPathString
		{
			get { return _fullPathString == null ? string.Empty : _fullPathString.TrimEnd('/'); }
			set { _fullPathString = value == null ? string.Empty : value.TrimEnd('/'); }
		}

		#region OBSOLETE DO NOT USE
		/// <summary>
		/// Error-level Obsolete only blocks use from code; deserializing older data still calls
		/// these setters, and the null getters keep them out of new output.
		/// </summary>
		[Obsolete("This property is obsolete because it causes issue with % # characters in SharePoint Online. ", true)]
		[DataMember(IsRequired = false, EmitDefaultValue = false)]
		public Uri FullPath
		{
			get { return null; }
			set { EnsureFullPathString(value); }
		}
		[Obsolete("No Idea why multiple properties that contain the same data were created. Do not use this one, use FullPathString instead!", true)]
		[DataMember(IsRequired = false, EmitDefaultValue = false)]
		public string PathUriString
		{
			get { return null; }
			set { EnsureFullPathString(value); }
		}
		[Obsolete("No Idea why multiple properties that contain the same data were created. Do not use this one, use FullPathString instead!", true)]
		[DataMember(IsRequired = false, EmitDefaultValue = false)]
		public Uri Path
		{
			get { return null; }
			set { EnsureFullPathString(value); }
		}
		#endregion

		[IgnoreDataMember]
		public string ServerPathUriString
		{
			get
			{
				return string.IsNullOrWhiteSpace(FullPathString) ? String.Empty : new Uri(FullPathString).GetLeftPart(UriPartial.Authority).TrimEnd('/');
			}
		}

		[IgnoreDataMember]
		public Uri ServerPath
		{
			get
			{
				return new Uri(ServerPathUriString);
			}
		}

		#region Helpers

		protected void EnsureFullPathString(Uri value)
		{
			if (value == null)
				return;

			EnsureFullPathString(value.GetLeftPart(UriPartial.Authority).TrimEnd('/') + value.LocalPath);
		}
		protected void EnsureFullPathString(string value)
		{
			// Once a path is set, later legacy members cannot overwrite it, whatever order they
			// deserialize in.
			if (!string.IsNullOrEmpty(FullPathString))
				return;

			if (string.IsNullOrEmpty(value))
				return;

			FullPathString = value;
		}

		#endregion

		#region IComparable
		public int CompareTo(object obj)
		{
			// The cast throws if obj is not an miveRenArtifact. A null obj throws when its
			// DisplayText is read.
			miveRenArtifact other = (miveRenArtifact)obj;
			// The comparison is ordinal and case-insensitive: "docs" equals "Docs", and a null
			// DisplayText sorts first.
			return string.Compare(DisplayText, other.DisplayText, StringComparison.OrdinalIgnoreCase);
		}
		#endregion
	}//End Class
}//End Namespace
