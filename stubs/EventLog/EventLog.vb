' Stand-in for the outside library ICS.Libraries.EventLog (not available): the event log contract
' and CTraceLog, which keeps every trace as an entry in the shared list CTraceLog.Entries and
' writes it, one line with its kind, to the standard error stream.

Imports System.Globalization

Namespace ICS.Libraries.EventLog

    ''' <summary>A target of traces. The data model only stores and passes it on.</summary>
    Public Interface IEventLog
    End Interface

    Public Class CTraceEntry
        Public ReadOnly Kind As CTraceLog.eTraceKind
        Public ReadOnly Message As String

        Public Sub New(ByVal aKind As CTraceLog.eTraceKind, ByVal astrMessage As String)
            Kind = aKind
            Message = astrMessage
        End Sub
    End Class

    Public NotInheritable Class CTraceLog

        Public Enum eTraceKind
            Info
            Warning
            [Error]
        End Enum

        ''' <summary>Every trace written, oldest first. Lock it (SyncLock) while reading from several threads.</summary>
        Public Shared ReadOnly Entries As New List(Of CTraceEntry)

        Private Sub New()
        End Sub

        Public Shared Sub TraceError(ByVal astrFormat As String, ByVal ParamArray aArgs() As Object)
            Write(eTraceKind.Error, Format(astrFormat, aArgs))
        End Sub

        Public Shared Sub TraceWarning(ByVal astrFormat As String, ByVal ParamArray aArgs() As Object)
            Write(eTraceKind.Warning, Format(astrFormat, aArgs))
        End Sub

        Public Shared Sub TraceErrorException(ByVal aException As Exception)
            Write(eTraceKind.Error, ExceptionText(aException))
        End Sub

        Public Shared Sub TraceCC(ByVal aLog As IEventLog, ByVal astrFormat As String, ByVal ParamArray aArgs() As Object)
            Write(eTraceKind.Info, Format(astrFormat, aArgs))
        End Sub

        Public Shared Sub TraceWarningCC(ByVal aLog As IEventLog, ByVal astrFormat As String, ByVal ParamArray aArgs() As Object)
            Write(eTraceKind.Warning, Format(astrFormat, aArgs))
        End Sub

        Public Shared Sub TraceErrorCC(ByVal aLog As IEventLog, ByVal astrFormat As String, ByVal ParamArray aArgs() As Object)
            Write(eTraceKind.Error, Format(astrFormat, aArgs))
        End Sub

        Public Shared Sub TraceErrorExceptionCC(ByVal aLog As IEventLog, ByVal aException As Exception)
            Write(eTraceKind.Error, ExceptionText(aException))
        End Sub

        ''' <summary>Without arguments the text is taken as it is, so braces in it are kept.</summary>
        Private Shared Function Format(ByVal astrFormat As String, ByVal aArgs() As Object) As String
            If aArgs Is Nothing OrElse aArgs.Length = 0 Then Return astrFormat
            Return String.Format(CultureInfo.InvariantCulture, astrFormat, aArgs)
        End Function

        Private Shared Function ExceptionText(ByVal aException As Exception) As String
            If aException Is Nothing Then Return String.Empty
            Return aException.GetType().FullName & ": " & aException.Message
        End Function

        Private Shared Sub Write(ByVal aKind As eTraceKind, ByVal astrMessage As String)
            SyncLock Entries
                Entries.Add(New CTraceEntry(aKind, astrMessage))
            End SyncLock
            Console.Error.WriteLine("[{0}] {1}", aKind, astrMessage)
        End Sub

    End Class

End Namespace
