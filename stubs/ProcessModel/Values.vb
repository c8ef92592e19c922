' Stand-in for the outside library ICS.Libraries.ProcessModel (not available): process values,
' ranges, keys, tag states and error codes.

Imports System.Globalization
Imports ICS.Libraries.Core

Namespace ICS.Libraries.ProcessModel

    ''' <summary>
    ''' A typed value (CVariantValue) with a time stamp. A null value is empty and reads "#NDEF#";
    ''' the shared Empty is the value "not defined" and keeps no time stamp.
    ''' </summary>
    Public Class CProcessValue
        Inherits CVariantValue

        Friend Const NDEF As String = "#NDEF#"

        Public Shared ReadOnly Empty As New CProcessValue()

        Private m_TimeStamp As Date = Date.MinValue

        Public Sub New()
        End Sub

        Public Sub New(ByVal aType As TypeCode)
            MyBase.New(aType)
        End Sub

        ''' <summary>A copy of a CVariantValue (type and time stamp kept), or any object in its own type.</summary>
        Public Sub New(ByVal aValue As Object)
            Me.New(aValue, If(TypeOf aValue Is CVariantValue, DirectCast(aValue, CVariantValue).DataType, TypeCode.Empty))
        End Sub

        Public Sub New(ByVal aValue As Object, ByVal aType As TypeCode)
            MyBase.New(aValue, aType)
            If TypeOf aValue Is CProcessValue Then m_TimeStamp = DirectCast(aValue, CProcessValue).m_TimeStamp
        End Sub

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return IsNull
            End Get
        End Property

        Public Property TimeStamp As Date
            Get
                Return m_TimeStamp
            End Get
            Set(ByVal Value As Date)
                If Me IsNot Empty Then m_TimeStamp = Value
            End Set
        End Property

        Public ReadOnly Property HasTimeStamp As Boolean
            Get
                Return m_TimeStamp <> Date.MinValue
            End Get
        End Property

        Public Sub TouchUTC()
            TimeStamp = Date.UtcNow
        End Sub

        Public Function Clone() As CProcessValue
            Return New CProcessValue(Me)
        End Function

        Public Overrides Function ToString() As String
            If IsNull Then Return NDEF
            Return MyBase.ToString()
        End Function

        ''' <summary>The value as invariant text; floating point values with all their digits.</summary>
        Public ReadOnly Property ToPrecisionString As String
            Get
                Dim aValue As Object = Nothing
                If Not GetValue(aValue) Then Return String.Empty
                If TypeOf aValue Is Double Then Return DirectCast(aValue, Double).ToString("R", CultureInfo.InvariantCulture)
                If TypeOf aValue Is Single Then Return DirectCast(aValue, Single).ToString("R", CultureInfo.InvariantCulture)
                Return ToAnsiString()
            End Get
        End Property

        Public Shared Function MinValue(ByVal aType As TypeCode) As CProcessValue
            Return Limit(aType, "MinValue")
        End Function

        Public Shared Function MaxValue(ByVal aType As TypeCode) As CProcessValue
            Return Limit(aType, "MaxValue")
        End Function

        Private Shared Function Limit(ByVal aType As TypeCode, ByVal astrField As String) As CProcessValue
            Dim aSystemType As Type = Type.GetType("System." & aType.ToString())
            Dim aField As Reflection.FieldInfo = If(aSystemType Is Nothing, Nothing, aSystemType.GetField(astrField))
            If aField Is Nothing Then Return Empty
            Return New CProcessValue(aField.GetValue(Nothing), aType)
        End Function

        ''' <summary>The larger of the two (numeric where both convert to Double, else by invariant text).</summary>
        Public Shared Function Max(ByVal aValue1 As CProcessValue, ByVal aValue2 As CProcessValue) As CProcessValue
            If aValue1 Is Nothing OrElse aValue1.IsNull Then Return aValue2
            If aValue2 Is Nothing OrElse aValue2.IsNull Then Return aValue1
            Return If(Compare(aValue2, aValue1) > 0, aValue2, aValue1)
        End Function

        ''' <summary>A string value gets the prefix "0x" (hex text); other values are returned as they are.</summary>
        Public Shared Function AddHexPrefix(ByVal aValue As CProcessValue) As CProcessValue
            If aValue Is Nothing OrElse Not aValue.IsString OrElse aValue.IsNull Then Return aValue
            Dim strValue As String = aValue.ToString().Trim()
            If strValue.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then Return aValue
            Return New CProcessValue("0x" & strValue, TypeCode.String)
        End Function

        Friend Shared Function Compare(ByVal aValue1 As CProcessValue, ByVal aValue2 As CProcessValue) As Integer
            Dim d1, d2 As Double
            If aValue1.GetConvertValue(d1) = eConvertValue.Ok AndAlso aValue2.GetConvertValue(d2) = eConvertValue.Ok Then Return d1.CompareTo(d2)
            Return String.CompareOrdinal(aValue1.ToAnsiString(), aValue2.ToAnsiString())
        End Function

        ''' <summary>Same data type and value (see CVariantValue.Equals).</summary>
        Public Shared Operator =(ByVal aValue1 As CProcessValue, ByVal aValue2 As CProcessValue) As Boolean
            If aValue1 Is Nothing OrElse aValue2 Is Nothing Then Return aValue1 Is aValue2
            Return aValue1.Equals(aValue2)
        End Operator

        Public Shared Operator <>(ByVal aValue1 As CProcessValue, ByVal aValue2 As CProcessValue) As Boolean
            Return Not (aValue1 = aValue2)
        End Operator

    End Class

    ''' <summary>One interval of a range; a Nothing bound is open.</summary>
    Public Class CValueInterval
        Public Shared ReadOnly Empty As New CValueInterval(Nothing, Nothing)

        Private ReadOnly m_Min As CProcessValue
        Private ReadOnly m_Max As CProcessValue

        Public Sub New(ByVal aMin As CProcessValue, ByVal aMax As CProcessValue)
            m_Min = aMin
            m_Max = aMax
        End Sub

        Public ReadOnly Property Min As CProcessValue
            Get
                Return m_Min
            End Get
        End Property

        Public ReadOnly Property Max As CProcessValue
            Get
                Return m_Max
            End Get
        End Property

        ''' <summary>No bound at all: the interval does not restrict.</summary>
        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return IsOpen(m_Min) AndAlso IsOpen(m_Max)
            End Get
        End Property

        Public Function Contains(ByVal aValue As CProcessValue) As Boolean
            If aValue Is Nothing OrElse aValue.IsNull Then Return False
            If Not IsOpen(m_Min) AndAlso CProcessValue.Compare(aValue, m_Min) < 0 Then Return False
            If Not IsOpen(m_Max) AndAlso CProcessValue.Compare(aValue, m_Max) > 0 Then Return False
            Return True
        End Function

        Friend Shared Function IsOpen(ByVal aBound As CProcessValue) As Boolean
            Return aBound Is Nothing OrElse aBound.IsNull
        End Function

        Public Overrides Function ToString() As String
            Return If(IsOpen(m_Min), String.Empty, m_Min.ToAnsiString()) & ".." & If(IsOpen(m_Max), String.Empty, m_Max.ToAnsiString())
        End Function
    End Class

    ''' <summary>
    ''' A range of allowed values: a list of intervals, written "min..max" and separated by ",".
    ''' A range without intervals does not restrict (IsEmpty and IsTotal).
    ''' </summary>
    Public Class CProcessRange
        Private ReadOnly m_Intervals As New List(Of CValueInterval)
        Private m_Type As TypeCode = TypeCode.Empty

        Public Sub New()
        End Sub

        Public Sub New(ByVal aLower As CProcessValue, ByVal aUpper As CProcessValue)
            m_Intervals.Add(New CValueInterval(aLower, aUpper))
            If aLower IsNot Nothing Then m_Type = aLower.DataType
        End Sub

        ''' <summary>The range of the text in aType; text that does not parse gives a range without intervals.</summary>
        Public Shared Function Parse(ByVal astrRange As String, ByVal astrSeparator As String, ByVal aType As TypeCode) As CProcessRange
            Dim aRange As CProcessRange = TryParse(astrRange, astrSeparator, aType)
            If aRange Is Nothing Then aRange = New CProcessRange() With {.m_Type = aType}
            Return aRange
        End Function

        Public Shared Function Parse(ByVal astrRange As String, ByVal aType As TypeCode) As CProcessRange
            Return Parse(astrRange, "..", aType)
        End Function

        ''' <summary>Nothing when a bound does not convert to aType.</summary>
        Public Shared Function TryParse(ByVal astrRange As String, ByVal aType As TypeCode) As CProcessRange
            Return TryParse(astrRange, "..", aType)
        End Function

        Private Shared Function TryParse(ByVal astrRange As String, ByVal astrSeparator As String, ByVal aType As TypeCode) As CProcessRange
            Dim aRange As New CProcessRange() With {.m_Type = aType}
            If astrRange Is Nothing OrElse astrRange.Trim() = String.Empty OrElse astrRange = CProcessValue.NDEF Then Return aRange
            For Each strPart As String In astrRange.Split(","c)
                Dim nSep As Integer = strPart.IndexOf(astrSeparator, StringComparison.Ordinal)
                Dim strMin As String = If(nSep = -1, strPart, strPart.Substring(0, nSep))
                Dim strMax As String = If(nSep = -1, strPart, strPart.Substring(nSep + astrSeparator.Length))
                Dim aMin As CProcessValue = Nothing, aMax As CProcessValue = Nothing
                If Not ParseBound(strMin, aType, aMin) OrElse Not ParseBound(strMax, aType, aMax) Then Return Nothing
                aRange.m_Intervals.Add(New CValueInterval(aMin, aMax))
            Next
            Return aRange
        End Function

        Private Shared Function ParseBound(ByVal astrBound As String, ByVal aType As TypeCode, ByRef aBound As CProcessValue) As Boolean
            astrBound = astrBound.Trim()
            If astrBound = String.Empty Then Return True
            aBound = New CProcessValue(astrBound, aType)
            Return Not aBound.IsNull
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return m_Intervals.Count
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return m_Intervals.Count = 0
            End Get
        End Property

        ''' <summary>Every value is allowed: no interval, or one without bounds.</summary>
        Public ReadOnly Property IsTotal As Boolean
            Get
                Return m_Intervals.Count = 0 OrElse m_Intervals.Exists(Function(x) x.IsEmpty)
            End Get
        End Property

        ''' <summary>The lower bound of interval anIndex; an open bound gives the data type's minimum.</summary>
        Public Function GetMin(ByVal anIndex As Integer) As CProcessValue
            Dim aMin As CProcessValue = m_Intervals(anIndex).Min
            Return If(CValueInterval.IsOpen(aMin), CProcessValue.MinValue(m_Type), aMin)
        End Function

        Public Function GetMax(ByVal anIndex As Integer) As CProcessValue
            Dim aMax As CProcessValue = m_Intervals(anIndex).Max
            Return If(CValueInterval.IsOpen(aMax), CProcessValue.MaxValue(m_Type), aMax)
        End Function

        Public ReadOnly Property AbsoluteMin As CProcessValue
            Get
                Dim aResult As CProcessValue = Nothing
                For i As Integer = 0 To Count - 1
                    If CValueInterval.IsOpen(m_Intervals(i).Min) Then Return CProcessValue.MinValue(m_Type)
                    If aResult Is Nothing OrElse CProcessValue.Compare(m_Intervals(i).Min, aResult) < 0 Then aResult = m_Intervals(i).Min
                Next
                Return If(aResult, CProcessValue.MinValue(m_Type))
            End Get
        End Property

        Public ReadOnly Property AbsoluteMax As CProcessValue
            Get
                Dim aResult As CProcessValue = Nothing
                For i As Integer = 0 To Count - 1
                    If CValueInterval.IsOpen(m_Intervals(i).Max) Then Return CProcessValue.MaxValue(m_Type)
                    If aResult Is Nothing OrElse CProcessValue.Compare(m_Intervals(i).Max, aResult) > 0 Then aResult = m_Intervals(i).Max
                Next
                Return If(aResult, CProcessValue.MaxValue(m_Type))
            End Get
        End Property

        ''' <summary>True when an interval holds the value; a range without intervals holds every value.</summary>
        Public Function IsBetween(ByVal aValue As CProcessValue) As Boolean
            If m_Intervals.Count = 0 Then Return True
            Return m_Intervals.Exists(Function(x) x.IsEmpty OrElse x.Contains(aValue))
        End Function

        Public Overrides Function ToString() As String
            Return String.Join(",", m_Intervals)
        End Function
    End Class

    ''' <summary>
    ''' The key of a block or group: name and id. Key, NameId and ToString are the name, or
    ''' "name|id" with an id; New(NameId) rebuilds the key.
    ''' </summary>
    Public Class CProcessKey
        Private Const SEPARATOR As Char = "|"c

        Public Shared ReadOnly cEmptyKey As New CProcessKey(String.Empty)

        Private ReadOnly m_strName As String
        Private ReadOnly m_strId As String

        Public Sub New(ByVal astrNameId As String)
            astrNameId = If(astrNameId, String.Empty)
            Dim nSep As Integer = astrNameId.IndexOf(SEPARATOR)
            m_strName = If(nSep = -1, astrNameId, astrNameId.Substring(0, nSep))
            m_strId = If(nSep = -1, String.Empty, astrNameId.Substring(nSep + 1))
        End Sub

        Public Sub New(ByVal astrName As String, ByVal astrId As String, ByVal astrText As String)
            m_strName = If(astrName, String.Empty)
            m_strId = If(astrId, String.Empty)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return m_strName
            End Get
        End Property

        Public ReadOnly Property NameId As String
            Get
                If m_strId = String.Empty Then Return m_strName
                Return m_strName & SEPARATOR & m_strId
            End Get
        End Property

        Public ReadOnly Property Key As String
            Get
                Return NameId
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return NameId
        End Function
    End Class

    ''' <summary>The state of a tag's value: changed against the device, or outside the range.</summary>
    Public Class CProcessTagState
        Private ReadOnly m_bChanged As Boolean
        Private ReadOnly m_bViolated As Boolean

        Public Sub New(ByVal abChanged As Boolean, ByVal abViolated As Boolean)
            m_bChanged = abChanged
            m_bViolated = abViolated
        End Sub

        Public ReadOnly Property IsChanged As Boolean
            Get
                Return m_bChanged
            End Get
        End Property

        Public ReadOnly Property IsViolated As Boolean
            Get
                Return m_bViolated
            End Get
        End Property
    End Class

    ''' <summary>The result of a tag's last order; compare the shared instances with Is.</summary>
    Public Class CProcessTagErrorCode
        Private Enum eCode
            None
            Command
            Communication
            Device
            Unknown
        End Enum

        Public Shared ReadOnly NoError As New CProcessTagErrorCode(eCode.None)
        ''' <summary>The order was refused for the tag (ConfirmOrder).</summary>
        Public Shared ReadOnly CommandError As New CProcessTagErrorCode(eCode.Command)
        ''' <summary>No device was reached.</summary>
        Public Shared ReadOnly CommunicationError As New CProcessTagErrorCode(eCode.Communication)
        ''' <summary>The device refused the read or write.</summary>
        Public Shared ReadOnly DeviceError As New CProcessTagErrorCode(eCode.Device)
        Public Shared ReadOnly UnknownError As New CProcessTagErrorCode(eCode.Unknown)

        Private ReadOnly m_eCode As eCode

        Private Sub New(ByVal aCode As eCode)
            m_eCode = aCode
        End Sub

        Public ReadOnly Property IsFailed As Boolean
            Get
                Return m_eCode <> eCode.None
            End Get
        End Property

        Public ReadOnly Property IsCommandError As Boolean
            Get
                Return m_eCode = eCode.Command
            End Get
        End Property

        Public ReadOnly Property IsCommunicationError As Boolean
            Get
                Return m_eCode = eCode.Communication
            End Get
        End Property

        Public ReadOnly Property IsDeviceError As Boolean
            Get
                Return m_eCode = eCode.Device
            End Get
        End Property
    End Class

    ''' <summary>The view attributes of a parameter; the values are the indices of the data model's parameter view properties.</summary>
    Public NotInheritable Class CParamProperties
        Public Enum eAttributes
            atVisible = 0
            atLocked = 1
            atRead = 2
            atWrite = 3
            atNonpersistent = 4
            atModified = 5
            atInvalid = 6
        End Enum

        Private Sub New()
        End Sub
    End Class

End Namespace
