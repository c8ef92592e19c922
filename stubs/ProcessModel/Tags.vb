' Stand-in for the outside library ICS.Libraries.ProcessModel (not available): tags (the process
' values of a device), their descriptions, lists, history access and selection conditions.

Imports System.Text.RegularExpressions
Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog

Namespace ICS.Libraries.ProcessModel

    Public Interface IProcessObject
        ReadOnly Property Name As String
    End Interface

    ''' <summary>A clonable object that reports to an event log.</summary>
    Public MustInherit Class CMessageHandler
        Inherits CClonable

        Protected Overridable ReadOnly Property EventLog As IEventLog
            Get
                Return Nothing
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A process value of a device: name, data type, value, range, unit, text, state, error code
    ''' and transaction id. The process model calls Init(CProcessTagDesc) when it builds the tag,
    ''' Resolve (ResolveDepend) when the data of all tags is attached, and the order hooks when an
    ''' order runs. A change of the value resolves the tag again and the tags it controls.
    ''' </summary>
    Public Class CProcessTag
        Inherits CMessageHandler
        Implements IProcessObject

        Public Shared ReadOnly cInvTransID As IProcessTransId = CProcessTransId.cInvalid

        Private ReadOnly m_strName As String
        Private ReadOnly m_DataType As TypeCode
        Private m_Value As CProcessValue
        ''' <summary>The value last read from or written to the device.</summary>
        Private m_DeviceValue As CProcessValue
        Private m_Range As New CProcessRange()
        Private m_strUnit As String = String.Empty
        Private m_strErrorText As String = String.Empty

        Protected m_Text As String = String.Empty
        Protected m_ErrorCode As CProcessTagErrorCode = CProcessTagErrorCode.NoError
        Protected m_TransId As IProcessTransId = Nothing
        ''' <summary>The tags with a depend computed from this tag (see CProcessTagDepend.AddControledDepend).</summary>
        Private m_ControledTags As List(Of CProcessTag) = Nothing
        Private m_bValueChanging As Boolean = False

        Public Sub New(ByVal astrName As String, ByVal aTransId As IProcessTransId)
            Me.New(astrName, TypeCode.Empty, Nothing)
            m_TransId = aTransId
        End Sub

        ''' <summary>aContext is the caller's global data; the library only passes it here.</summary>
        Public Sub New(ByVal astrName As String, ByVal aDataType As TypeCode, ByVal aContext As Object)
            m_strName = If(astrName, String.Empty)
            m_DataType = aDataType
            m_Value = New CProcessValue(aDataType)
            m_DeviceValue = m_Value
        End Sub

        ''' <summary>Copy constructor: values and transaction id are copied, the range is shared.</summary>
        Public Sub New(ByVal aTag As CProcessTag)
            m_strName = aTag.m_strName
            m_DataType = aTag.m_DataType
            m_Value = aTag.m_Value.Clone()
            m_DeviceValue = aTag.m_DeviceValue.Clone()
            m_Range = aTag.m_Range
            m_strUnit = aTag.m_strUnit
            m_strErrorText = aTag.m_strErrorText
            m_Text = aTag.m_Text
            m_ErrorCode = aTag.m_ErrorCode
            If aTag.m_TransId IsNot Nothing Then m_TransId = aTag.m_TransId.Clone()
        End Sub

        Public ReadOnly Property Name As String Implements IProcessObject.Name
            Get
                Return m_strName
            End Get
        End Property

        Public ReadOnly Property DataType As TypeCode
            Get
                Return m_DataType
            End Get
        End Property

        Public ReadOnly Property Value As CProcessValue
            Get
                Return m_Value
            End Get
        End Property

        Public ReadOnly Property TimeStamp As Date
            Get
                Return m_Value.TimeStamp
            End Get
        End Property

        Public ReadOnly Property Range As CProcessRange
            Get
                Return m_Range
            End Get
        End Property

        Public ReadOnly Property Unit As String
            Get
                Return m_strUnit
            End Get
        End Property

        Public ReadOnly Property Text As String
            Get
                Return m_Text
            End Get
        End Property

        Public Property ErrorText As String
            Get
                Return m_strErrorText
            End Get
            Set(ByVal Value As String)
                m_strErrorText = If(Value, String.Empty)
            End Set
        End Property

        Public ReadOnly Property ErrorCode As CProcessTagErrorCode
            Get
                Return m_ErrorCode
            End Get
        End Property

        ''' <summary>Changed: the value differs from the device's; violated: a value outside the range.</summary>
        Public ReadOnly Property State As CProcessTagState
            Get
                Return New CProcessTagState(m_Value <> m_DeviceValue, Not m_Value.IsEmpty AndAlso Not CheckRange(m_Value))
            End Get
        End Property

        Public Property TransId As IProcessTransId
            Get
                Return m_TransId
            End Get
            Set(ByVal Value As IProcessTransId)
                m_TransId = Value
            End Set
        End Property

        Public ReadOnly Property IsValidTransId As Boolean
            Get
                Return m_TransId IsNot Nothing AndAlso m_TransId.IsValid
            End Get
        End Property

        Public Overridable ReadOnly Property IsReadable As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overridable ReadOnly Property IsWriteable As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>Sets the value; False when it equals the current one and abForced is not set.</summary>
        Public Function SetValue(ByVal aValue As CProcessValue, ByVal abForced As Boolean) As Boolean
            If aValue Is Nothing Then Return False
            If Not abForced AndAlso aValue = m_Value Then Return False
            m_Value = aValue
            ValueChanged()
            Return True
        End Function

        Friend Sub AddControledTag(ByVal aTag As CProcessTag)
            If m_ControledTags Is Nothing Then m_ControledTags = New List(Of CProcessTag)
            If aTag IsNot Me AndAlso Not m_ControledTags.Contains(aTag) Then m_ControledTags.Add(aTag)
        End Sub

        ''' <summary>Resolves the tag again, then each tag it controls; a change that this brings about for the tag itself is not followed again.</summary>
        Private Sub ValueChanged()
            If m_bValueChanging Then Return
            m_bValueChanging = True
            Try
                Resolve()
                If m_ControledTags Is Nothing Then Return
                For Each aTag As CProcessTag In m_ControledTags
                    aTag.Resolve()
                Next
            Finally
                m_bValueChanging = False
            End Try
        End Sub

        Public Sub ClearError()
            m_ErrorCode = CProcessTagErrorCode.NoError
            m_strErrorText = String.Empty
        End Sub

        ''' <summary>True for a value inside the range; an empty value never passes.</summary>
        Public Function CheckRange(ByVal aValue As CProcessValue) As Boolean
            If aValue Is Nothing OrElse aValue.IsEmpty Then Return False
            Return m_Range.IsBetween(aValue)
        End Function

        ''' <summary>CheckRange, and inside aInterval unless that is empty.</summary>
        Public Function CheckRange(ByVal aValue As CProcessValue, ByVal aInterval As CValueInterval) As Boolean
            If Not CheckRange(aValue) Then Return False
            Return aInterval Is Nothing OrElse aInterval.IsEmpty OrElse aInterval.Contains(aValue)
        End Function

        ''' <summary>The value the history keeps for the client; Nothing without a history.</summary>
        Public Function GetValue(ByVal astrClient As String, ByVal aHistory As IProcessHistory) As CProcessValue
            If aHistory Is Nothing Then Return Nothing
            Return aHistory.GetValue(Me, astrClient)
        End Function

        ''' <summary>The provider's clone of this tag (the same object for every request).</summary>
        Public Function Clone(ByVal aProvider As ICloneProvider) As CProcessTag
            Return DirectCast(CCloneProxy.SelfCloneOf(aProvider, Me), CProcessTag)
        End Function

        ''' <summary>Called by the process model once the tag is made from its description.</summary>
        Public Overridable Overloads Function Init(ByVal aTagDesc As CProcessTagDesc) As Boolean
            Return aTagDesc IsNot Nothing
        End Function

        ''' <summary>Gives the new value, range and unit; False when there is nothing to resolve.</summary>
        Public Overridable Function ResolveDepend(ByRef aNewValue As CProcessValue, ByRef aNewRange As CProcessRange, ByRef astrNewUnit As String) As Boolean
            Return False
        End Function

        ''' <summary>Runs ResolveDepend and takes over the value, range and unit it gives.</summary>
        Public Function Resolve() As Boolean
            Dim aNewValue As CProcessValue = m_Value
            Dim aNewRange As CProcessRange = m_Range
            Dim strNewUnit As String = m_strUnit
            If Not ResolveDepend(aNewValue, aNewRange, strNewUnit) Then Return False
            If aNewValue IsNot Nothing Then m_Value = aNewValue
            If aNewRange IsNot Nothing Then m_Range = aNewRange
            m_strUnit = If(strNewUnit, String.Empty)
            Return True
        End Function

        ''' <summary>Asked before the order reaches the device; False keeps the tag out of it.</summary>
        Public Overridable Function ConfirmOrder(ByVal aOrder As CProcessOrder, ByVal anPos As Integer) As Boolean
            Return True
        End Function

        ''' <summary>After the device answered: takes the order's error code for the tag.</summary>
        Public Overridable Sub OrderCompleted(ByVal aOrder As CProcessOrder, ByVal anPos As Integer)
            m_ErrorCode = aOrder.GetErrorCode(anPos)
        End Sub

        ''' <summary>After all tags of the order are completed.</summary>
        Public Overridable Sub ResponseOrder(ByVal aOrder As CProcessOrder, ByVal anPos As Integer)
        End Sub

        ''' <summary>The device's value for the tag (read or written); abTakeOver also makes it the tag's value.</summary>
        Friend Sub SetDeviceValue(ByVal aValue As CProcessValue, ByVal abTakeOver As Boolean)
            If m_DataType <> TypeCode.Empty AndAlso aValue.DataType <> m_DataType Then aValue = New CProcessValue(aValue, m_DataType)
            m_DeviceValue = aValue
            If abTakeOver Then SetValue(aValue, False)
        End Sub
    End Class

    ''' <summary>The description a tag is made from (see CProcessBlockDesc.GetTagDesc).</summary>
    Public Class CProcessTagDesc
        ''' <summary>Set when the description stands for a clone.</summary>
        Public Property CloneProvider As ICloneProvider
    End Class

    ''' <summary>The data a block's data source gives a tag (see CProcessBlockData.CreateTagData).</summary>
    Public Class CProcessTagData
        ''' <summary>
        ''' Hands the data to the tag, which is the tag anIndex of its block (CProcessBlock.Tags);
        ''' the process model resolves the tag afterwards.
        ''' </summary>
        Public Overridable Function Attach(ByVal aTag As CProcessTag, ByVal anIndex As Integer) As Boolean
            Return True
        End Function
    End Class

    ''' <summary>A growing list of process objects.</summary>
    Public Class CProcessObjectList
        Inherits List(Of IProcessObject)
    End Class

    ''' <summary>A list of process objects filled from a CProcessObjectList.</summary>
    Public Class CProcessObjectArray
        Protected ReadOnly m_Objects As New List(Of IProcessObject)

        ''' <summary>Takes the objects of aList, after the present ones when abAppend is set.</summary>
        Public Sub Create(ByVal aList As CProcessObjectList, ByVal abAppend As Boolean)
            If Not abAppend Then m_Objects.Clear()
            If aList IsNot Nothing Then m_Objects.AddRange(aList)
        End Sub

        ''' <summary>Makes room for anCount objects, keeping the present ones when abAppend is set.</summary>
        Public Sub Alloc(ByVal anCount As Integer, ByVal abAppend As Boolean)
            If Not abAppend Then m_Objects.Clear()
            m_Objects.Capacity = Math.Max(m_Objects.Capacity, m_Objects.Count + anCount)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_Objects.Count
            End Get
        End Property
    End Class

    Public Class CProcessTagList
        Inherits CProcessObjectArray

        Public Sub Add(ByVal aTag As CProcessTag)
            m_Objects.Add(aTag)
        End Sub

        Default Public ReadOnly Property Item(ByVal anIndex As Integer) As CProcessTag
            Get
                Return DirectCast(m_Objects(anIndex), CProcessTag)
            End Get
        End Property

        ''' <summary>The index of the tag with that name, -1 when there is none.</summary>
        Public Function Find(ByVal astrName As String) As Integer
            Return m_Objects.FindIndex(Function(x) x.Name = astrName)
        End Function
    End Class

    ''' <summary>Keeps values of tags per client.</summary>
    Public Interface IProcessHistory
        ''' <summary>The value kept for the client (CProcessHistoryClient.AnyClient: the latest of any); Nothing when none.</summary>
        Function GetValue(ByVal aTag As CProcessTag, ByVal astrClient As String) As CProcessValue
    End Interface

    Public NotInheritable Class CProcessHistoryClient
        ''' <summary>The client key used when no client is given.</summary>
        Public Shared ReadOnly EmptyKey As String = String.Empty
        ''' <summary>Asks for the value of any client.</summary>
        Public Shared ReadOnly AnyClient As String = "*"

        Private Sub New()
        End Sub
    End Class

#Region " Selection conditions "

    ''' <summary>Selects process objects; an empty condition selects every object.</summary>
    Public Interface IProcessObjectSelectCondition
        ReadOnly Property IsEmpty As Boolean
        Function Execute(ByVal aObject As IProcessObject) As Boolean
    End Interface

    Public Class CRegExPattern
        ''' <summary>Matches everything.</summary>
        Public Shared ReadOnly All As New CRegExPattern(".*")

        Private ReadOnly m_strPattern As String

        Public Sub New(ByVal astrPattern As String)
            m_strPattern = If(astrPattern, String.Empty)
        End Sub

        ''' <summary>A pattern that matches text holding any of the characters; no characters give All.</summary>
        Public Shared Function FormatClass(ByVal astrChars As String) As CRegExPattern
            If String.IsNullOrEmpty(astrChars) Then Return All
            Return New CRegExPattern("[" & Regex.Escape(astrChars).Replace("]", "\]").Replace("-", "\-") & "]")
        End Function

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return m_strPattern = String.Empty
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return m_strPattern
        End Function
    End Class

    ''' <summary>Selects objects whose name matches a regular expression.</summary>
    Public Class CProcessSelectRegEx
        Implements IProcessObjectSelectCondition

        Private ReadOnly m_Pattern As CRegExPattern

        Public Sub New(ByVal aPattern As CRegExPattern)
            m_Pattern = If(aPattern, New CRegExPattern(String.Empty))
        End Sub

        Public Sub New(ByVal astrPattern As String)
            Me.New(New CRegExPattern(astrPattern))
        End Sub

        Public Overridable ReadOnly Property IsEmpty As Boolean Implements IProcessObjectSelectCondition.IsEmpty
            Get
                Return m_Pattern.IsEmpty
            End Get
        End Property

        Public Overridable Function Execute(ByVal aObject As IProcessObject) As Boolean Implements IProcessObjectSelectCondition.Execute
            Return IsMatch(aObject.Name)
        End Function

        ''' <summary>True when the pattern is found in the text (an empty pattern matches all).</summary>
        Protected Function IsMatch(ByVal astrText As String) As Boolean
            If m_Pattern.IsEmpty Then Return True
            Return Regex.IsMatch(If(astrText, String.Empty), m_Pattern.ToString())
        End Function
    End Class

    Public Class CProcessSelectAnd
        Implements IProcessObjectSelectCondition

        Private ReadOnly m_Left As IProcessObjectSelectCondition
        Private ReadOnly m_Right As IProcessObjectSelectCondition

        Public Sub New(ByVal aLeft As IProcessObjectSelectCondition, ByVal aRight As IProcessObjectSelectCondition)
            m_Left = aLeft
            m_Right = aRight
        End Sub

        Public ReadOnly Property IsEmpty As Boolean Implements IProcessObjectSelectCondition.IsEmpty
            Get
                Return IsNone(m_Left) AndAlso IsNone(m_Right)
            End Get
        End Property

        Public Function Execute(ByVal aObject As IProcessObject) As Boolean Implements IProcessObjectSelectCondition.Execute
            Return (IsNone(m_Left) OrElse m_Left.Execute(aObject)) AndAlso (IsNone(m_Right) OrElse m_Right.Execute(aObject))
        End Function

        Friend Shared Function IsNone(ByVal aCondition As IProcessObjectSelectCondition) As Boolean
            Return aCondition Is Nothing OrElse aCondition.IsEmpty
        End Function
    End Class

    Public Class CProcessSelectNot
        Implements IProcessObjectSelectCondition

        Private ReadOnly m_Condition As IProcessObjectSelectCondition

        Public Sub New(ByVal aCondition As IProcessObjectSelectCondition)
            m_Condition = aCondition
        End Sub

        ''' <summary>The negation of an empty condition is empty too.</summary>
        Public ReadOnly Property IsEmpty As Boolean Implements IProcessObjectSelectCondition.IsEmpty
            Get
                Return CProcessSelectAnd.IsNone(m_Condition)
            End Get
        End Property

        Public Function Execute(ByVal aObject As IProcessObject) As Boolean Implements IProcessObjectSelectCondition.Execute
            Return Not m_Condition.Execute(aObject)
        End Function
    End Class

#End Region

End Namespace
