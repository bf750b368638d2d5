Imports AddinExpress.MSO

Namespace Outlook
Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

#Region " Windows Forms Designer generated code "

#End Region

End Class
End Namespace
