''' <summary>
''' Plain record of one licence: server URL, farm id, code, name and expiry date, held as public
''' fields and filled once by the constructor.
''' </summary>
Public Class RallaVikLicenceReceipt

    Public serverurl As String
    Public farmid As String
	Public code As String
	Public name As String
	Public expirydate As Date

    Public Sub New(ByVal serverurl As String, ByVal farmid As String, ByVal code As String, ByVal name As String, ByVal expirydate As Date)
        On Error Resume Next
        Me.serverurl = serverurl
        Me.farmid = farmid
        Me.code = code
        Me.name = name
        Me.expirydate = expirydate
    End Sub
End Class
