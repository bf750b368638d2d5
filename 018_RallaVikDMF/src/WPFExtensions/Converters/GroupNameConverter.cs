using System;
using System.Collections.Generic;
using System.Globalization;
using System.Windows.Data;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.Types;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// Makes the group header of a file list row for one level of a grouped view: from the row's
    /// fields it takes the group column's value as GroupByItem shows it.
    /// </summary>
    public class GroupNameConverter : OneWayConverter
    {
        private readonly miveRenField _field;
        private readonly int _webLcid;
        private readonly int _level;
        private readonly int _numberOfLevels;

        public GroupNameConverter(miveRenField field, int webLcid, int level, int numberOfLevels)
        {
            _field = field;
            _webLcid = webLcid;
            _level = level;
            _numberOfLevels = numberOfLevels;
        }

        public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            string raw = null;
            if (value is IDictionary<string, FileItemField> fields && fields.TryGetValue(_field.InternalName, out var field))
            {
                raw = field?.Value;
            }

            return new GroupByHeaderInfo
            {
                Name = GroupByItem.GetMatchValue(_field, _webLcid, raw) ?? string.Empty,
                IsParent = _level < _numberOfLevels,
                NumberOfFieldLevels = _numberOfLevels,
            };
        }
    }

    /// <summary>
    /// Groups file list rows by a property through a GroupNameConverter; headers with the same text
    /// are one group.
    /// </summary>
    public class GroupedPropertyGroupDescription : PropertyGroupDescription
    {
        public GroupedPropertyGroupDescription(string propertyName, IValueConverter converter, bool expanded, Server server)
            : base(propertyName, converter)
        {
            IsExpanded = expanded;
            Server = server;
        }

        /// <summary>Whether the groups start expanded.</summary>
        public bool IsExpanded { get; }

        public Server Server { get; }

        public override bool NamesMatch(object groupName, object itemName) =>
            string.Equals(groupName?.ToString(), itemName?.ToString(), StringComparison.Ordinal);
    }
}
