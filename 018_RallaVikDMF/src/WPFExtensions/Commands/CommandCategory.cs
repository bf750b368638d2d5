/*
 * Names the UI area a command belongs to, as a data contract enum. TreeView has the same
 * underlying value as Tree but no EnumMember attribute.
 */
using System.Runtime.Serialization;

namespace RallaVik.DMF.WPFExtensions.Commands
{
    [DataContract]
    public enum CommandCategory
    {
        [EnumMember]
        Backstage,
        [EnumMember]
        Form,
        [EnumMember]
        InfoBar,
        [EnumMember]
        Item,
        [EnumMember]
        ListData,
        [EnumMember]
        Application,
        [EnumMember]
        Ribbon,
        [EnumMember]
        SearchPanel,
        [EnumMember]
        Tree,
        /// <summary>The Outlook add-in's (024) name of Tree.</summary>
        TreeView = Tree
    }
}
