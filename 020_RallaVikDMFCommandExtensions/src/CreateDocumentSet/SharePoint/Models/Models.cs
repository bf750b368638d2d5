/*
 * Plain property-bag classes describing a list, its content types, its root folder and a list
 * item. A folder reaches its owning list through ListItemAllFields.ParentList, and that list leads
 * back to its RootFolder, so these objects can nest in a cycle.
 */
using RallaVik.DMF.CommandExtensions.Models;
using System.Collections.Generic;

namespace RallaVik.DMF.CommandExtensions.CreateDocumentSet.SharePoint.Models
{
   public class ContentType
   {
      public string Name { get; set; }
      public string StringId { get; set; }
   }

   public class ContentTypeOrderItem
   {
      public string StringValue { get; set; }
   }

   public class Folder
   {
      /// <summary>
      /// Each entry's StringValue holds one content type identifier, kept in the order the folder
      /// lists them.
      /// </summary>
      public Results<ContentTypeOrderItem> ContentTypeOrder { get; set; }
      public ListItem ListItemAllFields { get; set; }
   }

   public class List
   {
      public string Title { get; set; }
      public Results<ContentType> ContentTypes { get; set; }
      public Folder RootFolder { get; set; }
   }

   public class ListItem
   {
      public List ParentList { get; set; }
   }
}
