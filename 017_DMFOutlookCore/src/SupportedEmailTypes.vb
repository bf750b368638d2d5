' Keeps shared registries that classify Outlook items: a list of interop interface checks, a list
' of OlObjectClass numbers, and a list of lowercase message-class strings that count as automatic
' replies or system messages. The shared constructor fills all three once, before any shared
' member is first used. Callers then query them through IsSupported, IsClassSupported and
' IsAutoReplyClass. AddSupportedType and AddSupportedClass are public, so other code can widen the
' lists later, and they skip values already present.
Imports Microsoft.Office.Interop.Outlook

Public Class SupportedEmailTypes

    ''' <summary>
    ''' Lets checks for different types sit in one list and be run without knowing their type
    ''' argument.
    ''' </summary>
    Public Interface IDataType
        Function isType(o As Object) As Boolean
    End Interface
    ''' <summary>
    ''' Wraps a compile-time type so IsSupported can test an object against it with TypeOf; for
    ''' example DataType(Of _MailItem) matches any object implementing _MailItem.
    ''' </summary>
    Public Class DataType(Of T)
        Implements IDataType

        Public Function isType(o As Object) As Boolean Implements IDataType.isType
            Return TypeOf o Is T
        End Function
    End Class
    Private Shared supportedTypes As New List(Of IDataType)
    Private Shared supportedClasses As New List(Of Integer)

    ''' <summary>
    ''' Held in lowercase so IsAutoReplyClass can lower an item's message class and compare exactly;
    ''' a class such as IPM.Report.Custom does not match ipm.report.
    ''' </summary>
    Shared autoReplyClasses As New List(Of String)
    Shared Sub New()
        ' add supported types
        AddSupportedType(New DataType(Of _MailItem))
        AddSupportedClass(OlObjectClass.olMail)
        AddSupportedType(New DataType(Of _NoteItem))
        AddSupportedClass(OlObjectClass.olNote)
        AddSupportedType(New DataType(Of _PostItem))
        AddSupportedClass(OlObjectClass.olPost)

        AddSupportedType(New DataType(Of _MeetingItem))
        AddSupportedClass(OlObjectClass.olMeetingRequest)
        AddSupportedClass(OlObjectClass.olMeetingCancellation)
        AddSupportedClass(OlObjectClass.olMeetingResponseNegative)
        AddSupportedClass(OlObjectClass.olMeetingResponsePositive)
        AddSupportedClass(OlObjectClass.olMeetingResponseTentative)

        AddSupportedType(New DataType(Of _ContactItem))
        AddSupportedClass(OlObjectClass.olContact)
        AddSupportedType(New DataType(Of _AppointmentItem))
        AddSupportedClass(OlObjectClass.olAppointment)
        ' The five task interfaces pair with the five task class numbers added below, but types
        ' and classes live in separate lists and are checked by separate methods.
        AddSupportedType(New DataType(Of _TaskItem))
        AddSupportedType(New DataType(Of _TaskRequestItem))
        AddSupportedType(New DataType(Of _TaskRequestAcceptItem))
        AddSupportedType(New DataType(Of _TaskRequestDeclineItem))
        AddSupportedType(New DataType(Of _TaskRequestUpdateItem))

        AddSupportedClass(OlObjectClass.olTask)
        AddSupportedClass(OlObjectClass.olTaskRequest)
        AddSupportedClass(OlObjectClass.olTaskRequestUpdate)
        AddSupportedClass(OlObjectClass.olTaskRequestAccept)
        AddSupportedClass(OlObjectClass.olTaskRequestDecline)

        AddSupportedType(New DataType(Of _ReportItem))
        AddSupportedClass(OlObjectClass.olReport)

        AddSupportedType(New DataType(Of _DocumentItem))
        AddSupportedClass(OlObjectClass.olDocument)
        AddSupportedType(New DataType(Of _SharingItem))
        AddSupportedClass(OlObjectClass.olSharing)
        AddSupportedClass(OlObjectClass.olMeetingForwardNotification)

        autoReplyClasses.Add("ipm.note.rules.externalooftemplate.microsoft")
        autoReplyClasses.Add("ipm.note.rules.oof.template.microsoft")
        autoReplyClasses.Add("ipm.recall.report")
        autoReplyClasses.Add("ipm.outlook.recall")
        autoReplyClasses.Add("ipm.note.rules.replytemplate.microsoft")
        autoReplyClasses.Add("ipm.report")
        autoReplyClasses.Add("ipm.schedule.meeting.canceled")
        autoReplyClasses.Add("ipm.schedule.meeting.request")
        autoReplyClasses.Add("ipm.schedule.meeting.resp.neg")
        autoReplyClasses.Add("ipm.schedule.meeting.resp.pos")
        autoReplyClasses.Add("ipm.schedule.meeting.resp.tent")
        autoReplyClasses.Add("ipm.taskrequest.accept")
        autoReplyClasses.Add("ipm.taskrequest.decline")
        autoReplyClasses.Add("report.ipm.note.dr")
        autoReplyClasses.Add("report.ipm.note.ndr")
        autoReplyClasses.Add("report.ipm.note.ipnrn")
        autoReplyClasses.Add("report.ipm.note.ipnnrn")

    End Sub


    Sub New()
    End Sub
    ''' <summary>
    ''' Runs the registered type checks in order and stops at the first match; Nothing passes no
    ''' TypeOf test, so it yields False.
    ''' </summary>
    Public Shared Function IsSupported(item As Object) As Boolean
        For Each t In supportedTypes
            If t.isType(item) Then
                Return True
            End If
        Next

        Return False
    End Function
    ''' <summary>
    ''' Returns True when the given value is one of the registered OlObjectClass numbers; nothing is
    ''' ever removed, so a class added once stays supported.
    ''' </summary>
    Public Shared Function IsClassSupported(item As Object) As Boolean
        For Each t In supportedClasses
            If supportedClasses.Contains(item) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Reads MessageClass late bound, so the item must expose that property;
    ''' IPM.Schedule.Meeting.Resp.Pos lowers to ipm.schedule.meeting.resp.pos and returns True.
    ''' </summary>
    Public Shared Function IsAutoReplyClass(item As Object) As Boolean
        If autoReplyClasses.Contains(item.MessageClass.ToString().ToLowerInvariant()) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Duplicates are found with the default Equals, which compares DataType instances by
    ''' reference, so two separate instances for the same type are both kept.
    ''' </summary>
    Public Shared Sub AddSupportedType(t As IDataType)
        If Not supportedTypes.Contains(t) Then
            supportedTypes.Add(t)
        End If
    End Sub

    Public Shared Sub AddSupportedClass(t As Integer)
        If Not supportedClasses.Contains(t) Then
            supportedClasses.Add(t)
        End If
    End Sub

End Class
