/*
 * Keeps field definitions in insertion order behind the standard collection operations. It adds
 * two linear lookups: one by display name and one by the "ows_"-prefixed internal name.
 */
using System.Collections;
using System.Collections.Generic;
using RallaVik.DMF.Extensibility;

namespace RallaVik.SharePoint.Types
{
    public class miveRenFieldCollection : ICollection<miveRenField>, ISPFieldCollection
    {
        private readonly List<miveRenField> fields = new List<miveRenField>();

        #region ISPFieldCollection Implementation
        public miveRenFieldCollection()
        {
        }

        /// <summary>
        /// Exact, case-sensitive comparison. The first match wins, and null is returned when
        /// nothing matches.
        /// </summary>
        public miveRenField GetFieldByDisplayName(string name)
        {
            foreach (miveRenField f in fields)
            {
                if (f.DisplayName == name)
                    return f;
            }
            return null;
        }

        /// <summary>
        /// The caller passes the prefixed form. For example, a field whose Name is "Title" is found
        /// with "ows_Title".
        /// </summary>
        public miveRenField GetFieldByInternalName(string name)
        {
            foreach (miveRenField f in fields)
            {
                if ("ows_" + f.Name == name)
                    return f;
            }
            return null;
        }
        #endregion

        #region ICollection Implementation

        public void Add(miveRenField item)
        {
            fields.Add(item);
        }

        /// <summary>
        /// Items are appended in order with no duplicate check. A null list throws.
        /// </summary>
        public void AddRange(List<miveRenField> items)
        {
            foreach(var item in items)
                fields.Add(item);
        }

        public void Clear()
        {
            fields.Clear();
        }

        public bool Contains(miveRenField item)
        {
            return fields.Contains(item);
        }

        public void CopyTo(miveRenField[] array, int arrayIndex)
        {
            fields.CopyTo(array, arrayIndex);
        }

        public int Count
        {
            get { return fields.Count; }
        }

        /// <summary>
        /// Always writable, so callers may add and remove items freely.
        /// </summary>
        public bool IsReadOnly
        {
            get { return false; }
        }

        public bool Remove(miveRenField item)
        {
            return fields.Remove(item);
        }

        public IEnumerator<miveRenField> GetEnumerator()
        {
            return fields.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return fields.GetEnumerator();
        }
        #endregion
    }
}
