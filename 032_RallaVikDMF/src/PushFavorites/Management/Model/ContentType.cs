using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace RallaVik.DMF.PushFavorites.Management.Model
{
    public class ContentType
    {
        public string Id { get; set; }

        public string Name { get; set; }

        public List<Field> Fields { get; set; } = new List<Field>();

        /// <summary>The fields the form can save.</summary>
        public IEnumerable<Field> SupportedFields => Fields.Where(f => f.IsSupported);
    }

    /// <summary>
    /// The content types of the Subscriptions list, with the list.
    /// </summary>
    public class ContentTypeCollection : IEnumerable<ContentType>
    {
        private readonly List<ContentType> _contentTypes;

        public ContentTypeCollection(List list, IEnumerable<ContentType> contentTypes)
        {
            List = list;
            _contentTypes = contentTypes.ToList();
        }

        public List List { get; }

        public IEnumerator<ContentType> GetEnumerator() => _contentTypes.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>
    /// The Subscriptions list: its web, whether it has content types and, for a list without them, its fields.
    /// </summary>
    public class List
    {
        public string ParentWebUrl { get; set; }

        public bool ContentTypesEnabled { get; set; }

        public List<Field> Fields { get; set; } = new List<Field>();

        public IEnumerable<Field> SupportedFields => Fields.Where(f => f.IsSupported);
    }
}
