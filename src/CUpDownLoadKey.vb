' Holds a key made of three integers and orders keys by OrderID, then ParamID, then ComRefID,
' through one shared comparer. Inc derives a following key that keeps OrderID and ParamID and
' steps only ComRefID.
Option Strict On
Option Explicit On 

Imports ICS.Libraries.Core
Imports System.Collections

''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
Public Class CUpDownLoadKey

    ''' <summary>
    ''' Shared by every comparison in the Comparer delegate below. The fields compared are integers,
    ''' so the culture does not change the result and ordering is plain numeric.
    ''' </summary>
    Private Shared m_Comparer As Comparer = _
        New Comparer(System.Globalization.CultureInfo.InvariantCulture)

    Public Property OrderID() As Integer
        Get
            Return m_nOrderID
        End Get
        Set(ByVal value As Integer)
            m_nOrderID = value
        End Set
    End Property
    Private m_nOrderID As Integer

    Public Property ParamID() As Integer
        Get
            Return m_nParamID
        End Get
        Set(ByVal value As Integer)
            m_nParamID = value
        End Set
    End Property
    Private m_nParamID As Integer

    Public Property ComRefID() As Integer
        Get
            Return m_nComRefID
        End Get
        Set(ByVal value As Integer)
            m_nComRefID = value
        End Set
    End Property
    Private m_nComRefID As Integer

    ''' <summary>
    ''' Compares fields in order and stops at the first difference. For example, (1,5,9) against
    ''' (1,7,0) ties on OrderID, and ParamID 5 &lt; 7 makes the result negative, so ComRefID is
    ''' never compared.
    ''' </summary>
    Public Shared ReadOnly Comparer As _
        New CDelegatorComparer(Of CUpDownLoadKey)( _
            Function(x As CUpDownLoadKey, _
                     y As CUpDownLoadKey) As Integer

                Dim lnComp As Integer = m_Comparer.Compare(x.OrderID, y.OrderID)

                If lnComp <> 0 Then

                    Return lnComp

                End If


                lnComp = m_Comparer.Compare(x.ParamID, y.ParamID)

                If lnComp <> 0 Then

                    Return lnComp

                End If

                Return m_Comparer.Compare(x.ComRefID, y.ComRefID)

            End Function)

    Public Shared Function IsEqual( _
            ByVal x As CUpDownLoadKey, _
            ByVal y As CUpDownLoadKey) As Boolean

        Return CDelegatorComparer(Of CUpDownLoadKey).IsEqual(x, y, CUpDownLoadKey.Comparer)

    End Function

    ''' <summary>
    ''' Returns a new key and leaves this one unchanged. For example, (2,3,4) gives (2,3,5), which
    ''' sorts directly after this key among keys sharing OrderID and ParamID.
    ''' </summary>
    Public Function Inc() As CUpDownLoadKey

        Dim pKey As New CUpDownLoadKey()

        pKey.OrderID = OrderID
        pKey.ParamID = ParamID
        pKey.ComRefID = ComRefID + 1

        Return pKey

    End Function

End Class
