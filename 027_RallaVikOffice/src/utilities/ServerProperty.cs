using System;
using System.Xml;


namespace rallavik.office.utilities
{
    /// <summary>
    /// Class which represents a custom SharePoint server property.
    /// </summary>
    public class ServerProperty
    {


        /// <summary>
        /// Constructor for the ServerProperty object.
        /// </summary>
        /// <param name="element">The XML element representing the server property.</param>
        public ServerProperty(XmlElement element)
        {
            if (element == null)
                throw new ArgumentNullException("element");

            // Name decodes escaped characters, so "My_x0020_Field" becomes "My Field".
            // InternalName keeps the encoding and only removes "ows_".
            this.Name = element.Name;
            this.InternalName = element.Name;

            // Cache the value of the property.
            this.Value = element.InnerText;
        }


        private string internalName;
        /// <summary>
        /// Gets the name of the property without the internal prefix.
        /// </summary>
        public string InternalName
        {
            get { return internalName; }
            private set
            {
                // Get the name.
                internalName = value.Replace("ows_", "");
            }
        }


        private string name;
        /// <summary>
        /// Gets the name of the property without the encoding (XML-safe name).
        /// </summary>
        public string Name
        {
            get { return name; }
            private set
            {
                // Get the name.
                name = System.Xml.XmlConvert.DecodeName(value);
            }
        }


        /// <summary>
        /// Gets the string value of the property.
        /// </summary>
        public string Value { get; set; }
    }



    /// <summary>
    /// Class which represents a URL based SharePoint Server Property.
    /// </summary>
    public class ServerProperty_Url : ServerProperty
    {


        /// <summary>
        /// Constructor for the ServerProperty_Url object.
        /// </summary>
        /// <param name="element">The XML element representing the URL based server property.</param>
        public ServerProperty_Url(XmlElement element)
            : base(element)
        {
            XmlNodeList list = element.GetElementsByTagName("Url");
            // IsType has already checked that there is exactly one Url element, so this throw only
            // fires if the constructor is called directly.
            if (list.Count != 1)
                throw new InvalidOperationException("No 'Url' element.");

            // Get the value of the URL, but normalised.
            if (string.IsNullOrEmpty(list[0].InnerText))
                this.Url = string.Empty;
            else
                this.Url = new Uri(list[0].InnerText).AbsoluteUri;

            // Get the description.
            list = element.GetElementsByTagName("Description");
            if (list.Count != 1)
                throw new InvalidOperationException("No 'Description' element.");

            this.Description = list[0].InnerText;

            this.Value = string.Format("{0}, {1}", this.Url, this.Description);
        }


        private string url;
        /// <summary>
        /// Gets the URL value of the property.
        /// </summary>
        public string Url
        {
            get { return url; }

            set
            {
                // A null or empty value is ignored and the previous URL is kept, so setting an
                // empty string does not clear it.
                if (!string.IsNullOrEmpty(value))
                    url = new Uri(value).AbsoluteUri;
            }
        }


        /// <summary>
        /// Gets the description of the URL.
        /// </summary>
        public string Description { get; set; }


        /// <summary>
        /// Checks whether the XmlElement object represents a URL value.
        /// </summary>
        /// <param name="element">The XmlElement object of the server property.</param>
        /// <returns>True if the element holds exactly one 'Url' element.</returns>
        public static bool IsType(XmlElement element)
        {
            return element.GetElementsByTagName("Url").Count == 1;
        }
    }


    /// <summary>
    /// Class which represents a user or group-based SharePoint Server Property.
    /// </summary>
    public class ServerProperty_User : ServerProperty
    {


        /// <summary>
        /// Constructor for the ServerProperty_User object.
        /// </summary>
        /// <param name="element">The XML element representing the user/group based server property.</param>
        public ServerProperty_User(XmlElement element)
            : base(element)
        {
            XmlNodeList list = element.GetElementsByTagName("DisplayName");
            if (list.Count != 1)
                throw new InvalidOperationException("No 'DisplayName' element.");

            this.DisplayName = list[0].InnerText;


            list = element.GetElementsByTagName("AccountId");
            if (list.Count != 1)
                throw new InvalidOperationException("No 'AccountId' element.");

            // Get the account ID, or zero if there is none.
            if (string.IsNullOrEmpty(list[0].InnerText))
                this.AccountId = 0;
            else
                this.AccountId = Convert.ToInt32(list[0].InnerText);

            list = element.GetElementsByTagName("AccountType");
            if (list.Count != 1)
                throw new InvalidOperationException("No 'AccountType' element.");

            this.AccountType = list[0].InnerText;

            // Builds the "id;#name" lookup form, for example 12 and "Team" give "12;#Team". An
            // empty AccountId gives "0;#Team".
            this.Value = string.Format("{0};#{1}", this.AccountId, this.DisplayName);
        }


        /// <summary>
        /// Gets the display name of the user or group.
        /// </summary>
        public string DisplayName { get; set; }


        /// <summary>
        /// Gets the ID of the user or group.
        /// </summary>
        public int AccountId { get; set; }


        /// <summary>
        /// Gets the type of the account, user or group.
        /// </summary>
        public string AccountType { get; set; }


        /// <summary>
        /// Checks whether the XmlElement object represents a Person or Group value.
        /// </summary>
        /// <param name="element">The XmlElement object of the server property.</param>
        /// <returns>True if the element holds exactly one 'UserInfo' element.</returns>
        public static bool IsType(XmlElement element)
        {
            // The UserInfo element is used only for detection. The constructor reads DisplayName,
            // AccountId and AccountType wherever they sit inside the element, and each must occur
            // exactly once.
            return element.GetElementsByTagName("UserInfo").Count == 1;
        }
    }
}
