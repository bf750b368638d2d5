Imports System.Runtime.InteropServices

Namespace Outlook
    ''' <summary>
    ''' The structured-storage declarations DragDropProcess uses to read dropped Outlook items: the
    ''' OLE IStorage, IStream and ILockBytes interfaces (members in vtable order), STATSTG, the STGM
    ''' flags, and the ole32 / kernel32 functions that put a docfile on an HGLOBAL.
    ''' </summary>
    Friend NotInheritable Class NativeMethods

        Private Sub New()
        End Sub

        <Flags>
        Friend Enum STGM As UInteger
            STGM_DIRECT = &H0UI
            STGM_READWRITE = &H2UI
            STGM_SHARE_EXCLUSIVE = &H10UI
            STGM_CREATE = &H1000UI
        End Enum

        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
        Friend Structure STATSTG
            <MarshalAs(UnmanagedType.LPWStr)> Public pwcsName As String
            Public type As Integer
            Public cbSize As Long
            Public mtime As ComTypes.FILETIME
            Public ctime As ComTypes.FILETIME
            Public atime As ComTypes.FILETIME
            Public grfMode As Integer
            Public grfLocksSupported As Integer
            Public clsid As Guid
            Public grfStateBits As Integer
            Public reserved As Integer
        End Structure

        <ComImport, Guid("0000000C-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
        Friend Interface IStream
            Sub Read(pv As IntPtr, cb As Integer, Optional pcbRead As IntPtr = Nothing)
            Sub Write(pv As IntPtr, cb As Integer, pcbWritten As IntPtr)
            Sub Seek(dlibMove As Long, dwOrigin As Integer, plibNewPosition As IntPtr)
            Sub SetSize(libNewSize As Long)
            Sub CopyTo(pstm As IStream, cb As Long, pcbRead As IntPtr, pcbWritten As IntPtr)
            Sub Commit(grfCommitFlags As Integer)
            Sub Revert()
            Sub LockRegion(libOffset As Long, cb As Long, dwLockType As Integer)
            Sub UnlockRegion(libOffset As Long, cb As Long, dwLockType As Integer)
            Sub Stat(ByRef pstatstg As STATSTG, grfStatFlag As Integer)
            Sub Clone(ByRef ppstm As IStream)
        End Interface

        <ComImport, Guid("0000000B-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
        Friend Interface IStorage
            Function CreateStream(<MarshalAs(UnmanagedType.LPWStr)> pwcsName As String, grfMode As UInteger, reserved1 As UInteger, reserved2 As UInteger) As IStream
            Function OpenStream(<MarshalAs(UnmanagedType.LPWStr)> pwcsName As String, reserved1 As IntPtr, grfMode As UInteger, reserved2 As UInteger) As IStream
            Function CreateStorage(<MarshalAs(UnmanagedType.LPWStr)> pwcsName As String, grfMode As UInteger, reserved1 As UInteger, reserved2 As UInteger) As IStorage
            Function OpenStorage(<MarshalAs(UnmanagedType.LPWStr)> pwcsName As String, pstgPriority As IStorage, grfMode As UInteger, snbExclude As IntPtr, reserved As UInteger) As IStorage
            Sub CopyTo(ciidExclude As Integer, <MarshalAs(UnmanagedType.LPArray)> rgiidExclude As Guid(), snbExclude As IntPtr, pstgDest As IStorage)
            Sub MoveElementTo(<MarshalAs(UnmanagedType.LPWStr)> pwcsName As String, pstgDest As IStorage, <MarshalAs(UnmanagedType.LPWStr)> pwcsNewName As String, grfFlags As UInteger)
            Sub Commit(grfCommitFlags As Integer)
            Sub Revert()
            Sub EnumElements(reserved1 As UInteger, reserved2 As IntPtr, reserved3 As UInteger, ByRef ppenum As Object)
            Sub DestroyElement(<MarshalAs(UnmanagedType.LPWStr)> pwcsName As String)
            Sub RenameElement(<MarshalAs(UnmanagedType.LPWStr)> pwcsOldName As String, <MarshalAs(UnmanagedType.LPWStr)> pwcsNewName As String)
            Sub SetElementTimes(<MarshalAs(UnmanagedType.LPWStr)> pwcsName As String, pctime As ComTypes.FILETIME, patime As ComTypes.FILETIME, pmtime As ComTypes.FILETIME)
            Sub SetClass(ByRef clsid As Guid)
            Sub SetStateBits(grfStateBits As UInteger, grfMask As UInteger)
            Sub Stat(ByRef pstatstg As STATSTG, grfStatFlag As Integer)
        End Interface

        <ComImport, Guid("0000000A-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
        Friend Interface ILockBytes
            Sub ReadAt(ulOffset As Long, pv As IntPtr, cb As Integer, pcbRead As IntPtr)
            Sub WriteAt(ulOffset As Long, pv As IntPtr, cb As Integer, pcbWritten As IntPtr)
            Sub Flush()
            Sub SetSize(cb As Long)
            Sub LockRegion(libOffset As Long, cb As Long, dwLockType As Integer)
            Sub UnlockRegion(libOffset As Long, cb As Long, dwLockType As Integer)
            Sub Stat(ByRef pstatstg As STATSTG, grfStatFlag As Integer)
        End Interface

        <DllImport("kernel32.dll", SetLastError:=True)>
        Friend Shared Function GlobalLock(hMem As HandleRef) As IntPtr
        End Function

        <DllImport("kernel32.dll", SetLastError:=True)>
        Friend Shared Function GlobalUnlock(hMem As HandleRef) As Boolean
        End Function

        <DllImport("ole32.dll", PreserveSig:=False)>
        Friend Shared Function CreateILockBytesOnHGlobal(hGlobal As IntPtr, fDeleteOnRelease As Boolean) As ILockBytes
        End Function

        <DllImport("ole32.dll", PreserveSig:=False)>
        Friend Shared Function StgCreateDocfileOnILockBytes(plkbyt As ILockBytes, grfMode As UInteger, reserved As UInteger) As IStorage
        End Function

        <DllImport("ole32.dll", PreserveSig:=False)>
        Friend Shared Function GetHGlobalFromILockBytes(pLkbyt As ILockBytes) As IntPtr
        End Function

    End Class
End Namespace
