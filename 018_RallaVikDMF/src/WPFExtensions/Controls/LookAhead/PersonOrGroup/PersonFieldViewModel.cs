using System.Linq;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.WPFExtensions.Controls.LookAhead.PersonOrGroup
{
    /// <summary>
    /// The people of a person field (User / UserMulti) in the web: one or several as the field allows, groups only when its
    /// selection mode takes them. The picked people are the field value's SelectedPeople.
    /// </summary>
    public class PersonFieldViewModel : WebViewModel
    {
        public PersonFieldViewModel(FieldValue fieldValue, string webUrl)
            : base(webUrl, fieldValue.Field.BaseType == "UserMulti" || fieldValue.Field.GetProperty("Mult") == "TRUE",
                  fieldValue.Field.GetProperty("UserSelectionMode") == "PeopleAndGroups")
        {
            FieldValue = fieldValue;
            foreach (var person in fieldValue.SelectedPeople.ToList())
                AddToSelectedItems(person);
            SelectedItemsChanged += (s, e) =>
            {
                fieldValue.SelectedPeople.Clear();
                foreach (var person in SelectedUsers)
                    fieldValue.SelectedPeople.Add(person);
            };
        }

        public FieldValue FieldValue { get; }
    }
}
