#Region "DROP SUPPORT CLASSES"

' *******************************************************************************
' drop support classes
' *******************************************************************************
Class clsDragDropUtilities

    ''' <summary>
    ''' The constructor is private because only shared members are used.
    ''' </summary>
    Private Sub New()
    End Sub

    ' References to methods in SHELL32.DLL
    <System.Runtime.InteropServices.DllImport("shell32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Auto)>
    Public Shared Function ILCreateFromPath(ByVal pwszPath As String) As IntPtr
    End Function

    ''' <summary>
    ''' Releases a PIDL allocated by ILCreateFromPath; it is called after each PIDL has been copied
    ''' into managed memory.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("shell32.dll")>
    Public Shared Sub ILFree(ByVal pidl As IntPtr)
    End Sub

    ''' <summary>
    ''' Returns the PIDL's total size in bytes, including its terminating zero item, so the copy
    ''' below takes the whole list.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("shell32.dll")>
    Public Shared Function ILGetSize(ByVal pidl As IntPtr) As System.UInt32
    End Function

    ''' <summary>
    ''' Each path is followed by a null character, and one extra null ends the list: "a" and "b"
    ''' give "a\0b\0\0", and an empty list gives a single null.
    ''' </summary>
    Public Shared Function CreateFileList(ByVal listSourceObjects As System.Collections.Generic.List(Of String)) As String

        Dim objFileList As String
        Dim intCounter As Integer

        objFileList = ""

        For intCounter = 0 To listSourceObjects.Count - 1
            objFileList = objFileList & listSourceObjects(intCounter) & vbNullChar
        Next

        ' These are double null terminated
        objFileList = objFileList & vbNullChar

        CreateFileList = objFileList

    End Function

    ' Returns an Array of Byte Arrays, since the child arrays can differ
    ' in size.
    Private Shared Function FileListToIDListArray( _
            ByVal listObjects As System.Collections.Generic.List(Of String) _
            ) _
            As Object()
        Dim pidl As IntPtr
        Dim pidlSize As UInt32
        Dim intCounter As Integer
        ' The result has one entry per path; an empty list gives an empty array.
        Dim arrayResult(listObjects.Count - 1) As Object

        For intCounter = 0 To listObjects.Count - 1
            ' This will give us the PIDL of the file name 
            pidl = ILCreateFromPath(listObjects(intCounter))
            ' This will get the PIDL size
            pidlSize = ILGetSize(pidl)
            ' We allocate the array to the PIDL size
            arrayResult(intCounter) = New Byte(CInt(pidlSize - 1)) {}
            ' We copy the PIDL information to the array
            System.Runtime.InteropServices.Marshal.Copy(pidl, CType(arrayResult(intCounter), Byte()), _
                0, CType(pidlSize, Integer))
            ILFree(pidl)
        Next

        FileListToIDListArray = arrayResult
    End Function

    Public Shared Function FileListToShellIDListArray( _
            ByVal listObjects As System.Collections.Generic.List(Of String) _
            ) _
            As System.IO.MemoryStream
        Dim dataSize As Integer = 0
        Dim header As Integer = 0
        Dim i As Integer
        Dim fileListCount As UInt32 = 0
        Dim fileList() As Object = Nothing
        Dim memoryStream As System.IO.MemoryStream = Nothing
        Dim writer As System.IO.BinaryWriter = Nothing

        fileList = FileListToIDListArray(listObjects)

        ' Calculate data size
        header = System.Runtime.InteropServices.Marshal.SizeOf(GetType(UInt32)) * (fileList.Length + 2)
        dataSize = header
        For i = 0 To fileList.Length - 1
            dataSize += DirectCast(fileList(i), Byte()).Length
        Next

        ' Fill array
        memoryStream = New System.IO.MemoryStream()
        writer = New System.IO.BinaryWriter(memoryStream)
        ' The count is written first, then the header size, which is the parent's offset.
        writer.Write(fileList.Length)
        writer.Write(header)
        ' Items start four bytes after the parent. For two PIDLs of 20 and 30 bytes, the parent is
        ' at 16 and the items are at 20 and 40.
        header = header + System.Runtime.InteropServices.Marshal.SizeOf(Of UInt32)(fileListCount)
        For i = 0 To fileList.Length - 1
            writer.Write(header)
            header = header + DirectCast(fileList(i), Byte()).Length
        Next
        ' This zero UInt32 is the parent: four zero bytes, read as an empty ID list for the
        ' desktop, followed by the absolute item PIDLs.
        writer.Write(fileListCount)
        For i = 0 To fileList.Length - 1
            writer.Write(DirectCast(fileList(i), Byte()))

        Next
        ' The writer is left open because disposing a BinaryWriter also closes its underlying
        ' stream.
        Return memoryStream
    End Function
End Class

#End Region
