/*
 * Translates SaveAttachmentsOption values to integer positions and back for a WPF binding, with
 * both directions reading one static table. Input that isn't the expected type or isn't in the
 * table falls back to index 0 or a default option.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Data;
using RallaVik.DMF.ServiceTypes;

namespace RallaVik.DMF.WPFExtensions
{
    internal class SaveAttachmentsOptionToVisualIndexConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return (value is SaveAttachmentsOption option) ? ToIndex(option) : 0;
        }

        public static int ToIndex(SaveAttachmentsOption option)
        {
            // An option missing from the table maps to 0, the same position as Ask.
            return _map.TryGetValue(option, out int index) ? index : 0;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // A non-int value, such as null, yields Ask.
            return (value is int index) ? ToOption(index) : SaveAttachmentsOption.Ask;
        }

        public static SaveAttachmentsOption ToOption(int index)
        {
            // An unmapped index, for example 7, matches no pair, so FirstOrDefault returns the
            // default pair and its Key is default(SaveAttachmentsOption).
            return _map.FirstOrDefault(kv => kv.Value == index).Key;
        }

        /// <summary>
        /// Indexes must stay unique, because ToOption returns the first key whose value matches.
        /// </summary>
        private static readonly Dictionary<SaveAttachmentsOption, int> _map = new Dictionary<SaveAttachmentsOption, int>
        {
            { SaveAttachmentsOption.Ask,       0 },
            { SaveAttachmentsOption.Auto,      1 },
            { SaveAttachmentsOption.AskForce,  2 },
            { SaveAttachmentsOption.AutoForce, 3 },
            { SaveAttachmentsOption.Never,     4 },
        };
    }
}
