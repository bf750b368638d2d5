// Stand-in for Microsoft.SharePoint.Client.FieldCollection (SharePoint CSOM, not served here).
using System;
using System.Linq;
using System.Xml.Linq;

namespace Microsoft.SharePoint.Client
{
    public class FieldCollection : ClientObjectCollection<Field>
    {
        public FieldCollection(ClientRuntimeContext context) : base(context)
        {
        }

        public Field GetByInternalNameOrTitle(string strName)
        {
            Field field = Items.FirstOrDefault(f => f.InternalName.Equals(strName, StringComparison.OrdinalIgnoreCase))
                ?? Items.FirstOrDefault(f => string.Equals(f.Title, strName, StringComparison.OrdinalIgnoreCase));
            if (field == null)
            {
                InMemoryFarm.Fail($"Column '{strName}' does not exist. It may have been deleted by another user.");
                return new Field(Context) { Missing = true, InternalName = strName };
            }
            return field;
        }

        public Field GetById(Guid id)
        {
            Field field = Items.FirstOrDefault(f => f.Id == id);
            if (field == null)
            {
                InMemoryFarm.Fail("Invalid field name. {" + id + "}");
                return new Field(Context) { Missing = true };
            }
            return field;
        }

        /// <summary>Adds a field from its schema XML (ID, Name, DisplayName, Type, Required, Hidden, Formula).</summary>
        public Field AddFieldAsXml(string schemaXml, bool addToDefaultView, AddFieldOptions options)
        {
            XElement element = XElement.Parse(schemaXml);
            string name = (string)element.Attribute("Name") ?? (string)element.Attribute("StaticName");
            Field field = Field.Create(Context, Guid.TryParse((string)element.Attribute("ID"), out Guid id) ? id : Guid.NewGuid(), name, (string)element.Attribute("DisplayName") ?? name, (string)element.Attribute("Type"));
            field.Required = string.Equals((string)element.Attribute("Required"), "TRUE", StringComparison.OrdinalIgnoreCase);
            field.Hidden = string.Equals((string)element.Attribute("Hidden"), "TRUE", StringComparison.OrdinalIgnoreCase);
            field.Group = (string)element.Attribute("Group");
            field.SchemaXml = schemaXml;
            if (field is FieldCalculated calculated)
            {
                calculated.Formula = (string)element.Element("Formula");
            }
            if (Items.Any(f => f.Id == field.Id || f.InternalName.Equals(name, StringComparison.OrdinalIgnoreCase)))
            {
                InMemoryFarm.Fail($"A duplicate field name \"{name}\" was found.", "Microsoft.SharePoint.SPDuplicateNameException");
                return field;
            }
            return AddItem(field);
        }

        /// <summary>Adds an existing (site) field to the collection, e.g. a site column to a list.</summary>
        public Field Add(Field field)
        {
            Field existing = Items.FirstOrDefault(f => f.Id == field.Id);
            if (existing != null)
            {
                return existing;
            }
            Field copy = Field.Create(Context, field.Id, field.InternalName, field.Title, field.TypeAsString);
            copy.Group = field.Group;
            copy.Required = field.Required;
            copy.Hidden = field.Hidden;
            copy.SchemaXml = field.SchemaXml;
            if (field is FieldCalculated calculated)
            {
                ((FieldCalculated)copy).Formula = calculated.Formula;
            }
            if (field is Taxonomy.TaxonomyField taxonomy)
            {
                ((Taxonomy.TaxonomyField)copy).TermSetId = taxonomy.TermSetId;
                ((Taxonomy.TaxonomyField)copy).IsKeyword = taxonomy.IsKeyword;
            }
            return AddItem(copy);
        }
    }
}
