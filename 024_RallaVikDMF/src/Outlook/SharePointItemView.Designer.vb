Namespace Outlook
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SharePointItemView
    Inherits AddinExpress.OL.ADXOlForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.FileListHost = New System.Windows.Forms.Integration.ElementHost()
        Me.SharePointFileList = New RallaVik.DMF.WPFExtensions.FileListWithPreview()
        Me.SuspendLayout()
        '
        'FileListHost
        '
        Me.FileListHost.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FileListHost.Location = New System.Drawing.Point(0, 0)
        Me.FileListHost.Name = "FileListHost"
        Me.FileListHost.Size = New System.Drawing.Size(300, 300)
        Me.FileListHost.TabIndex = 0
        Me.FileListHost.Text = "ElementHost1"
        Me.FileListHost.Child = Me.SharePointFileList
        '
        'SharePointItemView
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(300, 300)
        Me.Controls.Add(Me.FileListHost)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Name = "SharePointItemView"
        Me.Text = "SharePoint Items"
        Me.ResumeLayout(False)

    End Sub

    Public WithEvents FileListHost As System.Windows.Forms.Integration.ElementHost
    Public SharePointFileList As RallaVik.DMF.WPFExtensions.FileListWithPreview
End Class
End Namespace
