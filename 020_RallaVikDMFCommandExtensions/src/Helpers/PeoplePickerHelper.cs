/*
 * Reads the login name of the person chosen in a people picker built from a hidden User field
 * schema, and returns the part after the last '|'. The picker reports its selection as XML, and
 * only the first Person element is read.
 */
using RallaVik.DMF.Interop;
using RallaVik.DMF.Interop.Controls;
using System;
using System.Linq;
using System.Xml.Linq;

namespace RallaVik.DMF.CommandExtensions.Helpers
{
    internal static class PeoplePickerHelper
    {
        /// <summary>
        /// Schema for a User field bound to the user information list, used only so the picker
        /// control can be constructed.
        /// </summary>
        private static readonly string s_getDummyFieldXml = string.Format("<Field ID=\"{0}\" SourceID=\"http://schemas.microsoft.com/sharepoint/v3\" DisplayName=\"DummyDisplayName\" Description=\" \" StaticName=\"DummyStaticName\" Group=\"_Hidden\" Type=\"User\" List=\"UserInfo\" ShowField=\"NameWithPictureAndDetails\" Hidden=\"FALSE\" ShowInEditForm=\"TRUE\" />", Guid.Empty);
        
        internal static string GetUserEmailAddress(string webUrl, string webAppUrl)
        {
            try
            {
                var peoplePickerControl = PeoplePicker.CreateUserControlByFieldSchema(s_getDummyFieldXml, "DummyField", webUrl, webAppUrl);
                var command = PeoplePicker.GetSelectedItems(peoplePickerControl);
                var rootElement = XDocument.Parse(command);
                var person = rootElement.Descendants("Person").FirstOrDefault();
                var loginNameAttribute = person?.Attributes("LoginName").FirstOrDefault();
                // For a LoginName of "a|b|c" the result is "c"; a value without '|' is returned
                // whole.
                if (loginNameAttribute != null)
                {
                    return loginNameAttribute.Value.Split('|').LastOrDefault();
                }
            }
            catch (Exception exception)
            {
                Logging.LogError(exception);
            }

            // Reached when there is no Person element or LoginName attribute, or when any step
            // throws; the exception is logged first.
            return string.Empty;
        }
    }
}
