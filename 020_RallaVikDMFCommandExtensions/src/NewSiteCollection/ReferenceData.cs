/*
 * Supplies the fixed choice lists for creating a site collection: templates, timezones and
 * languages. Each list is built from literals as an ObservableCollection, so WPF views bound to it
 * get change notifications. Nothing is cached or shared. Every call builds fresh objects, so a
 * caller can add, remove or reorder items without affecting any other caller.
 */
using System.Collections.ObjectModel;
using RallaVik.DMF.CommandExtensions.NewSiteCollection.ViewModel;

namespace RallaVik.DMF.CommandExtensions.NewSiteCollection
{
    /// <summary>
    /// Holds no state; all data lives in the method bodies and is rebuilt on each call.
    /// </summary>
    static class ReferenceData
    {
        /// <summary>
        /// Returns a single-entry template list. A view bound to it can only offer that one choice
        /// until more entries are added here.
        /// </summary>
        internal static ObservableCollection<SiteTemplate> GetSiteTemplates()
        {
            // The identifier string is passed through unchanged as the first SiteTemplate
            // argument. A SiteCollection's SiteTemplate property is also a string, so this is the
            // kind of value it holds.
            var teamTemplate = "STS#3";
            // The third argument is an interpolated string with no placeholders, so it yields
            // exactly the same text as the second.
            return new ObservableCollection<SiteTemplate>
            {
                new SiteTemplate(teamTemplate, "SharePoint Modern Team Site", $"SharePoint Modern Team Site", true, 1),
            };
        }

        /// <summary>
        /// Returns timezone entries, each pairing an integer id with a display label that starts
        /// with its GMT offset.
        /// </summary>
        internal static ObservableCollection<Timezone> GetTimezones()
        {
            // Entries run in ascending offset order, from GMT-12:00 to GMT+13:00, and the ids
            // follow no sequence (for example 39, 16, 15, 14, 78). Any view that keeps the source
            // order shows this order, so a new entry should go next to others with the same
            // offset. Several entries share an offset, for example the GMT-08:00 entries with ids
            // 78 and 13, so the offset text alone does not identify an entry. Callers must select
            // by id, which is the value a SiteCollection stores as its uint TimezoneId.
            return new ObservableCollection<Timezone>
            {
                new Timezone(39, "(GMT-12:00) International Date Line West"),
                new Timezone(16, "(GMT-11:00) Midway Island, Samoa"),
                new Timezone(15, "(GMT-10:00) Hawaii"),
                new Timezone(14, "(GMT-09:00) Alaska"),
                new Timezone(78, "(GMT-08:00) Tijuana, Baja California"),
                new Timezone(13, "(GMT-08:00) Pacific Time (US and Canada)"),
                new Timezone(12, "(GMT-07:00) Mountain Time (US and Canada)"),
                new Timezone(38, "(GMT-07:00) Arizona"),
                new Timezone(77, "(GMT-07:00) Chihuahua, La Paz, Mazatlan"),
                new Timezone(36, "(GMT-06:00) Saskatchewan"),
                new Timezone(37, "(GMT-06:00) Guadalajara, Mexico City, Monterrey"),
                new Timezone(11, "(GMT-06:00) Central Time (US and Canada)"),
                new Timezone(55, "(GMT-06:00) Central America"),
                new Timezone(34, "(GMT-05:00) Indiana (East)"),
                new Timezone(10, "(GMT-05:00) Eastern Time (US and Canada)"),
                new Timezone(35, "(GMT-05:00) Bogota, Lima, Quito, Rio Branco"),
                new Timezone(9, "(GMT-04:00) Atlantic Time (Canada)"),
                new Timezone(33, "(GMT-04:00) Caracas, La Paz"),
                new Timezone(65, "(GMT-04:00) Santiago"),
                new Timezone(81, "(GMT-04:00) Manaus"),
                new Timezone(28, "(GMT-03:30) Newfoundland"),
                new Timezone(8, "(GMT-03:00) Brasilia"),
                new Timezone(32, "(GMT-03:00) Buenos Aires, Georgetown"),
                new Timezone(60, "(GMT-03:00) Greenland"),
                new Timezone(30, "(GMT-02:00) Mid-Atlantic"),
                new Timezone(29, "(GMT-01:00) Azores"),
                new Timezone(53, "(GMT-01:00) Cape Verde Is."),
                new Timezone(31, "(GMT) Casablanca, Monrovia, Reykjavik"),
                new Timezone(2, "(GMT) Greenwich Mean Time : Dublin, Edinburgh, Lisbon, London"),
                new Timezone(3, "(GMT+01:00) Brussels, Copenhagen, Madrid, Paris"),
                new Timezone(4, "(GMT+01:00) Amsterdam, Berlin, Bern, Rome, Stockholm, Vienna"),
                new Timezone(6, "(GMT+01:00) Belgrade, Bratislava, Budapest, Ljubljana, Prague"),
                new Timezone(57, "(GMT+01:00) Sarajevo, Skopje, Warsaw, Zagreb"),
                new Timezone(69, "(GMT+01:00) West Central Africa"),
                new Timezone(5, "(GMT+02:00) Athens, Bucharest, Istanbul"),
                new Timezone(7, "(GMT+02:00) Minsk"),
                new Timezone(27, "(GMT+02:00) Jerusalem"),
                new Timezone(49, "(GMT+02:00) Cairo"),
                new Timezone(50, "(GMT+02:00) Harare, Pretoria"),
                new Timezone(59, "(GMT+02:00) Helsinki, Kyiv, Riga, Sofia, Tallinn, Vilnius"),
                new Timezone(79, "(GMT+02:00) Amman"),
                new Timezone(80, "(GMT+02:00) Beirut"),
                new Timezone(83, "(GMT+02:00) Windhoek"),
                new Timezone(74, "(GMT+03:00) Kuwait, Riyadh"),
                new Timezone(82, "(GMT+03:00) Tbilisi"),
                new Timezone(51, "(GMT+03:00) Moscow, St. Petersburg, Volgograd"),
                new Timezone(26, "(GMT+03:00) Baghdad"),
                new Timezone(56, "(GMT+03:00) Nairobi"),
                new Timezone(25, "(GMT+03:30) Tehran"),
                new Timezone(24, "(GMT+04:00) Abu Dhabi, Muscat"),
                new Timezone(54, "(GMT+04:00) Baku"),
                new Timezone(84, "(GMT+04:00) Yerevan"),
                new Timezone(48, "(GMT+04:30) Kabul"),
                new Timezone(47, "(GMT+05:00) Islamabad, Karachi, Tashkent"),
                new Timezone(58, "(GMT+05:00) Ekaterinburg"),
                new Timezone(23, "(GMT+05:30) Chennai, Kolkata, Mumbai, New Delhi"),
                new Timezone(66, "(GMT+05:30) Sri Jayawardenepura"),
                new Timezone(62, "(GMT+05:45) Kathmandu"),
                new Timezone(71, "(GMT+06:00) Astana, Dhaka"),
                new Timezone(46, "(GMT+06:00) Almaty, Novosibirsk"),
                new Timezone(61, "(GMT+06:30) Yangon (Rangoon)"),
                new Timezone(22, "(GMT+07:00) Bangkok, Hanoi, Jakarta"),
                new Timezone(64, "(GMT+07:00) Krasnoyarsk"),
                new Timezone(45, "(GMT+08:00) Beijing, Chongqing, Hong Kong S.A.R., Urumqi"),
                new Timezone(21, "(GMT+08:00) Kuala Lumpur, Singapore"),
                new Timezone(63, "(GMT+08:00) Irkutsk, Ulaan Bataar"),
                new Timezone(73, "(GMT+08:00) Perth"),
                new Timezone(75, "(GMT+08:00) Taipei"),
                new Timezone(70, "(GMT+09:00) Yakutsk"),
                new Timezone(72, "(GMT+09:00) Seoul"),
                new Timezone(20, "(GMT+09:00) Osaka, Sapporo, Tokyo"),
                new Timezone(44, "(GMT+09:30) Darwin"),
                new Timezone(19, "(GMT+09:30) Adelaide"),
                new Timezone(18, "(GMT+10:00) Brisbane"),
                new Timezone(42, "(GMT+10:00) Hobart"),
                new Timezone(43, "(GMT+10:00) Guam, Port Moresby"),
                new Timezone(68, "(GMT+10:00) Vladivostok"),
                new Timezone(76, "(GMT+10:00) Canberra, Melbourne, Sydney"),
                new Timezone(41, "(GMT+11:00) Magadan, Solomon Is., New Caledonia"),
                new Timezone(17, "(GMT+12:00) Auckland, Wellington"),
                new Timezone(40, "(GMT+12:00) Fiji Is., Kamchatka, Marshall Is."),
                new Timezone(67, "(GMT+13:00) Nuku'alofa")
            };

        }

        /// <summary>
        /// Returns language entries, each pairing an integer id with an English display name.
        /// </summary>
        internal static ObservableCollection<Language> GetLanguages()
        {
            // Entries are sorted alphabetically by display name, not by id; English (1033) sits
            // between Dutch and Estonian. Variants of one language are listed as separate entries
            // with distinct ids, such as the two Portuguese entries (1046, 2070) and the three
            // Serbian entries (10266, 2074, 9242). A new entry should be placed alphabetically to
            // keep that order.
            return new ObservableCollection<Language>
            {
                new Language(1025, "Arabic"),
                new Language(1068, "Azerbaijani"),
                new Language(1069, "Basque"),
                new Language(5146, "Bosnian (Latin)"),
                new Language(1026, "Bulgarian"),
                new Language(1027, "Catalan"),
                new Language(2052, "Chinese (Simplified)"),
                new Language(1028, "Chinese (Traditional)"),
                new Language(1050, "Croatian"),
                new Language(1029, "Czech"),
                new Language(1030, "Danish"),
                new Language(1164, "Dari"),
                new Language(1043, "Dutch"),
                new Language(1033, "English"),
                new Language(1061, "Estonian"),
                new Language(1035, "Finnish"),
                new Language(1036, "French"),
                new Language(1110, "Galician"),
                new Language(1031, "German"),
                new Language(1032, "Greek"),
                new Language(1037, "Hebrew"),
                new Language(1081, "Hindi"),
                new Language(1038, "Hungarian"),
                new Language(1057, "Indonesian"),
                new Language(2108, "Irish"),
                new Language(1040, "Italian"),
                new Language(1041, "Japanese"),
                new Language(1087, "Kazakh"),
                new Language(1042, "Korean"),
                new Language(1062, "Latvian"),
                new Language(1063, "Lithuanian"),
                new Language(1071, "Macedonian"),
                new Language(1086, "Malay"),
                new Language(1044, "Norwegian (Bokmål)"),
                new Language(1045, "Polish"),
                new Language(1046, "Portuguese (Brazil)"),
                new Language(2070, "Portuguese (Portugal)"),
                new Language(1048, "Romanian"),
                new Language(1049, "Russian"),
                new Language(10266, "Serbian (Cyrillic, Serbia)"),
                new Language(2074, "Serbian (Latin)"),
                new Language(9242, "Serbian (Latin, Serbia)"),
                new Language(1051, "Slovak"),
                new Language(1060, "Slovenian"),
                new Language(3082, "Spanish"),
                new Language(1053, "Swedish"),
                new Language(1054, "Thai"),
                new Language(1055, "Turkish"),
                new Language(1058, "Ukrainian"),
                new Language(1066, "Vietnamese"),
                new Language(1106, "Welsh")
            };
        }
    }
}
