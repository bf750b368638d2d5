''' <summary>
''' Does the plug-in broker's part: creates the COM wrapper by its ProgId and calls it late-bound,
''' as the PDF reader's broker does: SaveFile (the Save dialog) and ShowOpenDialog (the Open dialog).
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        Dim filePath = If(args.Length > 0, args(0), Path.Combine(Path.GetTempPath(), "PluginBrokerHost.pdf"))
        If Not File.Exists(filePath) Then File.WriteAllText(filePath, "%PDF-1.4")

        Dim wrapper = CreateObject("WISDOMDMFWrapper.DMFWrapper")
        Console.WriteLine("Created: " & wrapper.GetType().FullName)

        Try
            wrapper.SaveFile(filePath)
            Console.WriteLine("SaveFile: done")
        Catch ex As Exception
            Console.WriteLine("SaveFile failed: " & Describe(ex))
        End Try

        Try
            Dim url As String = wrapper.ShowOpenDialog()
            Console.WriteLine("ShowOpenDialog: '" & url & "'")
        Catch ex As Exception
            Console.WriteLine("ShowOpenDialog failed: " & Describe(ex))
        End Try
        Return 0
    End Function

    ''' <summary>The innermost exception of a late-bound call.</summary>
    Private Function Describe(ex As Exception) As String
        While ex.InnerException IsNot Nothing
            ex = ex.InnerException
        End While
        Return ex.GetType().FullName & ": " & ex.Message
    End Function
End Module
