' Stand-in for the maker's shared library (AccVbLib): disposes objects.
Public Class cObjectMgr

    ''' <summary>
    ''' Disposes the object (when it is disposable) and sets the caller's variable to Nothing; Nothing is left as it is.
    ''' </summary>
    Public Shared Sub DisposeObj(Of T)(ByRef o As T)
        Dim oObj As Object = o
        If oObj Is Nothing Then Exit Sub
        Try
            If TypeOf oObj Is IDisposable Then DirectCast(oObj, IDisposable).Dispose()
        Catch ex As Exception
            AccVbLib.LogMgr.LogMsg("AccVbLib", "cObjectMgr.DisposeObj(" & oObj.GetType().Name & "): " & ex.ToString, cLogMgr.LT_ERROR)
        End Try
        o = Nothing
    End Sub

End Class
