// Stand-in for System.Windows.ResourceDictionary (PresentationFramework, absent in Mono): type of the translation fields of
// DMFApplication (_strings) and DMFUtilities.DMFLanguageCentre (s_translations), and of Application.Resources; holds the
// _DMF_* strings that DMFApplication reads from DMFStrings.xaml under Mono. Only the members those paths call; see the .csproj.
using System.Collections;
using System.Collections.ObjectModel;

namespace System.Windows
{
    public class ResourceDictionary
    {
        private readonly Hashtable _entries = new Hashtable();

        public Collection<ResourceDictionary> MergedDictionaries { get; } = new Collection<ResourceDictionary>();

        /// <summary>This dictionary's entry, else the merged dictionaries' (the last added first); null when none holds the key.</summary>
        public object this[object key]
        {
            get
            {
                if (_entries.ContainsKey(key))
                {
                    return _entries[key];
                }

                for (var i = MergedDictionaries.Count - 1; i >= 0; i--)
                {
                    if (MergedDictionaries[i].Contains(key))
                    {
                        return MergedDictionaries[i][key];
                    }
                }

                return null;
            }
            set => _entries[key] = value;
        }

        public bool Contains(object key)
        {
            if (_entries.ContainsKey(key))
            {
                return true;
            }

            foreach (var merged in MergedDictionaries)
            {
                if (merged.Contains(key))
                {
                    return true;
                }
            }

            return false;
        }
    }
}
