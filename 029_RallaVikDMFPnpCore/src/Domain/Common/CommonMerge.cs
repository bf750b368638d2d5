using System.Collections.Generic;
using System.Xml.Serialization;
using RallaVik.Solutions.Provisioning.Shared.Domain.Data;

namespace RallaVik.DMF.PnpCore.Domain.Common
{
	public abstract class CommonMerge
	{
		[XmlIgnore]
		public virtual DataType DataType { get; set; } = DataType.BuiltIn;

		/// <summary>
		/// For items in builtin with same key as an item in customer config, remove from builtin and update the DataType to BuiltInToModifyRuntime
		///  Also, add all the customer config items to the builtin that aren't already there
		/// </summary>
		protected virtual void Merge<T>(Dictionary<string, T> builtIn, Dictionary<string, T> custom)
			where T : CommonBase
		{
			// A custom entry always replaces the built-in entry with the same key. Its DataType
			// shows whether it overrode a built-in one (BuiltInToModifyRuntime) or is new
			// (Custom).
			foreach (string key in custom.Keys)
			{
				if (builtIn.ContainsKey(key))
				{
					builtIn.Remove(key);
					custom[key].DataType = DataType.BuiltInToModifyRuntime;
				}
				else
				{
					custom[key].DataType = DataType.Custom;
				}

				// This runs in both branches; the earlier Remove is what keeps Add from throwing
				// on an existing key.
				builtIn.Add(key, custom[key]);
			}
		}
	}
}
