using System;
using System.Collections.Generic;
using RallaVik.DMF.WPFExtensions.Controls.LookAhead.Base;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.WPFExtensions.Controls.LookAhead.PersonOrGroup
{
    /// <summary>
    /// Look-ahead search for people (and groups): typed text is searched, matches are offered and
    /// picked ones are kept in SelectedUsers. Derived classes say where to search.
    /// </summary>
    public abstract class PersonViewModelBase : LookAheadViewModelBase<miveRenPersonOrGroup>
    {
        protected PersonViewModelBase(bool allowMultipleSelection)
            : base(allowMultipleSelection)
        {
        }

        public IEnumerable<miveRenPersonOrGroup> SelectedUsers => Selected;

        /// <summary>Whether a typed e-mail address may be picked as it is.</summary>
        public bool AllowEmailAddresses { get; set; }

        public override bool AllowFillInValues => AllowEmailAddresses;

        /// <summary>Adds the typed text as a person when it is an e-mail address and those are allowed.</summary>
        public override void AddFillInValueToSelectedItems()
        {
            var text = SearchText.Trim();
            if (!AllowFillInValues || text.IndexOf('@') <= 0) return;
            AddToSelectedItems(new miveRenPersonOrGroup(-1, text, text) { Email = text });
        }

        public override string GetItemLabel(object item) => (item as miveRenPersonOrGroup)?.DisplayName ?? string.Empty;

        public override string GetItemDescription(object item) =>
            item is miveRenPersonOrGroup p ? (string.IsNullOrEmpty(p.Email) ? p.LoginName : p.Email) : string.Empty;

        protected override bool IsSame(miveRenPersonOrGroup a, miveRenPersonOrGroup b) =>
            a.Id != -1 && a.Id == b.Id || string.Equals(a.LoginName, b.LoginName, StringComparison.OrdinalIgnoreCase);
    }
}
