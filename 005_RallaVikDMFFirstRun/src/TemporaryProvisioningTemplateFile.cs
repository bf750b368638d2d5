/*
 * Writes template bytes to a new temp file on construction and deletes that file on Dispose. This
 * lets callers hand a real path to APIs that load templates from disk.
 */
using System;
using System.IO;

namespace RallaVik.DMF.FirstRun
{
    public class TemporaryProvisioningTemplateFile : IDisposable
    {
        public string Path { get; }

        public TemporaryProvisioningTemplateFile(byte[] templateData)
        {
            Path = System.IO.Path.GetTempFileName();
            File.WriteAllBytes(Path, templateData);
        }

        #region IDisposable Implementation

        private bool _disposed;

        /// <summary>
        /// The file is deleted once, and only on the disposing path. A failed delete is ignored, so
        /// a locked file does not make Dispose throw.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                if (disposing)
                {
                    try
                    {
                        if (File.Exists(Path))
                        {
                            File.Delete(Path);
                        }
                    }
                    catch
                    {
                        // Nothing needed
                    }
                }
                _disposed = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
        }

        #endregion
    }
}
