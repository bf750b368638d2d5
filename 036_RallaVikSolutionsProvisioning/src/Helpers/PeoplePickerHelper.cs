/*
 * Reads the people chosen in a people picker and returns their login names, keeping only the text
 * after the last '|'. Each call builds a hidden user field schema, single-user or multi-user, and
 * creates the picker control from it. It then parses the selected-items XML that PeoplePicker
 * returns, reading the LoginName of each Person element under SelectedPeople.
 */
using System.Linq;
using System.Xml.Linq;
using RallaVik.DMF.Interop.Controls;

namespace RallaVik.Solutions.Provisioning.Helpers
{
    internal static class PeoplePickerHelper
    {
        private const string DummyFieldInternalName = "DummyField";

        /// <summary>
        /// A new GUID is generated on every call, so no two schemas share a field ID.
        /// </summary>
        private static string GetDummyFieldXml(bool isUserMulti = false)
        {
            return $"<Field ID=\"{System.Guid.NewGuid()}\" SourceID=\"http://schemas.microsoft.com/sharepoint/v3\" " +
                   "DisplayName=\"DummyDisplayName\" Description=\" \" StaticName=\"DummyStaticName\" Group=\"_Hidden\" " +
                   $"Type=\"{(isUserMulti ? "UserMulti" : "User")}\" List=\"UserInfo\" ShowField=\"NameWithPictureAndDetails\" " +
                   "Hidden=\"FALSE\" ShowInEditForm=\"TRUE\" />";
        }
        internal static string GetEmails(string webAppUrl)
        {
            var selectedItemDoc = XDocument.Parse(PeoplePicker.GetSelectedItems(PeoplePicker.CreateUserControlByFieldSchema(GetDummyFieldXml(true), DummyFieldInternalName, webAppUrl, webAppUrl)));

            var emails = selectedItemDoc.GetElements("Person").Where(item => item != null).Select(item =>
            {
                string stringResult = item.AttributeValue("LoginName");
                // "a|b|c" gives "c", and a login name without '|' is returned whole. A Person with
                // no LoginName gives an empty entry, so the joined result can contain empty items
                // between ';' separators.
                return stringResult.Split('|').LastOrDefault();
            });

            return string.Join(";", emails);
        }
        internal static string GetEmail(string webAppUrl)
        {
            var selectedItemDoc = XDocument.Parse(PeoplePicker.GetSelectedItems(PeoplePicker.CreateUserControlByFieldSchema(GetDummyFieldXml(), DummyFieldInternalName, webAppUrl, webAppUrl)));

            var emails = selectedItemDoc.GetElements("Person").Where(item => item != null).Select(item =>
            {
                return item.AttributeValue("LoginName");
            });

            // Only the last selected person is used. With nobody selected this returns an empty
            // string, because the null is replaced by "" and splitting "" gives one empty segment.
            return (emails.LastOrDefault() ?? string.Empty).Split('|').LastOrDefault();
        }

        private static System.Collections.Generic.IEnumerable<XElement> GetElements(this XDocument xmlDocument, string elementName)
        {
            // Only direct children of SelectedPeople elements are matched, at any depth, and the
            // name is compared without a namespace.
            return xmlDocument.Descendants("SelectedPeople").Elements().Where(x => x.Name == elementName);
        }

        private static string AttributeValue(this XElement item, string attributeName)
        {
            var attribute = item.Attribute(attributeName);

            if (attribute == null) 
                return string.Empty;

            return attribute.Value;
        }
    }
}
