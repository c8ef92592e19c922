' Stand-in for the outside library ICS.Libraries.Core (not available): the small helper types the
' data model uses (bitmask, delimited list, tri-state, nullable contract, delegating comparer).
' The cloning contract is in Cloning.vb, CVariantValue in CVariantValue.vb.

Namespace ICS.Libraries.Core

    ''' <summary>A set of up to 64 flags; bit n has the value 2^n.</summary>
    Public Class CBitmask
        Private m_nBits As Long = 0

        ''' <summary>
        ''' Reads a mask written as a decimal number ("5" sets bits 0 and 2) or as hex with a
        ''' "0x" prefix ("0x5"). Empty or unreadable text gives a mask with no bit set.
        ''' </summary>
        Public Shared Function Parse(ByVal astrMask As String) As CBitmask
            Dim aMask As New CBitmask
            Dim strMask As String = If(astrMask, String.Empty).Trim()
            If strMask.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then
                Long.TryParse(strMask.Substring(2), Globalization.NumberStyles.AllowHexSpecifier, Globalization.CultureInfo.InvariantCulture, aMask.m_nBits)
            Else
                Long.TryParse(strMask, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, aMask.m_nBits)
            End If
            Return aMask
        End Function

        Public Function IsSet(ByVal anBit As Integer) As Boolean
            If anBit < 0 OrElse anBit > 63 Then Return False
            Return ((m_nBits >> anBit) And 1L) <> 0
        End Function

        Public Sub [Set](ByVal anBit As Integer, ByVal abValue As Boolean)
            If anBit < 0 OrElse anBit > 63 Then Throw New ArgumentOutOfRangeException("anBit")
            If abValue Then
                m_nBits = m_nBits Or (1L << anBit)
            Else
                m_nBits = m_nBits And Not (1L << anBit)
            End If
        End Sub

        Public Sub Clear()
            m_nBits = 0
        End Sub
    End Class

    ''' <summary>An ordered list of strings, read back by index.</summary>
    Public Class CDelimitList
        Inherits List(Of String)

        Public Function GetAt(ByVal anIndex As Integer) As String
            Return Me(anIndex)
        End Function
    End Class

    ''' <summary>
    ''' A Boolean that may also be unset. The three states are the shared instances TRUE, FALSE
    ''' and NULL, so they can be compared with Is.
    ''' </summary>
    Public NotInheritable Class CTriState
        Public Shared ReadOnly [TRUE] As New CTriState(1)
        Public Shared ReadOnly [FALSE] As New CTriState(0)
        Public Shared ReadOnly NULL As New CTriState(-1)

        Private ReadOnly m_nState As Integer

        Private Sub New(ByVal anState As Integer)
            m_nState = anState
        End Sub

        Public ReadOnly Property IsNull As Boolean
            Get
                Return m_nState = -1
            End Get
        End Property

        Public ReadOnly Property IsTrue As Boolean
            Get
                Return m_nState = 1
            End Get
        End Property

        Public ReadOnly Property IsFalse As Boolean
            Get
                Return m_nState = 0
            End Get
        End Property

        ''' <summary>True when the state is set and equals abValue; NULL equals neither.</summary>
        Public Overloads Function Equals(ByVal abValue As Boolean) As Boolean
            Return If(abValue, IsTrue, IsFalse)
        End Function
    End Class

    ''' <summary>An object that may be null (not constructed) and can be built or dropped.</summary>
    Public Interface INullableType
        ReadOnly Property IsNull As Boolean
        Function Construct() As Boolean
        Sub Destruct()
    End Interface

    ''' <summary>An IComparer(Of T) that hands the comparison to a delegate.</summary>
    Public Class CDelegatorComparer(Of T)
        Implements IComparer(Of T)

        Private ReadOnly m_Compare As Comparison(Of T)

        Public Sub New(ByVal aCompare As Comparison(Of T))
            If aCompare Is Nothing Then Throw New ArgumentNullException("aCompare")
            m_Compare = aCompare
        End Sub

        Public Function Compare(ByVal x As T, ByVal y As T) As Integer Implements IComparer(Of T).Compare
            Return m_Compare(x, y)
        End Function

        ''' <summary>True when both are Nothing, or both are set and aComparer finds them equal.</summary>
        Public Shared Function IsEqual(ByVal x As T, ByVal y As T, ByVal aComparer As IComparer(Of T)) As Boolean
            If x Is Nothing OrElse y Is Nothing Then Return x Is Nothing AndAlso y Is Nothing
            Return aComparer.Compare(x, y) = 0
        End Function
    End Class

End Namespace
