/*
 * Gives XML-deserialized items a Key and a Title read from attributes of those names. Key is
 * returned in uppercase, and a blank key is returned as null. IsValid passes with no messages
 * unless a subclass overrides it.
 */
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Common
{
	public abstract class CommonBase : CommonMerge, IValidation
	{
		protected CommonBase()
		{
		}

		private string _key;
		[XmlAttribute(AttributeName = "Key")]
		public string Key
		{
			set => this._key = value;
			get
			{
				if (!string.IsNullOrWhiteSpace(_key))
				{
					return this._key.ToUpper();
				}
				return null;
			}
		}

		[XmlAttribute(AttributeName = "Title")]
		public string Title { get; set; }

		public virtual bool IsValid(out string validationMessages)
		{
			validationMessages = null;
			return true;
		}
	}
}
