/*
 * Defines the data every navigation tree node exposes: identity, name, path and URLs, and its
 * selection, expansion and filter state. It also gives effective SharePoint base permissions and
 * limited access, and whether the node has children or new content. Update is the node's single
 * method.
 */
using System;

using RallaVik.DMF.Extensibility;
using System.Windows;
using RallaVik.SharePoint.WebServices;
using RallaVik.SharePoint.Types;
using RallaVik.DMF.SharePointArtifacts;

namespace RallaVik.DMF.WPFExtensions.Models
{
    public interface ITreeItemModel
    {

        bool CanNavigate { get; set; }
        string Description { get; set; }
        SPBasePermissions EffectiveBasePermissions { get; }
        bool HasChildren { get; }
        bool HasNewContent { get; set; }
        Guid ID { get; set; }
        bool IsExpanded { get; set; }
        bool IsFiltered { get; }
        bool IsPushFavourite { get; set; }
        bool IsSelected { get; set; }
        DateTime LastAccessed { get; set; }
        bool LimitedAccess { get; }
        string Name { get; set; }
        string Path { get; set; }
        string WebUrl { get; set; }
        string WebAppUrl { get; set; }
        void Update();
    }
}
