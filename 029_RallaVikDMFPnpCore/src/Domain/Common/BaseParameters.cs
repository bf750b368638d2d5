#region Ignore Resharper

// ReSharper disable InconsistentNaming

#endregion

using System.Collections.Generic;
using RallaVik.DMF.PnpCore.Helpers;

namespace RallaVik.DMF.PnpCore.Domain.Common
{
	/// <summary>
	/// Stores name/value pairs under keys wrapped on both sides by KeyPrefixSuffix: with "$", the
	/// name "Title" is stored as "$Title$". When XmlEncode is set, values are encoded as they are
	/// added.
	/// </summary>
	public abstract class BaseParameters
	{
		private readonly Dictionary<string, string> _internalDictionary;

		protected BaseParameters()
		{
			this._internalDictionary = new Dictionary<string, string>();
		}

		protected virtual string KeyPrefixSuffix { get; set; } = string.Empty;
		protected virtual bool XmlEncode { get; set; }

		private string Construct_Key(string parameterName)
		{
			return this.KeyPrefixSuffix + parameterName + this.KeyPrefixSuffix;
		}

		public int Count
		{
			get { return this._internalDictionary.Count; }
		}
		public void Add(string parameterName, string value)
		{
			// Dictionary.Add throws ArgumentException when the same name is added twice. Encoding
			// happens here, so Get returns the encoded text.
			this._internalDictionary.Add(Construct_Key(parameterName), this.XmlEncode ? XmlTextEncoder.Encode(value) : value);
		}

		public bool Contains(string parameterName)
		{
			return this._internalDictionary.ContainsKey(Construct_Key(parameterName));
		}

		public string Get(string parameterName)
		{
			// Throws KeyNotFoundException for an unknown name; call Contains first when the name
			// is optional.
			return this._internalDictionary[Construct_Key(parameterName)];
		}

		public Dictionary<string, string> GetParameters()
		{
			// Returns the live dictionary with the wrapped keys, not a copy, so changes made by
			// callers affect these parameters.
			return this._internalDictionary;
		}
	}
}
