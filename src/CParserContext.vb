' Carries the running state of one parse: a stack of sources (table, property and parameter being
' parsed), a stack of relation names used to detect cycles, and error, warning, success and
' failure counters. The trace methods log through CTraceLog to the event log given at construction
' and bump the matching counter. StartSubParse and SubParseCompleted snapshot those counters so
' each nested parse reports only its own totals. PushSource/PopSource, TryPushRelation/PopRelation
' and StartSubParse/SubParseCompleted are used as nested pairs, innermost closed first.
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.VirtDatabase

Friend Class CParserContext
    ''' <summary>
    ''' One entry of the source stack: the parameter, property name and table a parse step is
    ''' working on.
    ''' </summary>
    Public Class CSourceStackItem
        Public m_Parameter As CParameter = Nothing
        Public m_strProperty As String = String.Empty
        Public m_Table As CDatabaseTable = Nothing

        Public Sub New(ByVal aParameter As CParameter, ByVal astrProperty As String, ByVal aTable As CDatabaseTable)
            m_Parameter = aParameter
            m_strProperty = astrProperty
            m_Table = aTable
        End Sub
    End Class

    ''' <summary>
    ''' Bottom entry of the source stack, set when pushing onto an empty stack and cleared when it
    ''' empties. Messages can still name the outermost parameter while deeper sources are on top.
    ''' </summary>
    Private m_InitialSource As CSourceStackItem = Nothing
    Private m_SourceStack As New Stack
    Private m_RelationStack As New Stack
    Private m_Errors As Integer = 0
    Private m_Warnings As Integer = 0
    Private m_Succeeded As Integer = 0
    Private m_Failed As Integer = 0
    Private m_CounterStack As New Stack
    Private m_EventLog As IEventLog = Nothing

    Public Sub New(ByVal aEventLog As IEventLog)
        m_EventLog = aEventLog
    End Sub

    Public ReadOnly Property InitialParameter() As CParameter
        Get
            If m_InitialSource Is Nothing Then Return Nothing
            Return Me.m_InitialSource.m_Parameter
        End Get
    End Property

    Public ReadOnly Property InitialProperty() As String
        Get
            If m_InitialSource Is Nothing Then Return String.Empty
            Return Me.m_InitialSource.m_strProperty
        End Get
    End Property

    Public Sub PushSource(ByVal aTable As CDatabaseTable, _
                    ByVal astrProperty As String, _
                    ByVal aParam As CParameter)
        Dim aSource As New CSourceStackItem(aParam, astrProperty, aTable)
        If m_SourceStack.Count = 0 Then m_InitialSource = aSource
        m_SourceStack.Push(aSource)
    End Sub

    Public Sub PopSource()
        ' Stack.Pop throws InvalidOperationException on an empty stack, so each call needs an
        ' earlier PushSource.
        m_SourceStack.Pop()
        If m_SourceStack.Count = 0 Then m_InitialSource = Nothing
    End Sub

    Public Sub Clear()
        m_InitialSource = Nothing
        m_SourceStack.Clear()
        m_Errors = 0
        m_Warnings = 0
        m_RelationStack.Clear()
        m_CounterStack.Clear()
    End Sub

    ''' <summary>
    ''' Uses the innermost source (top of the stack), not the initial one, and asks its table for
    ''' the property's column type. TypeCode.Empty means no source, no table or no property name.
    ''' </summary>
    Public Function GetReturnType(ByVal astrProperty As String) As TypeCode
        If m_SourceStack.Count = 0 Then Return TypeCode.Empty
        Dim aSource As CSourceStackItem = CType(m_SourceStack.Peek, CSourceStackItem)
        Dim aTable As CDatabaseTable = aSource.m_Table
        If aTable Is Nothing OrElse astrProperty = String.Empty Then
            Return TypeCode.Empty
        Else
            Return aTable.GetColType(astrProperty)
        End If
    End Function


    ''' <summary>
    ''' Returns False when the relation is already on the stack, meaning it is being resolved
    ''' further out and following it again would loop. Only a True result should be matched by
    ''' PopRelation.
    ''' </summary>
    Public Function TryPushRelation(ByVal astrRelation As String) As Boolean
        If m_RelationStack.Contains(astrRelation) Then Return False
        m_RelationStack.Push(astrRelation)
        Return True
    End Function

    Public Function PopRelation() As String
        If m_RelationStack.Count > 0 Then Return CType(m_RelationStack.Pop, String)
        Return String.Empty
    End Function

    Public ReadOnly Property CallStack() As String
        Get
            ' ToArray lists items newest first, so the chain reads from the innermost relation
            ' outward. Example: pushes of A, B, C give {C, B, A}; the loop adds C-> and B-> and
            ' ends with i = 2, which equals Length - 1, so A is appended, giving C->B->A. With one
            ' item the loop is skipped and i = 0 appends it; with none, 0 is not -1 and the result
            ' is empty.
            Dim arrData As Array = Me.m_RelationStack.ToArray
            Dim i As Integer = 0
            Dim strCallStack As String = String.Empty
            For i = 0 To arrData.Length - 2
                strCallStack += CStr(arrData.GetValue(i)) & "->"
            Next
            If i = arrData.Length - 1 Then
                strCallStack += CStr(arrData.GetValue(i))
            End If
            Return strCallStack
        End Get
    End Property

    Public ReadOnly Property EventLog() As IEventLog
        Get
            Return m_EventLog
        End Get
    End Property

    ''' <summary>
    ''' True counts a failure and False a success, so each assignment records one outcome; Succeeded
    ''' routes through here with the value inverted.
    ''' </summary>
    Public WriteOnly Property Failed() As Boolean
        Set(ByVal Value As Boolean)
            If Value Then
                m_Failed += 1
            Else
                m_Succeeded += 1
            End If
        End Set
    End Property

    Public WriteOnly Property Succeeded() As Boolean
        Set(ByVal Value As Boolean)
            Failed = Not Value
        End Set
    End Property

    Public ReadOnly Property Errors() As Integer
        Get
            Return Me.m_Errors
        End Get
    End Property

    Public ReadOnly Property Warnings() As Integer
        Get
            Return Me.m_Warnings
        End Get
    End Property

    ''' <summary>
    ''' Saves errors, warnings, successes and failures in that order; SubParseCompleted reads them
    ''' back by index.
    ''' </summary>
    Public Sub StartSubParse(ByVal strName As String)
        m_CounterStack.Push(New Integer() {m_Errors, m_Warnings, m_Succeeded, m_Failed})
    End Sub

    Public Sub SubParseCompleted(ByVal strName As String)
        ' Pops the snapshot from the matching StartSubParse and reports only what happened since.
        ' Example: snapshot {2, 1, 5, 0} and current counts 3, 1, 7, 1 give 1 error and 0
        ' warnings, logged as a warning because errors rose. A second line follows with 2
        ' succeeded, 1 failed, which is skipped when both deltas are zero.
        Dim nCounters() As Integer = CType(m_CounterStack.Pop(), Integer())
        Dim nDeltaErrors As Integer = m_Errors - nCounters(0)
        Dim nDeltaWarnings As Integer = m_Warnings - nCounters(1)
        Dim nDeltaSucc As Integer = m_Succeeded - nCounters(2)
        Dim nDeltaFail As Integer = m_Failed - nCounters(3)

        Dim strMsg As String = String.Format("Parsing of {0} completed -- {1} errors, {2} warnings", strName, nDeltaErrors, nDeltaWarnings)
        If nDeltaErrors > 0 Then
            CTraceLog.TraceWarningCC(m_EventLog, strMsg)
        Else
            CTraceLog.TraceCC(m_EventLog, strMsg)
        End If

        If nDeltaSucc = 0 AndAlso nDeltaFail = 0 Then Return

        strMsg = String.Format("Parsing of {0}: {1} succeeded, {2} failed", strName, nDeltaSucc, nDeltaFail)
        CTraceLog.TraceCC(m_EventLog, strMsg)
    End Sub

    ''' <summary>
    ''' Logs at error level but does not add to Errors, so sub-parse totals are unchanged. aParam is
    ''' dereferenced without the InitialParameter fallback that TraceError uses.
    ''' </summary>
    Public Sub TraceInvalidArgs(ByVal aParam As CParameter, ByVal astrProperty As String, _
            ByVal astrArgs() As String, ByVal astrFunction As String)
        Dim strMsg As String = String.Format( _
            "Parameter {0}, Property {1}: invalid number of arguments at {2}", _
            aParam.Name, astrProperty, astrFunction)
        CTraceLog.TraceErrorCC(m_EventLog, strMsg)
    End Sub

    Public Sub TraceError(ByVal astrMsg As String)
        CTraceLog.TraceErrorCC(m_EventLog, astrMsg)
        m_Errors += 1
    End Sub

    ''' <summary>
    ''' A Nothing parameter falls back to the outermost source's parameter. The message names
    ''' parameter and property, the parameter alone when the property is empty, or the property
    ''' alone when there is no parameter at all.
    ''' </summary>
    Public Sub TraceError(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal astrMsg As String)
        If aParam Is Nothing Then aParam = Me.InitialParameter
        Dim strMsg As String
        If aParam Is Nothing Then
            strMsg = String.Format("Error parsing property {0}: {1}", astrProperty, astrMsg)
        ElseIf astrProperty = String.Empty Then
            strMsg = String.Format("Error parsing parameter {0}: {1}", aParam.Name, astrMsg)
        Else
            strMsg = String.Format("Error parsing parameter {0}, property {1}: {2}", aParam.Name, astrProperty, astrMsg)
        End If
        CTraceLog.TraceErrorCC(m_EventLog, strMsg)
        m_Errors += 1
    End Sub

    Public Sub TraceWarning(ByVal astrMsg As String)
        CTraceLog.TraceWarningCC(m_EventLog, astrMsg)
        m_Warnings += 1
    End Sub

    Public Sub TraceWarning(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal astrMsg As String)
        If aParam Is Nothing Then aParam = Me.InitialParameter
        Dim strMsg As String
        If aParam Is Nothing Then
            strMsg = String.Format("Parsing property {0}: {1}", astrProperty, astrMsg)
        ElseIf astrProperty = String.Empty Then
            strMsg = String.Format("Parsing parameter {0}: {1}", aParam.Name, astrMsg)
        Else
            strMsg = String.Format("Parsing parameter {0}, property {1}: {2}", aParam.Name, astrProperty, astrMsg)
        End If
        CTraceLog.TraceWarningCC(m_EventLog, strMsg)
        m_Warnings += 1
    End Sub

    ''' <summary>
    ''' Counted as an error like TraceError, so an exception raised inside a sub-parse appears in
    ''' its reported totals.
    ''' </summary>
    Public Sub TraceException(ByVal aException As Exception)
        CTraceLog.TraceErrorExceptionCC(m_EventLog, aException)
        m_Errors += 1
    End Sub
End Class
