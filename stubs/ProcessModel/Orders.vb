' Stand-in for the outside library ICS.Libraries.ProcessModel (not available): transaction ids and
' orders (the tags read from or written to the device in one transaction).

Namespace ICS.Libraries.ProcessModel

    ''' <summary>Identifies a tag towards the device.</summary>
    Public Interface IProcessTransId
        ReadOnly Property MirrorId As Integer
        Property ServerKey As String
        ReadOnly Property IsValid As Boolean
        ''' <summary>Set while an order skips the tag.</summary>
        Property Suspend As Boolean
        Function IsEqual(ByVal aTransId As IProcessTransId) As Boolean
        Function Clone() As IProcessTransId
    End Interface

    Public Class CProcessTransId
        Implements IProcessTransId

        ''' <summary>The highest mirror id handed out so far.</summary>
        Protected Friend Shared m_MaxMirrorId As Integer = 0

        ''' <summary>The invalid id (mirror id 0).</summary>
        Public Shared ReadOnly cInvalid As New CProcessTransId(0)

        Private ReadOnly m_nMirrorId As Integer
        Private m_strServerKey As String = String.Empty
        Private m_bSuspend As Boolean = False

        Public Sub New(ByVal anMirrorId As Integer)
            m_nMirrorId = anMirrorId
        End Sub

        Public Sub New(ByVal aTransId As IProcessTransId)
            m_nMirrorId = aTransId.MirrorId
            m_strServerKey = aTransId.ServerKey
        End Sub

        ''' <summary>A new valid id (the next mirror id).</summary>
        Friend Shared Function CreateNext() As CProcessTransId
            m_MaxMirrorId += 1
            Return New CProcessTransId(m_MaxMirrorId)
        End Function

        Public ReadOnly Property MirrorId As Integer Implements IProcessTransId.MirrorId
            Get
                Return m_nMirrorId
            End Get
        End Property

        Public Overridable Property ServerKey As String Implements IProcessTransId.ServerKey
            Get
                Return m_strServerKey
            End Get
            Set(ByVal Value As String)
                m_strServerKey = If(Value, String.Empty)
            End Set
        End Property

        Public Overridable ReadOnly Property IsValid As Boolean Implements IProcessTransId.IsValid
            Get
                Return m_nMirrorId <> cInvalid.m_nMirrorId
            End Get
        End Property

        Public Property Suspend As Boolean Implements IProcessTransId.Suspend
            Get
                Return m_bSuspend
            End Get
            Set(ByVal Value As Boolean)
                m_bSuspend = Value
            End Set
        End Property

        ''' <summary>Same mirror id and server key.</summary>
        Public Function IsEqual(ByVal aTransId As IProcessTransId) As Boolean Implements IProcessTransId.IsEqual
            Return aTransId IsNot Nothing AndAlso aTransId.MirrorId = MirrorId AndAlso aTransId.ServerKey = ServerKey
        End Function

        Public Overridable Function Clone() As IProcessTransId Implements IProcessTransId.Clone
            Return New CProcessTransId(DirectCast(Me, IProcessTransId))
        End Function

        Public Overrides Function ToString() As String
            Return m_nMirrorId.ToString(Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class CProcessTransIdList
        Inherits List(Of IProcessTransId)

        Public Sub New()
        End Sub

        ''' <summary>The first anCount ids of the array.</summary>
        Public Sub New(ByVal aTransIds As IProcessTransId(), ByVal anCount As Integer)
            For i As Integer = 0 To Math.Min(anCount, aTransIds.Length) - 1
                Add(aTransIds(i))
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Tags read from or written to the device in one transaction. A subclass keeps the slots
    ''' (trans id and value per tag, in the order the tags were appended); this class keeps the
    ''' tags, the direction and the error code of each slot. CProcessModel.Execute runs it.
    ''' </summary>
    Public MustInherit Class CProcessOrder
        Private Enum eDirection
            None
            Read
            Write
        End Enum

        Private ReadOnly m_Tags As New List(Of CProcessTag)
        Private ReadOnly m_ErrorCodes As New Dictionary(Of Integer, CProcessTagErrorCode)
        Private m_eDirection As eDirection = eDirection.None
        Private m_ErrorCode As CProcessTagErrorCode = CProcessTagErrorCode.NoError
        Private m_bExecuted As Boolean = False

        Protected Sub New()
        End Sub

        ''' <summary>Takes the direction of aOrder; no tags are copied.</summary>
        Protected Sub New(ByVal aOrder As CProcessOrder)
            m_eDirection = aOrder.m_eDirection
            IsSyncRegistered = aOrder.IsSyncRegistered
        End Sub

#Region " Slots (kept by the subclass) "

        Public MustOverride ReadOnly Property Count As Integer
        Public MustOverride Function GetTransId(ByVal anIndex As Integer) As IProcessTransId
        Public MustOverride ReadOnly Property TransIdList As CProcessTransIdList
        Public MustOverride Function RemoveTag(ByVal aTag As CProcessTag) As Boolean
        Public MustOverride Sub SuspendTag(ByVal aTag As CProcessTag, ByVal abSuspend As Boolean)
        Public MustOverride Function ReadProcessValue(ByVal aTag As CProcessTag) As CProcessValue
        Public MustOverride Sub WriteProcessValue(ByVal aTag As CProcessTag, ByVal aValue As CProcessValue)
        Public MustOverride Function GetProcessValue(ByVal anIndex As Integer) As CProcessValue
        Public MustOverride Sub SetProcessValue(ByVal anIndex As Integer, ByVal aValue As CProcessValue)
        ''' <summary>Adds a slot with the tag's own value.</summary>
        Protected MustOverride Function AddTag(ByVal aTag As CProcessTag) As Boolean
        ''' <summary>Adds a slot with the given value (Empty: the tag's own value).</summary>
        Protected MustOverride Function AddTagValue(ByVal aTag As CProcessTag, ByVal aValue As CProcessValue) As Boolean

#End Region

        ''' <summary>Unpacks the caller's arguments when the order starts.</summary>
        Protected Overridable Sub UnpackTransArgs(ByVal aTransArgs As Object())
        End Sub

        ''' <summary>Drops them when the order has run.</summary>
        Protected Overridable Sub ReleaseTransArgs()
        End Sub

        ''' <summary>Empties the order.</summary>
        Public Overridable Sub Clear()
            m_Tags.Clear()
            m_ErrorCodes.Clear()
        End Sub

        ''' <summary>Adds the tag (with aValue for a write, else its own value); False when the slot is refused.</summary>
        Public Function Append(ByVal aTag As CProcessTag, Optional ByVal aValue As CProcessValue = Nothing) As Boolean
            Dim bAdded As Boolean = If(aValue Is Nothing, AddTag(aTag), AddTagValue(aTag, aValue))
            If bAdded Then m_Tags.Add(aTag)
            Return bAdded
        End Function

        ''' <summary>The slot of the tag, -1 when it is not in the order.</summary>
        Public Function Find(ByVal aTag As CProcessTag) As Integer
            If aTag Is Nothing OrElse aTag.TransId Is Nothing Then Return -1
            For i As Integer = 0 To Count - 1
                If aTag.TransId.IsEqual(GetTransId(i)) Then Return i
            Next
            Return -1
        End Function

        ''' <summary>The tag of slot anIndex.</summary>
        Public Function GetTag(ByVal anIndex As Integer) As CProcessTag
            Dim aTransId As IProcessTransId = GetTransId(anIndex)
            Return m_Tags.Find(Function(x) x.TransId IsNot Nothing AndAlso x.TransId.IsEqual(aTransId))
        End Function

        Public ReadOnly Property IsRead As Boolean
            Get
                Return m_eDirection = eDirection.Read
            End Get
        End Property

        Public ReadOnly Property IsWrite As Boolean
            Get
                Return m_eDirection = eDirection.Write
            End Get
        End Property

        ''' <summary>Set for orders registered for cyclic synchronisation.</summary>
        Public Property IsSyncRegistered As Boolean

        ''' <summary>The error of the whole order (no device reached).</summary>
        Public ReadOnly Property ErrorCode As CProcessTagErrorCode
            Get
                Return m_ErrorCode
            End Get
        End Property

        Public Function GetErrorCode(ByVal anIndex As Integer) As CProcessTagErrorCode
            Dim aCode As CProcessTagErrorCode = Nothing
            If m_ErrorCodes.TryGetValue(anIndex, aCode) Then Return aCode
            Return CProcessTagErrorCode.NoError
        End Function

        Public Sub SetErrorCode(ByVal anIndex As Integer, ByVal aCode As CProcessTagErrorCode)
            m_ErrorCodes(anIndex) = aCode
        End Sub

        ''' <summary>The order has run and no slot failed.</summary>
        Public ReadOnly Property IsSucceeded As Boolean
            Get
                If Not m_bExecuted Then Return False
                For i As Integer = 0 To Count - 1
                    If GetErrorCode(i).IsFailed Then Return False
                Next
                Return True
            End Get
        End Property

        Friend Sub BeginExecute(ByVal abWrite As Boolean, ByVal aTransArgs As Object())
            m_eDirection = If(abWrite, eDirection.Write, eDirection.Read)
            m_ErrorCodes.Clear()
            m_ErrorCode = CProcessTagErrorCode.NoError
            m_bExecuted = False
            If aTransArgs IsNot Nothing Then UnpackTransArgs(aTransArgs)
        End Sub

        Friend Sub EndExecute(ByVal aErrorCode As CProcessTagErrorCode)
            m_ErrorCode = aErrorCode
            m_bExecuted = True
            ReleaseTransArgs()
        End Sub
    End Class

End Namespace
