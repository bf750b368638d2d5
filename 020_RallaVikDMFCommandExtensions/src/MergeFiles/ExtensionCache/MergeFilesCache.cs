/*
 * Persists the merge file list as a binary-serialized List<LocalFile> in a single file under the
 * temp directory's Cache folder. Loading and saving both run on the thread pool and swallow every
 * exception after logging it, so callers get an empty list on any read failure and no signal at
 * all on a write failure. Both directions attach MergeFilesDataBinder, which lets the formatter
 * resolve only the list type and LocalFile itself.
 */
using RallaVik.DMF.CommandExtensions.MergeFiles.Internal;
using RallaVik.DMF.CommandExtensions.MergeFiles.Model;
using RallaVik.DMF.Interop;
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.Threading.Tasks;

namespace RallaVik.DMF.CommandExtensions.MergeFiles.ExtensionCache
{
    internal static class MergeFilesCache
    {

        /// <summary>
        /// Sits inside FilePaths.TempDirectory, so deleting that directory recursively also removes
        /// this cache.
        /// </summary>
        private static readonly string s_cacheDirectory = Path.Combine(FilePaths.TempDirectory, "Cache");
        
        private static readonly string s_cacheFilePath = Path.Combine(s_cacheDirectory, "FilesSortOrderCache.bin");

                
        internal static async Task<List<LocalFile>> GetLocalFilesAsync()
        {
            return await Task.Run(() =>
            {
                try
                {
                    // A missing file is the normal first-run state and yields an empty list rather
                    // than an error.
                    if (!File.Exists(s_cacheFilePath))
                        return new List<LocalFile>();

                    using (var fileStream = new FileStream(s_cacheFilePath, FileMode.Open))
                    {
                        IFormatter formatter = new BinaryFormatter {Binder = new MergeFilesDataBinder()};

                        // The cast assumes the stored root object is the list; any other root
                        // throws InvalidCastException and ends in the catch below with an empty
                        // list.
                        return (List<LocalFile>) formatter.Deserialize(fileStream);
                    }
                }
                catch (Exception e)
                {
                    Logging.LogError(
                        $"Failed to deserialize local files collection: {e}");

                    return new List<LocalFile>();
                }
            });
        }

        internal static async Task SaveLocalFilesAsync(List<LocalFile> localFiles)
        {
            await Task.Run(() =>
            {
                try
                {
                    //Ensure Directory is created ready for file save
                    if (!Directory.Exists(s_cacheDirectory))
                    {
                        Directory.CreateDirectory(s_cacheDirectory);
                    }

                    using (var fileStream = new FileStream(s_cacheFilePath, FileMode.OpenOrCreate))
                    {
                        IFormatter formatter = new BinaryFormatter {Binder = new MergeFilesDataBinder()};

                        formatter.Serialize(fileStream, localFiles);
                    }
                }
                catch (Exception e)
                {
                    Logging.LogError(
                        $"Failed to serialize local files collection: {e}");
                }
            });
        }

    }
    
    internal sealed class MergeFilesDataBinder : SerializationBinder
    {
        /// <summary>
        /// Checks each type name the formatter meets against exactly two allowed types.
        /// Type.GetType with throwOnError true throws for a name it cannot resolve, and a resolved
        /// type outside the list is rejected, so either way deserialization stops with an exception
        /// that GetLocalFilesAsync logs.
        /// </summary>
        public override Type BindToType(string assemblyName, string typeName)
        {
            string localFileListTypeName = typeof(List<LocalFile>).AssemblyQualifiedName;
            string localFileTypeName = typeof(LocalFile).AssemblyQualifiedName;

            if (localFileListTypeName == null || localFileTypeName == null)
            {
                throw new SerializationException(
                    $"Type List or LocalFile cannot be resolved.");
            }

            List<Type> allowedTypes = new List<Type>();

            allowedTypes.Add(Type.GetType(localFileListTypeName, true));
            allowedTypes.Add(Type.GetType(localFileTypeName, true));
            
            Type type = Type.GetType(typeName, true);

            if (allowedTypes.Contains(type))
            {
                return type;
            }
            
            throw new SerializationException($"Type '{typeName}' is not allowed.");
        }
    }
}
