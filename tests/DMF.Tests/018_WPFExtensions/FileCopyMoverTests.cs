using System;
using System.IO;
using RallaVik.DMF.FileOperations;
using Xunit;

namespace DMF.Tests
{
    /// <summary>
    /// The mode a paste in the file list takes from the clipboard: the "Preferred DropEffect" Copy and Cut put there
    /// (FileList's PutSelectionOnClipboard: the drop effect's four bytes, copy 1, move 2; the shell's copy adds link, 4).
    /// </summary>
    public class FileCopyMoverTests
    {
        private static MemoryStream DropEffect(int effect) => new MemoryStream(BitConverter.GetBytes(effect));

        [Fact]
        public void APasteMovesAfterCutAndCopiesAfterCopy()
        {
            Assert.Equal(FileCopyMover.MoveModeEnum.move, FileCopyMover.GetMoveMode(DropEffect(2)));
            Assert.Equal(FileCopyMover.MoveModeEnum.copy, FileCopyMover.GetMoveMode(DropEffect(1)));
            Assert.Equal(FileCopyMover.MoveModeEnum.copy, FileCopyMover.GetMoveMode(DropEffect(5)));
            Assert.Null(FileCopyMover.GetMoveMode(null)); // a drag without one: the Ctrl key decides
        }
    }
}
