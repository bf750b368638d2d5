/*
 * Extends Field with the term store ids and the keyword flag of a taxonomy field.
 */
using System;

namespace RallaVik.DMF.ServiceTypes.Rest
{
	public class TaxonomyField : Field
	{
		public Guid AnchorId { get; set; }
		public Guid TermSetId { get; set; }
		public Guid SspId { get; set; }
		public bool IsKeyword { get; set; }
	}
}
