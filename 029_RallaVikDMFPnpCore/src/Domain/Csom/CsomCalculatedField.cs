/*
 * Extends the CSOM field snapshot with the calculated formula and decides whether the field's
 * schema needs a formula repair. Both schema checks search SchemaXml rather than Formula.
 */
using System;
using Microsoft.SharePoint.Client;
using System.Text.RegularExpressions;

namespace RallaVik.DMF.PnpCore.Domain.Csom
{
    public class CsomCalculatedField : CsomField
    {
        // invalid spacer is: <FieldRef Name="" />
        // sample valid formula: <FieldRef Name="mvLevel" /><FieldRef Name="mvOrder" /><FieldRef Name="_SharedContentType" />1
        private const string FieldRef = "<FieldRef ";
        private const string InvalidFormulaFieldRef = @"<FieldRef Name="""" />";

        public bool HasFormula => (Formula != null);
        public string Formula { get; }

        /// <summary>
        /// A plain-text search for an empty-named FieldRef, ignoring case; a blank schema gives
        /// false, and a search slower than 500 ms throws a timeout exception.
        /// </summary>
        private bool ContainsInvalidFormula()
        {
            if (HasSchemaXml)
            {
                var matches = Regex.Matches(SchemaXml, InvalidFormulaFieldRef, RegexOptions.IgnoreCase,TimeSpan.FromMilliseconds(500));
                return matches.Count > 0;
            }

            return false;
        }

        /// <summary>
        /// Counts every FieldRef opening tag in the schema, including the empty-named one.
        /// </summary>
        private int FormulaFieldRefCount()
        {
            if (HasSchemaXml)
            {
                var matches = Regex.Matches(SchemaXml, FieldRef, RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(500));
                return matches.Count;
            }

            return 0;
        }

        /// <summary>
        /// Requires a formula, an empty FieldRef and exactly one FieldRef in total: a schema
        /// holding only &lt;FieldRef Name="" /&gt; gives a count of 1 and qualifies, but adding
        /// &lt;FieldRef Name="mvLevel" /&gt; gives 2 and does not.
        /// </summary>
        public bool IsCandidateForFormulaFix()
        {
            return HasFormula && ContainsInvalidFormula() && FormulaFieldRefCount() == 1;
        }

        public CsomCalculatedField(FieldCalculated fieldCalculated) : base(fieldCalculated)
        {
            Formula = fieldCalculated.Formula;
        }
    }
}
