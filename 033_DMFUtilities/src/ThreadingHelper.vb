''' <summary>
''' Shared, settable holders for a thread and a form; both start as Nothing.
''' </summary>
Public Class ThreadingHelper
    Public Shared ApplicationThread As Threading.Thread = Nothing
    Public Shared DMFMainMenu As System.Windows.Forms.Form = Nothing
End Class
