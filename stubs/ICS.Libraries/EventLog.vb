' Stand-in for ICS.Libraries.EventLog, another maker's library that no registry serves:
' only the members this library calls, writing its errors to the given log or to the trace.

Namespace ICS.Libraries.EventLog

    ''' <summary>
    ''' An event log that takes error texts.
    ''' </summary>
    Public Interface IEventLog
        Sub TraceError(ByVal aText As String)
    End Interface

    ''' <summary>
    ''' Writes errors to an event log, or to System.Diagnostics.Trace when the log is Nothing.
    ''' </summary>
    Public Class CTraceLog

        Public Shared Sub TraceErrorException(ByVal aException As Exception)
            TraceErrorExceptionCC(Nothing, aException)
        End Sub

        Public Shared Sub TraceErrorExceptionCC(ByVal aEventLog As IEventLog, ByVal aException As Exception)
            TraceErrorCC(aEventLog, "{0}", aException)
        End Sub

        Public Shared Sub TraceErrorCC(ByVal aEventLog As IEventLog, ByVal aFormat As String, ByVal ParamArray aArgs() As Object)
            Dim lText As String = String.Format(aFormat, aArgs)
            If aEventLog Is Nothing Then
                System.Diagnostics.Trace.TraceError(lText)
            Else
                aEventLog.TraceError(lText)
            End If
        End Sub

    End Class

End Namespace
