using System;
using System.Xml.Serialization;

namespace RallaVik.DMF.CommandExtensions.Configurations
{
    /// <summary>
    /// One Validation rule: the property it checks (NAME or NUMBER), the pattern the value must match and the
    /// message shown when it does not.
    /// </summary>
    [Serializable]
    [XmlType("Validation")]
    public class ValidationModel
    {
        [XmlElement(ElementName = "PropertyName")]
        public string PropertyName { get; set; }

        [XmlElement(ElementName = "ValidationRegexExpression")]
        public string ValidationRegexExpression { get; set; }

        [XmlElement(ElementName = "ErrorMessage")]
        public string ErrorMessage { get; set; }

        [XmlElement(ElementName = "Disabled")]
        public bool Disabled { get; set; }
    }

    /// <summary>
    /// How the name and number of a new library are given: by the user (Default) or fixed by its library type.
    /// </summary>
    public enum LibraryConfigurationType
    {
        Default,
        LibraryNameAndNumberSpecified,
        LibraryNameSpecified,
        LibraryNumberSpecified,
        UseLibraryNameForLibraryNumber
    }

    /// <summary>
    /// The name, number and leaf URL accepted after validation.
    /// </summary>
    public class PostValidationResult
    {
        public PostValidationResult(string name, string number, string leafUrl, bool numberProvidedByUser)
        {
            Name = name;
            Number = number;
            LeafUrl = leafUrl;
            NumberProvidedByUser = numberProvidedByUser;
        }

        public string Name { get; }

        public string Number { get; }

        public string LeafUrl { get; }

        public bool NumberProvidedByUser { get; }
    }
}
