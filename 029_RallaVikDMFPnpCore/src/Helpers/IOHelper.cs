/*
 * File-system utilities for writing XML output, preparing output folders and extracting zip
 * archives; each method acts directly on the paths it is given and keeps no state.
 */
using System.IO;
using System.IO.Compression;
using System.Xml;

namespace RallaVik.DMF.PnpCore.Helpers
{
  internal static class IOHelper
  {
    /// <summary>
    /// Parses the string first, so malformed XML throws before any file is written. It then saves
    /// to outputDirectory/name.xml, replacing an existing file, and returns that path.
    /// </summary>
    public static string WriteToXmlFile(string xml, string outputDirectory, string fileName_MinusExtension)
    {
      XmlDocument xmlDoc = new XmlDocument();
      xmlDoc.LoadXml(xml);
      var path = Path.Combine(
          outputDirectory,
          fileName_MinusExtension + ".xml"
      );
      xmlDoc.Save(path);

      return path;
    }

    /// <summary>
    /// Afterwards folderPath exists and holds no top-level files: a missing folder is created, and
    /// an existing one has its files deleted.
    /// </summary>
    public static void CleanDirectory(string folderPath)
    {
      if (!Directory.Exists(folderPath))
      {
        Directory.CreateDirectory(folderPath);
      }
      else
      {
        ClearDirectory(folderPath);
      }
    }

    /// <summary>
    /// Creates a folder at the given path if it doesn't already exist
    /// </summary>
    /// <param name="folderPath"></param>
    public static void EnsureDirectoryExists(string folderPath)
    {
      if (!Directory.Exists(folderPath))
      {
        Directory.CreateDirectory(folderPath);
      }
    }

    public static void ClearDirectory(string folderPath)
    {
      DirectoryInfo directoryInfo = new DirectoryInfo(folderPath);

      // GetFiles is not recursive, so files inside subfolders and the subfolders themselves are
      // left in place.
      foreach (FileInfo fileInfo in directoryInfo.GetFiles("*.*"))
      {
        fileInfo.Delete();
      }
    }

    public static void UnzipFile(string sourceFilePath, string destinationFolderPath)
    {
      ZipFile.ExtractToDirectory(sourceFilePath, destinationFolderPath);
    }
  }
}
