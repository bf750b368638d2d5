''' <summary>
''' Percent-encodes each character whose code is above 128 as its UTF-8 bytes and copies the others
''' unchanged. ConvertUnicodeURL turns each code into a bit string with IntToBin, pads it to whole
''' 6-bit groups, and lays those groups into UTF-8 lead and continuation patterns. It then turns
''' each 8-bit slice into a byte with BinaryStringToByte for Hex.
''' </summary>
Public Class UnicodeURLConverter
    ''' <summary>
    ''' Conversion function to take a Unicode URL and convert it to UTF8
    ''' </summary>
    ''' <param name="sInput">URL to convert</param>
    ''' <returns>Converted Unicode URL</returns>
    Public Shared Function ConvertUnicodeURL(ByVal sInput As String) As String
        Dim sReturn As String = ""
        Dim i As Int32
        Dim iLen As Int32 = Len(sInput)

        For i = 1 To iLen
            Dim s As String = Mid(sInput, i, 1)
            Dim A As Long = AscW(s)
            ' A negative code is shifted up by 65536 so it reads as unsigned 16 bits.
            If (A < 0) Then A = 65536 + A
            If (A > 128) Then
                Dim sBin As String = IntToBin(A)
                ' Padding to a multiple of 6 lines the bits up with the 6-bit payloads of
                ' continuation bytes; an all-zero leading group is then dropped.
                Do While (Len(sBin) Mod 6 <> 0)
                    sBin = "0" + sBin
                Loop

                If (Left(sBin, 6) = "000000") Then
                    sBin = Right(sBin, Len(sBin) - 6)
                End If

                If (Len(sBin) = 12) Then
                    If (Left(sBin, 1) = "0") Then
                        ' Example: é is 233, bits 11101001, padded to 000011101001, giving
                        ' 11000011 10101001 and so %C3%A9.
                        sBin = "11" + Left(sBin, 6) + "10" + Right(sBin, 6)
                        sReturn = sReturn + "%" + Hex(BinaryStringToByte(Left(sBin, 8)))
                        sReturn = sReturn + "%" + Hex(BinaryStringToByte(Right(sBin, 8)))
                    Else
                        ' Twelve bits starting with 1 (2048 and up) need three bytes; the fixed
                        ' prefix supplies lead byte 11100000 and the 10 marker of the second byte.
                        sBin = "1110000010" + Left(sBin, 6) + "10" + Right(sBin, 6)
                        sReturn = sReturn + "%" + Hex(BinaryStringToByte(Left(sBin, 8)))
                        sReturn = sReturn + "%" + Hex(BinaryStringToByte(Mid(sBin, 9, 8)))
                        sReturn = sReturn + "%" + Hex(BinaryStringToByte(Right(sBin, 8)))
                    End If
                Else
                    If (Len(sBin) = 18) Then
                        If (Left(sBin, 2) = "00") Then
                            ' At most 16 significant bits padded to 18 start with 00; the other 16
                            ' fill a 1110 lead byte and two continuation bytes.
                            sBin = "1110" + Mid(sBin, 3, 4) + "10" + Mid(sBin, 7, 6) + "10" + Right(sBin, 6)
                            sReturn = sReturn + "%" + Hex(BinaryStringToByte(Left(sBin, 8)))
                            sReturn = sReturn + "%" + Hex(BinaryStringToByte(Mid(sBin, 9, 8)))
                            sReturn = sReturn + "%" + Hex(BinaryStringToByte(Right(sBin, 8)))
                        Else
                            sBin = "1111000010" + Left(sBin, 6) + "10" + Mid(sBin, 7, 6) + "10" + Right(sBin, 6)
                            sReturn = sReturn + "%" + Hex(BinaryStringToByte(Left(sBin, 8)))
                            sReturn = sReturn + "%" + Hex(BinaryStringToByte(Mid$(sBin, 9, 8)))
                            sReturn = sReturn + "%" + Hex(BinaryStringToByte(Mid$(sBin, 17, 8)))
                            sReturn = sReturn + "%" + Hex(BinaryStringToByte(Right$(sBin, 8)))
                        End If
                    Else
                        sBin = "1111" + Mid(sBin, 3, 4) + "10" + Mid$(sBin, 7, 6) + "10" + Mid$(sBin, 13, 6) + "10" + Right$(sBin, 6)
                        sReturn = sReturn + "%" + Hex(BinaryStringToByte(Left$(sBin, 8)))
                        sReturn = sReturn + "%" + Hex(BinaryStringToByte(Mid$(sBin, 9, 8)))
                        sReturn = sReturn + "%" + Hex(BinaryStringToByte(Mid$(sBin, 17, 8)))
                        sReturn = sReturn + "%" + Hex(BinaryStringToByte(Right$(sBin, 8)))
                    End If
                End If
            Else
                ' Codes up to 128, spaces and reserved URL characters included, are copied as they
                ' are.
                sReturn = sReturn & s
            End If
        Next
        ConvertUnicodeURL = sReturn
    End Function

    ''' <summary>
    ''' Reads the first eight characters most significant first, setting bit 2^(8-i) for each 1.
    ''' </summary>
    Private Shared Function BinaryStringToByte(ByVal binaryString As String) As Byte
        Dim iByte As Integer
        Dim RetValue As Byte

        For iByte = 1 To 8
            If (Mid$(binaryString, iByte, 1) = "1") Then
                RetValue = RetValue Or Math.Round(2 ^ (8 - iByte))
            End If
        Next
        BinaryStringToByte = RetValue
    End Function

    ''' <summary>
    ''' Prepends the remainder of each halving, so 233 gives 11101001 and 0 gives 0.
    ''' </summary>
    Private Shared Function IntToBin(ByVal IntegerNumber As Long) As String
        Dim rem_value As Long, values As String
        values = ""
        rem_value = IntegerNumber
        Do
            values = (rem_value Mod 2) & values
            rem_value = rem_value \ 2
        Loop Until rem_value = 0
        IntToBin = values
    End Function
End Class
