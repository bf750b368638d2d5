/*
 * Represents a user or group principal, built from an XML element's attributes or from an id, name
 * and login. Equals matches two principals by positive ids, or by login name when either id is
 * missing. CopyInfo uses that match before it fills blank fields, and Clone copies every property.
 */
using System;
using System.Globalization;
using System.Xml;
using RallaVik.DMF.Extensibility;

namespace RallaVik.SharePoint.Types
{
    [Serializable]
    public class miveRenPersonOrGroup : ISPPrincipal
    {
        #region Properties

        public int Id { get; set; }
        public bool IsGroup { get; private set; }
        public string DisplayName { get; set; }
        public string LoginName { get; private set; }
        public string Email { get; set; }
        public string Department { get; private set; }
        public string JobTitle { get; private set; }

        #endregion

        #region Constructors

        public miveRenPersonOrGroup() {}

        public miveRenPersonOrGroup(XmlNode n)
        {
            var attrCollection = n.Attributes;
            if (attrCollection == null)
            {
                return;
            }

            // Convert.ToBoolean gives false for a missing attribute and accepts "True" or "False"
            // in any case; any other text throws FormatException.
            IsGroup = Convert.ToBoolean(attrCollection.GetNamedItem("IsGroup")?.Value);
            DisplayName = attrCollection.GetNamedItem("Name")?.Value ?? string.Empty;

            // Get user id first.
            var xmlAttr = attrCollection.GetNamedItem("ID") as XmlAttribute;
            // A missing or non-integer ID becomes -1, which Equals treats as no id, falling back
            // to login names.
            Id = xmlAttr != null && int.TryParse(xmlAttr.Value, NumberStyles.Integer, CultureInfo.InvariantCulture, out int id) ? id : -1;

            Email = attrCollection.GetNamedItem("Email")?.Value ?? string.Empty;
            JobTitle = attrCollection.GetNamedItem("JobTitle")?.Value ?? string.Empty;
            Department = attrCollection.GetNamedItem("Department")?.Value ?? string.Empty;
            LoginName = attrCollection.GetNamedItem("LoginName")?.Value ?? string.Empty;
        }

        /// <summary>
        /// Email, job title and department start empty; name and login are stored as passed, null
        /// included.
        /// </summary>
        public miveRenPersonOrGroup(int id, string name, string loginName)
        {
            Email = string.Empty;
            JobTitle = string.Empty;
            Department = string.Empty;

            LoginName = loginName;
            DisplayName = name;
            Id = id;
        }

        #endregion

        #region Methods

        /// <summary>
        /// This method will copy all (non-blank) attributes from another user into this user.
        /// </summary>
        /// <param name="otherUser">The other user to compare and copy attrubutes from.</param>
        public void CopyInfo(miveRenPersonOrGroup otherUser)
        {
            if (otherUser == null)
                return;

            // Nothing is copied unless both describe the same principal. IsGroup is always taken
            // from the other one, and every other field only when this one is blank.
            if (!Equals(otherUser))
                return;

            IsGroup = otherUser.IsGroup;
            
            if (string.IsNullOrWhiteSpace(DisplayName))
                DisplayName = otherUser.DisplayName ?? string.Empty;

            if (string.IsNullOrWhiteSpace(LoginName))
                LoginName = otherUser.LoginName ?? string.Empty;

            if (string.IsNullOrWhiteSpace(Email))
                Email = otherUser.Email ?? string.Empty;

            if (string.IsNullOrWhiteSpace(Department))
                Department = otherUser.Department ?? string.Empty;

            if (string.IsNullOrWhiteSpace(JobTitle))
                JobTitle = otherUser.JobTitle ?? string.Empty;
        }

        /// <summary>
        /// Creates a clone (deep copy) of the miveRenPersonOrGroup instance.
        /// </summary>
        /// <returns>An exact copy of the miveRenPersonOrGroup object.</returns>
        public miveRenPersonOrGroup Clone()
        {
            return new miveRenPersonOrGroup
            {
                Id = Id,
                IsGroup = IsGroup,
                DisplayName = DisplayName,
                LoginName = LoginName,
                Email = Email,
                Department = Department,
                JobTitle = JobTitle
            };
        }
        #endregion

        public bool Equals(ISPPrincipal obj)
        {
            if (obj == null) return false;
            // Ids decide only when both are positive: 3 and 3 match, and 3 and 4 do not, even with
            // equal logins. Otherwise both logins must be non-empty and match exactly, case
            // included.
            if (Id > 0 && obj.Id > 0)
                return Id == obj.Id;

            return !string.IsNullOrEmpty(LoginName) && !string.IsNullOrEmpty(obj.LoginName) && LoginName.Equals(obj.LoginName);
        }

        public override string ToString() => DisplayName;

        /// <summary>
        /// Name is the id as invariant text, e.g. "42", while ToString returns DisplayName.
        /// </summary>
        public string Name => this.Id.ToString(CultureInfo.InvariantCulture);
    }
}
