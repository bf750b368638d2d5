/*
 * Term records with short member names; Id and Lb are backed by fields so their reads never return
 * null.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace RallaVik.DMF.ServiceTypes.Rest
{
	public class TaxonomyTerm
	{
		private Guid? _id;
		public string Ds { get; set; }
		public int? Di { get; set; }
		public int? Cc { get; set; }
		/// <summary>
		/// Nullable in type only: an unset or null-assigned Id reads as Guid.Empty.
		/// </summary>
		public Guid? Id { get => _id ?? (_id = Guid.Empty); set => _id = value ?? Guid.Empty; }
		public string Nm { get; set; }
		public string La { get; set; }

		private IList<TaxonomyTermLabelInformation> _lb;
		/// <summary>
		/// Same pattern as Id: an unset or null label list reads as a new empty list.
		/// </summary>
		public IList<TaxonomyTermLabelInformation> Lb { get => _lb ?? (_lb = new List<TaxonomyTermLabelInformation>()); set => _lb = value ?? new List<TaxonomyTermLabelInformation>(); }
		public bool It { get; set; }
	}

	public class TaxonomyTermLabelInformation
	{
		public string Ds { get; set; }
		public int? Lc { get; set; }
		public string Ln { get; set; }
	}
}
