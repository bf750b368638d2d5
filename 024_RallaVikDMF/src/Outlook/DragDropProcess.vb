Imports System.IO
Imports System.Windows.Forms
Imports System.Windows
Imports RallaVik.DMF.WPFExtensions
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices

Namespace Outlook

    ''' <summary>
    ''' Used to process drops from Outlook.
    ''' </summary>
    Public Class DragDropProcess : Implements IDropTargetControl
        Private mfrmMain As Form
        Private mobjCaller As Object
        Public Event DroppedByteArrayAvailable As DroppedByteArrayAvailableHandler
        Public Event DroppedByteArrayListAvailable As DroppedByteArrayListAvailableHandler
        Public Event DroppedFormData As DroppedFormDataHandler
        Public Event DraggedOver As DraggedOverHandler
        Private registeredForDragDrop As Boolean
        Public Sub New()

            registeredForDragDrop = False
        End Sub
        ''' <summary>
        ''' Each handler wraps a listener's exception in a new one that names the drop kind, with
        ''' the original kept as InnerException.
        ''' </summary>
        Private Sub dt_DraggedOver(ByVal sender As Object)

            Try
                RaiseEvent DraggedOver(Me)
            Catch ex As Exception
                Console.WriteLine(ex)
                Throw New System.Exception("Unable to handle the Dragged Over event.", ex)
            End Try
        End Sub

        Private Sub dt_DataDropped(ByVal sender As Object, data As System.Windows.DataObject, KeyState As Integer)

            Try
                RaiseEvent DroppedFormData(Me, data, KeyState)
            Catch ex As Exception
                Console.WriteLine(ex)
                Throw New System.Exception("Unable to handle the Stream Dropped event.", ex)
            End Try
        End Sub

        Private Sub dt_StreamListDropped(sender As Object, filenames As System.Collections.Generic.List(Of String), fileContentList As System.Collections.Generic.List(Of Byte()))

            Try
                RaiseEvent DroppedByteArrayListAvailable(Me, filenames, fileContentList)
            Catch ex As Exception
                Console.WriteLine(ex)
                Throw New System.Exception("Unable to handle the Stream Dropped event.", ex)
            End Try
        End Sub

        Private Sub dt_StreamDropped(sender As Object, filename As String, stream As NativeMethods.IStream)
            Try
                ' Stat the stream to get its size, then
                ' create a buffer that size, read the stream
                ' data into the buffer, and invoke the
                ' callback to tell the program we have
                ' some data.
                Dim iStreamInfo As New NativeMethods.STATSTG
                ' cbSize gives the byte count used for the buffer, the read and the copy below.
                stream.Stat(iStreamInfo, 0)

                ' A size above Integer.MaxValue makes CInt throw OverflowException, which ends up
                ' in the catch below.
                Dim byteArrayData(CInt(iStreamInfo.cbSize) - 1) As Byte
                Dim ptrDataHandle As IntPtr = Marshal.AllocHGlobal(CInt(iStreamInfo.cbSize))
                Try
                    'Lock the handle and put a pointer to the first byte in the string.

                    NativeMethods.GlobalLock(New Runtime.InteropServices.HandleRef(Me, ptrDataHandle))
                    'Retrieve data returns the bytes read from the stream.
                    stream.Read(ptrDataHandle, CInt(iStreamInfo.cbSize))

                    ' Copy the memory block to a byte array for the listeners.
                    ' Listeners get only this managed copy, because the unmanaged block is freed right
                    ' after.
                    Marshal.Copy(ptrDataHandle, byteArrayData, 0, CInt(iStreamInfo.cbSize))

                Finally
                    NativeMethods.GlobalUnlock(New Runtime.InteropServices.HandleRef(Me, ptrDataHandle))
                    Marshal.FreeHGlobal(ptrDataHandle)
                End Try
                ' Raised after the unmanaged memory is freed, so no listener can touch that
                ' memory.
                RaiseEvent DroppedByteArrayAvailable(Me, filename, byteArrayData)

            Catch ex As Exception
                Console.WriteLine(ex)
                Throw New System.Exception("Unable to handle the Stream Dropped event.", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Copying into a docfile on an in-memory ILockBytes turns the whole compound file into one
        ''' contiguous HGLOBAL block that can be read as bytes.
        ''' </summary>
        Private Sub dt_StorageDropped(ByVal sender As System.Object, ByVal filename As System.String, ByVal storage As NativeMethods.IStorage)

            ' This drop contains a real file defined using an IStorage interface. Need to convert into a stream and then
            ' download via the stream interface.
            If TypeOf (storage) Is NativeMethods.IStorage Then
                Try
                    Dim grfmode As UInt32 = CUInt(NativeMethods.STGM.STGM_DIRECT) _
                       Or CUInt(NativeMethods.STGM.STGM_READWRITE) _
                       Or CUInt(NativeMethods.STGM.STGM_CREATE) _
                       Or CUInt(NativeMethods.STGM.STGM_SHARE_EXCLUSIVE)

                    ' Passing True means the HGLOBAL is freed when iLockBytes is released.
                    Dim iLockBytes As NativeMethods.ILockBytes = NativeMethods.CreateILockBytesOnHGlobal(IntPtr.Zero, True)


                    Dim iInternalStorage As NativeMethods.IStorage = NativeMethods.StgCreateDocfileOnILockBytes(iLockBytes, grfmode, 0)

                    Try
                        ' The copy has to be flushed and committed before Stat, or the size and the
                        ' block would not reflect it.
                        storage.CopyTo(0, Nothing, IntPtr.Zero, iInternalStorage)

                        iLockBytes.Flush()
                        iInternalStorage.Commit(0)


                        Dim statDestStream As New NativeMethods.STATSTG
                        ' Flag 1 (STATFLAG_NONAME) asks for the size only, so no name string is
                        ' allocated.
                        iLockBytes.Stat(statDestStream, 1)

                        ' This block belongs to iLockBytes and is freed with it on release, after the
                        ' unlock below.
                        Dim ptrDataHandle As IntPtr = NativeMethods.GetHGlobalFromILockBytes(iLockBytes)

                        Dim hDataHandle As New Runtime.InteropServices.HandleRef(Me, ptrDataHandle)
                        Dim pointerDataBuffer As IntPtr = NativeMethods.GlobalLock(hDataHandle)

                        Try
                            ' create a bytearray to hold the result
                            Dim byteArrayData(CInt(statDestStream.cbSize) - 1) As Byte

                            ' copy from the unmanaged block to the managed block
                            Marshal.Copy(pointerDataBuffer, byteArrayData, 0, CInt(statDestStream.cbSize))

                            ' if there is an attachment listening for events, raise them!
                            RaiseEvent DroppedByteArrayAvailable(Me, filename, byteArrayData)

                        Finally
                            ' Release the handle to allow garbage collection to take place
                            NativeMethods.GlobalUnlock(hDataHandle)
                        End Try

                    Finally
                        ' Allow the IStorage interface to garbage collect
                        Marshal.ReleaseComObject(iInternalStorage)
                        ' Released last, because its HGLOBAL backs the storage released just above.
                        Marshal.ReleaseComObject(iLockBytes)
                    End Try

                Catch ex As Exception
                    Console.WriteLine(ex)
                    Throw New System.Exception("Unable to handle the Storage Dropped event.", ex)
                End Try
            End If
        End Sub
        Private Sub Activate() Implements IDropTargetControl.Activate
            Try

                If mfrmMain IsNot Nothing Then

                    mfrmMain.Activate()
                End If
            Catch ex As Exception
            End Try
        End Sub

        Private Sub DragDrop() Implements IDropTargetControl.DragDrop
        End Sub

        Private Sub DragEnter(filename As String) Implements IDropTargetControl.DragEnter

        End Sub

        Private Sub DragLeave() Implements IDropTargetControl.DragLeave
        End Sub

        Private Sub dt_FilenameDropped(ByVal sender As Object, ByVal filename As String)
            Try
                Using fstream As FileStream = File.OpenRead(filename)


                    Dim lLength As Long 'length of file
                    lLength = fstream.Length

                    ' create a byte array
                    Dim arrBytes(CInt(lLength) - 1) As Byte

                    fstream.Read(arrBytes, 0, lLength)

                    ' if there is an attachment listening for events, raise them!
                    Dim fname As String = Path.GetFileName(filename)

                    ' Listeners get only the file name, without its folder.
                    RaiseEvent DroppedByteArrayAvailable(Me, fname, arrBytes)
                End Using

            Catch ex As Exception
                Throw New System.Exception("Unable to handle the Filename Dropped event.", ex)
            End Try
        End Sub


    End Class

End Namespace
