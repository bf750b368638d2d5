/*
 * Holds one favorite entry, which can nest child entries in Items to form a tree; DateAdded
 * defaults to the UTC time the object is created, and Data holds free-form extra values.
 */
namespace RallaVik.DMF.LocalService.Sync
{
    using System;
    using System.Collections.Generic;
    using ServiceTypes;

    public class FavoriteItem
    {
        public Guid Id { get; set; }

        public FavoriteItemType ItemType { get; set; }

        public string Title { get; set; }
        public string Path { get; set; }

        public FavoriteType? Type { get; set; }

        public DateTime DateAdded { get; set; } = DateTime.UtcNow;

        public List<FavoriteItem> Items { get; set; } = new List<FavoriteItem>();

        public IDictionary<string, object> Data { get; set; } = new Dictionary<string, object>();
    }
}
