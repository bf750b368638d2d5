// Stand-in for Fluent.Ribbon (not served): maps the XAML namespace urn:fluent-ribbon to the CLR namespace Fluent.
using System.Windows.Markup;

[assembly: XmlnsDefinition("urn:fluent-ribbon", "Fluent")]
[assembly: XmlnsPrefix("urn:fluent-ribbon", "Fluent")]
