using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Windows.Controls;
using System.Xml;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.WPFExtensions.Controls.LookAhead.Base;
using RallaVik.DMF.WPFExtensions.Controls.LookAhead.PersonOrGroup;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.Interop.Controls
{
    /// <summary>
    /// Wraps a LookAheadActionButton; like TaxonomyPicker, callers only receive the inner button.
    /// </summary>
    public class PeoplePicker : ProxyObject
    {
        #region Constructors

        /// <summary>
        /// The button has no view model, so GetSelectedItems returns an empty SelectedPeople
        /// element for it.
        /// </summary>
        private PeoplePicker()
            : base(new LookAheadActionButton())
        {
        }

        private PeoplePicker(Field field, String webUrl)
            : base(CreateFromField(field, webUrl))
        {
            // Constructor is implemented in class <see cref="ProxyObject" />.
        }

        #endregion

        #region Public Properties

        protected new LookAheadActionButton Object
        {
            get
            {
                return base.Unwrap<LookAheadActionButton>();
            }
        }

        #endregion

        #region Public Static Methods

        /// <summary>
        /// Creates a custom DMF Field Control for people pick
        /// </summary>
        /// <remarks>
        /// This method is intended to aid consumers who do not have an Extensibility Field Element to pass in any data.
        /// Consumers who do have an Extensibility Element present will better serve their users by using
        ///  <see cref="PeoplePicker.CreateUserControlByField" /> to ensure correct WebUrl and WebApplicationUrl are set.
        /// </remarks>
        public static UserControl Create()
        {
            var picker = new PeoplePicker();
            return picker.Object;
        }

        /// <summary>
        /// Creates a custom DMF Field Control for searching and selecting
        /// people
        /// Use this function when the DMF Element is not available
        /// </summary>
        /// <param name="list">DMF element context provided SP list object</param>
        /// <param name="fieldInternalName">Field internal name to get field from list object</param>
        /// <param name="webUrl">Webb URL of current web context</param>
        /// <param name="webAppUrl">Web Application URL of the Webb (without any virtual paths like _layouts, catochAll, etc)</param>
        public static UserControl CreateUserControlByList(ISPList list, string fieldInternalName, string webUrl, string webAppUrl)
        {
            // If no field matches fieldInternalName, the Field is built from a null schema.
            // fieldInternalName and webAppUrl are passed on, but CreateUserControlByField does not
            // use them.
            return CreateUserControlByField(
                new Field(
                    list.Fields.Cast<miveRenField>()
                        .FirstOrDefault(a => a.InternalName == fieldInternalName)?.Xml), fieldInternalName, webUrl, webAppUrl);
        }

        /// <summary>
        /// Creates a custom DMF Field Control for searching and selecting
        /// people
        /// </summary>
        /// <param name="field">DMF element context provided SP field object</param>
        /// <param name="fieldInternalName">Field internal name to get field from list object</param>
        /// <param name="webUrl">Webb URL of current web context</param>
        /// <param name="webAppUrl">Web Application URL of the Webb (without any virtual paths like _layouts, catochAll, etc)</param>
        public static UserControl CreateUserControlByField(ISPField field, string fieldInternalName, string webUrl,
            string webAppUrl)
        {
            // Only the field XML and webUrl reach the picker; fieldInternalName and webAppUrl are
            // ignored.
            var picker = new PeoplePicker(new Field(field.Xml), webUrl);
            return picker.Object;
        }

        private static LookAheadActionButton CreateFromField(Field field, String webUrl)
        {
            var viewModel = new PersonFieldViewModel(new FieldValue(field), webUrl);

            var button = new LookAheadActionButton { DataContext = viewModel };
            // Click runs once at creation time, before the button is returned to the caller.
            button.Click();
            return button;
        }

        /// <summary>
        /// Creates a custom DMF Field Control for searching and selecting
        /// people
        /// Use this function when only the schema information is available without the SP List context object
        /// Ex: Element need to validate fielvalue and setting the meta data in <see cref="IFieldValueValidatingEventArgs"/> event
        /// </summary>
        /// <param name="fieldSchemaXml">SP field schema in XML as string</param>
        /// <param name="fieldInternalName">Field internal name</param>
        /// <param name="webUrl">Web URL of current web context</param>
        /// <param name="webAppUrl">Web Application URL of the Web (without any virtual paths like _layouts, catochAll, etc)</param>
        public static UserControl CreateUserControlByFieldSchema(string fieldSchemaXml, string fieldInternalName, string webUrl, string webAppUrl)
        {
            return CreateUserControlByField(new Field(fieldSchemaXml), fieldInternalName, webUrl, webAppUrl);
        }

        public static String GetSelectedItems(UserControl picker)
        {
            // The result is always well-formed XML: at least an empty SelectedPeople root element,
            // for example "<SelectedPeople />".
            var dom = new XmlDocument();
            var topNode = dom.CreateNode(XmlNodeType.Element, "SelectedPeople", "");
            dom.AppendChild(topNode);

            if (!(picker is LookAheadActionButton lap))
            {
                return dom.OuterXml;
            }

            if (!(lap.DataContext is ILookAheadViewModel vm))
            {
                return dom.OuterXml;
            }

            // Only an IList of miveRenPersonOrGroup is read; any other collection type gives the
            // empty root.
            if (!(vm.SelectedItems is System.Collections.Generic.IList<miveRenPersonOrGroup> selectedItems))
            {
                return dom.OuterXml;
            }

            if (!selectedItems.Any())
            {
                return dom.OuterXml;
            }

            foreach (var person in selectedItems)
            {
                // Each selected entry becomes one Person child element, kept in selection order.
                var userNode = CreateUserNode(person, ref dom);
                topNode.AppendChild(userNode);
            }

            return dom.OuterXml;
        }

        private static XmlNode CreateUserNode(ISPPrincipal person, ref XmlDocument xmlDoc)
        {
            // Attribute values are taken directly from the principal; null strings leave the
            // attribute empty. Id and IsGroup use ToString, so IsGroup is written as "True" or
            // "False".
            var userNode =  xmlDoc.CreateNode(XmlNodeType.Element, "Person", "");
            var nameAttr =  xmlDoc.CreateAttribute("Name");
            if (userNode.Attributes == null)
            {
                return userNode;
            }

            nameAttr.Value = person.Name;
            userNode.Attributes.Append(nameAttr);

            var departmentAttr =  xmlDoc.CreateAttribute("Department");
            departmentAttr.Value = person.Department;
            userNode.Attributes.Append(departmentAttr);

            var displayNameAttr =  xmlDoc.CreateAttribute("DisplayName");
            displayNameAttr.Value = person.DisplayName;
            userNode.Attributes.Append(displayNameAttr);

            var emailAttr =  xmlDoc.CreateAttribute("Email");
            emailAttr.Value = person.Email;
            userNode.Attributes.Append(emailAttr);

            var idAttr =  xmlDoc.CreateAttribute("Id");
            idAttr.Value = person.Id.ToString();
            userNode.Attributes.Append(idAttr);

            var isGroupAttr =  xmlDoc.CreateAttribute("IsGroup");
            isGroupAttr.Value = person.IsGroup.ToString();
            userNode.Attributes.Append(isGroupAttr);

            var jobTitleAttr =  xmlDoc.CreateAttribute("JobTitle");
            jobTitleAttr.Value = person.JobTitle;
            userNode.Attributes.Append(jobTitleAttr);

            var loginNameAttr =  xmlDoc.CreateAttribute("LoginName");
            loginNameAttr.Value = person.LoginName;
            userNode.Attributes.Append(loginNameAttr);

            return userNode;
        }
        #endregion
    }
}
