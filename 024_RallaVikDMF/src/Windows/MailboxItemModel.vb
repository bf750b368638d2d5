Imports System.ComponentModel

Namespace WPFExtensions.Windows.Dialogs.Model
    ''' <summary>
    ''' One row of the monitored mailboxes dialog: a mailbox (a header, not selectable) or one of its
    ''' folders (Inbox, Sent Items), which is monitored while IsSelected is True.
    ''' </summary>
    Public Class MailboxItemModel
        Implements INotifyPropertyChanged

        Private _isSelected As Boolean

        Public Sub New(name As String, path As String, isFolder As Boolean)
            Me.Name = name
            Me.Path = path
            Me.IsFolder = isFolder
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Path As String
        Public ReadOnly Property IsFolder As Boolean

        Public Property IsSelected As Boolean
            Get
                Return _isSelected
            End Get
            Set(value As Boolean)
                _isSelected = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsSelected)))
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    End Class
End Namespace
