Imports System.IO
Imports System.IO.Compression
Imports System.Text

Public Class CompressionUtils

    ''' <summary>
    ''' Extracts a stream into a byte array
    ''' </summary>
    ''' <param name="stream">read the contents of this stream into a byte array</param>
    ''' <param name="dataBlock">the increment, in bytes, at which to expand the byte array</param>
    Public Shared Function ExtractBytesFromStream(ByVal stream As Stream, ByVal dataBlock As Integer) As Byte()
        Try
            Dim bytBuffer() As Byte = Nothing
            Dim intBytesRead As Integer = 0
            Dim intTotalBytesRead As Integer = 0


            Do
                ' increase size of byte array to accommodate new data...
                ' ...so that there's enough memory to accommodate the block copy below
                ReDim Preserve bytBuffer(intTotalBytesRead + dataBlock)

                ' read the bytes into the array...
                ' ...starting at the first byte NOT currently in the array...            
                intBytesRead = stream.Read(bytBuffer, intTotalBytesRead, dataBlock)
                ' ...and read up to the full dataBlock size in bytes

                'if nothing more was read we've read the entire stream
                If intBytesRead = 0 Then Exit Do

                ' increment total number of bytes read
                intTotalBytesRead += intBytesRead
            Loop

            ' finally, resize the array down to the exact size of the input data...
            ' ...so that we don't return a huge array where only part is used
            ReDim Preserve bytBuffer(intTotalBytesRead - 1)

            Return bytBuffer
        Catch ex As Exception
            ' Any read or decompression error returns Nothing, so callers must check for it.
            Return Nothing
        End Try
    End Function

    Public Shared Function Decompress(data As Byte()) As Byte()
        Try
            If data Is Nothing Then
                ' Logged so a null input can be told apart from corrupt data, which also returns
                ' Nothing.
                Trace.WriteInformation("Input for DMFUtilities.CompressionUtils.Decompress(data) is null")
                Return Nothing
            End If
            Dim outbuff() As Byte = Nothing
            Using ms As New MemoryStream(data)
                ' The compressed length sets the growth step. For example, 1,000 compressed bytes
                ' grow the buffer 1,000 bytes at a time.
                outbuff = ExtractBytesFromStream(New GZipStream(ms, CompressionMode.Decompress), data.Length)      'read the compressed data
            End Using
            Return outbuff
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    Public Shared Function CompressString(text As String) As String
        ' The text is compressed as UTF-16 bytes, not UTF-8.
        Dim buffer As Byte() = Encoding.Unicode.GetBytes(text)
        Dim compressed As String = String.Empty
        Using ms = New MemoryStream()
            Using sw = New GZipStream(ms, CompressionMode.Compress, True)
                sw.Write(buffer, 0, buffer.Length)
            End Using
            ms.Position = 0
            Dim outputStream = New MemoryStream()
            Dim compressedData(CInt(ms.Length)) As Byte
            Dim gZipBuffer(compressedData.Length - 2) As Byte
            ms.Read(compressedData, 0, compressedData.Length - 1)

            System.Buffer.BlockCopy(compressedData, 0, gZipBuffer, 0, compressedData.Length - 1)
            compressed = Convert.ToBase64String(gZipBuffer) 'b64 = "Unicode" version
            ms.Close()
        End Using
        Return compressed
    End Function

    Public Shared Function DecompressUnicodeString(compressedText As String) As String
        ' Invalid Base64 throws FormatException here. Unlike Decompress, this method does not
        ' catch.
        Dim gZipBuffer As Byte() = Convert.FromBase64String(compressedText)
        Using ms = New MemoryStream(gZipBuffer)
            Using sw = New GZipStream(ms, CompressionMode.Decompress)
                Using sr = New StreamReader(sw)
                    ' Layers: Base64, then gzip, then Base64 text, then UTF-16 bytes.
                    Return DecodeUnicodeBase64(sr.ReadToEnd())
                End Using
            End Using
        End Using
    End Function

    Public Shared Function DecodeUnicodeBase64(theString As String) As String
        Return Encoding.Unicode.GetString(Convert.FromBase64String(theString))
    End Function

    Public Shared Function DecompressString(compressedText As String) As String
        Dim gZipBuffer As Byte() = Convert.FromBase64String(compressedText)
        Using ms = New MemoryStream(gZipBuffer)
            Using sw = New GZipStream(ms, CompressionMode.Decompress)
                Using sr = New StreamReader(sw)
                    ' Same layering as DecompressUnicodeString, but the inner bytes are read as
                    ' UTF-8.
                    Return DecodeBase64(sr.ReadToEnd())
                End Using
            End Using
        End Using
    End Function

    Public Shared Function DecodeBase64(theString As String) As String
        Return Encoding.UTF8.GetString(Convert.FromBase64String(theString))
    End Function


    Public Shared Function DecompressUnicode(data As Byte()) As String
        Try
            Dim unicode As New UnicodeEncoding
            Dim outbuff() As Byte
            Using ms As New MemoryStream(data)
                outbuff = ExtractBytesFromStream(New GZipStream(ms, CompressionMode.Decompress), data.Length)      'read the compressed data
                ms.Close()
            End Using
            ' Null or corrupt data throws inside the Try, so the method returns Nothing.
            Return unicode.GetString(outbuff)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


End Class
