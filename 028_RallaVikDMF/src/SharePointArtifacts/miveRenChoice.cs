/*
 * Carries the choice values of one field, identified by field ID and name, for data contract
 * serialization.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace RallaVik.DMF.SharePointArtifacts
{
	[DataContract]
	public class miveRenChoice
	{
		/// <summary>
		/// The private fields are the contract members, so serialized names keep the underscores;
		/// values come only from the constructor or deserialization.
		/// </summary>
		[DataMember]
		private Guid _FieldId;

		[DataMember]
		private string _Name;

		[DataMember]
		private List<string> _Choices;

		public Guid FieldID
		{
			get { return _FieldId; }
			private set { _FieldId = value; }
		}

		public string Name
		{
			get { return _Name; }
			private set { _Name = value; }
		}

		public List<string> Choices
		{
			get { return _Choices; }
			private set { _Choices = value; }
		}

		public miveRenChoice() : base() { }
		public miveRenChoice(Guid fieldid, string name, List<string> choices)
			: this()
		{
			FieldID = fieldid;
			Name = name;
			Choices = choices;
		}

	}//End Class
}//End Namespace
