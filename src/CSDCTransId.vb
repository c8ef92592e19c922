Imports ICS.Libraries.ProcessModel

' ********** CSDCTransId **********
Public Class [CSDCTransId]
    Inherits CProcessTransId

    ''' <summary>
    ''' With an empty key only a valid mirror id makes the id valid; see IsValid.
    ''' </summary>
    Private m_strServerKey As String = String.Empty

    Public Sub New(ByVal aCode As Integer)
        MyBase.New(aCode)
    End Sub

    Public Sub New(ByVal aTransId As IProcessTransId)
        ' Only the mirror id is taken from aTransId; the new id starts with an empty server key.
        MyBase.New(aTransId.MirrorId)
    End Sub

    Protected Sub New(ByVal aTransId As CSDCTransId)
        MyBase.New(aTransId)

        m_strServerKey = aTransId.m_strServerKey
    End Sub

    ' --------------------- public methods ---------------------

    Public Shared Function Create() As CSDCTransId
        ' Each call advances the shared counter.
        m_MaxMirrorId += 1
        Dim aTransId As New CSDCTransId(m_MaxMirrorId)
        If aTransId.IsValid Then
            Return aTransId
        End If
        Return New CSDCTransId(CProcessTransId.cInvalid.MirrorId)
    End Function

    Public Shared Function CreateFromServerKey(ByVal astrServerkey As String) As CSDCTransId
        ' Carries the invalid mirror id, so only the server key identifies it.
        Dim aTransId As New CSDCTransId(CProcessTransId.cInvalid.MirrorId)
        aTransId.ServerKey = astrServerkey
        Return aTransId
    End Function

    ' --------------------- public properties ---------------------

    Public Overrides Property ServerKey() As String
        Get
            Return m_strServerKey
        End Get
        Set(ByVal Value As String)
            m_strServerKey = Value
        End Set
    End Property

    Public Overrides ReadOnly Property IsValid() As Boolean
        Get
            ' Valid when the base id is valid or a server key is set.
            If Not MyBase.IsValid AndAlso m_strServerKey = String.Empty Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public Overrides Function Clone() As IProcessTransId
        Return New CSDCTransId(Me)
    End Function

    Public Overrides Function ToString() As String
        ' A trailing "." appears even when the server key is empty.
        Return MyBase.ToString() & "." & m_strServerKey
    End Function

End Class
