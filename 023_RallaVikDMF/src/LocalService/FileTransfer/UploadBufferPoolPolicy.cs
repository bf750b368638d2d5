/*
 * Pool policy for upload buffers: Create allocates a new array of UploadBlockSize bytes (10 MiB),
 * and Return accepts every array back for reuse without clearing it.
 */
using Microsoft.Extensions.ObjectPool;

namespace RallaVik.DMF.LocalService.FileTransfer
{
    public class UploadBufferPoolPolicy : PooledObjectPolicy<byte[]>
    {
        public static int UploadBlockSize { get; } = 10485760;

        public override byte[] Create()
        {
            return new byte[UploadBlockSize];
        }

        public override bool Return(byte[] obj)
        {
            return true;
        }
    }
}
