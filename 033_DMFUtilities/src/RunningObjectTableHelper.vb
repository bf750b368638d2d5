''' <summary>
''' Walks the COM Running Object Table obtained from ole32 and collects the registered objects that
''' pass a check, either being of type T or satisfying a predicate the caller supplies. The private
''' generic worker fetches one moniker at a time, asks the table for its object, and keeps the
''' object only if the check passes. Objects that fail the check or the cast are released with
''' Marshal.ReleaseComObject, while kept objects are handed to the caller, who then holds those
''' references. Any error stops the walk and returns whatever was collected so far.
''' </summary>
Friend Class RunningObjectTableHelper
    ''' <summary>
    ''' The table arrives through the ByRef argument, and reserved is passed as 0.
    ''' </summary>
    Private Declare Auto Sub GetRunningObjectTable Lib "ole32.dll" (ByVal reserved As Integer, ByRef prot As System.Runtime.InteropServices.ComTypes.IRunningObjectTable)

    Public Shared Function GetRunningTableObjects(Of T)() As IList(Of T)
        Return GetVerifiedRunningTableObjects(Of T)(AddressOf IsType(Of T))
    End Function

    ''' <summary>
    ''' A Nothing verifyMethod falls back to NotNullVerify, so the result is every non-null object
    ''' the table hands back.
    ''' </summary>
    Friend Shared Function GetVerifiedRunningTableObjects(verifyMethod As Func(Of Object, Boolean)) As IList(Of Object)
        Return GetVerifiedRunningTableObjects(Of Object)(verifyMethod)
    End Function

    Private Shared Function GetVerifiedRunningTableObjects(Of T)(verifyMethod As Func(Of Object, Boolean)) As IList(Of T)
        Dim list = New List(Of T)()
        Try

            'util verification item validation.
            Dim _verifyMethod As Func(Of Object, Boolean)

            _verifyMethod = verifyMethod

            If verifyMethod Is Nothing Then
                _verifyMethod = AddressOf NotNullVerify
            End If
            Dim numFetched As IntPtr = IntPtr.Zero
            Dim runningObjectTable As System.Runtime.InteropServices.ComTypes.IRunningObjectTable = Nothing
            Dim monikerEnumerated As System.Runtime.InteropServices.ComTypes.IMoniker()
            ' IMoniker(1) declares two slots, but Next is asked for one moniker per call, so only
            ' the first slot is filled and read.
            monikerEnumerated = New System.Runtime.InteropServices.ComTypes.IMoniker(1) {}
            Dim monikerEnumerator As System.Runtime.InteropServices.ComTypes.IEnumMoniker = Nothing
            GetRunningObjectTable(0, runningObjectTable)
            runningObjectTable.EnumRunning(monikerEnumerator)
            monikerEnumerator.Reset()
            ' Next returns 0 while it fetches the requested moniker, and any other value ends the
            ' loop.
            While monikerEnumerator.[Next](1, monikerEnumerated, numFetched) = 0
                Dim item As T = Nothing
                If TryGetRunningObjectTableItemFromIMoniker(Of T)(runningObjectTable, monikerEnumerated.FirstOrDefault(), _verifyMethod, item) Then
                    list.Add(item)
                End If

            End While

            Return list
        Catch ex As Exception
            Trace.WriteWarning(ex.ToString())
            Return list
        End Try
    End Function

    Private Shared Function NotNullVerify(obj As Object) As Boolean
        Return obj IsNot Nothing
    End Function

    Private Shared Function IsType(Of T)(obj As Object) As Boolean
        Return (TypeOf obj Is T)
    End Function

    Private Shared Function TryGetRunningObjectTableItemFromIMoniker(Of T)(runningObjectTable As System.Runtime.InteropServices.ComTypes.IRunningObjectTable, moniker As System.Runtime.InteropServices.ComTypes.IMoniker, verifyMethod As Func(Of Object, Boolean), ByRef item As T) As Boolean
        Dim returnObj As Object = Nothing
        Dim releaseOnFail As Boolean = False
        Try
            runningObjectTable.GetObject(moniker, returnObj)
            ' Rejected objects are flagged for release so their COM reference is dropped at once
            ' rather than left to the garbage collector.
            If Not verifyMethod(returnObj) Then
                item = CType(Nothing, T)
                releaseOnFail = True
                Return False
            End If

            ' If a custom verifyMethod accepted an object that is not a T, DirectCast throws, and
            ' the Catch releases the object and reports False.
            item = DirectCast(returnObj, T)
            releaseOnFail = (item Is Nothing)
            Return Not releaseOnFail
        Catch
            item = CType(Nothing, T)
            releaseOnFail = True
            Return False
        Finally
            If releaseOnFail Then
                ReleaseMonikerObjectResult(returnObj)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Errors during release are ignored so that cleanup never replaces the caller's result.
    ''' </summary>
    Private Shared Sub ReleaseMonikerObjectResult(obj As Object)
        Try
            If obj Is Nothing Then
                Return
            End If

            System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
        Catch

        End Try
    End Sub

End Class
