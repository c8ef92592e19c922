' Stand-in for the outside library ICS.Libraries.Core (not available): CVariantValue, a value
' with a data type (TypeCode) that converts between types. CProcessValue (ProcessModel) derives
' from it.

Imports System.Globalization

Namespace ICS.Libraries.Core

    Public Class CVariantValue

        ''' <summary>
        ''' Result of a conversion. Unknown and Error are one member: the value is null or does not
        ''' convert to the asked type.
        ''' </summary>
        Public Enum eConvertValue
            Ok = 0
            Unknown = -1
            [Error] = -1
        End Enum

        ''' <summary>The value, already in the type m_Type; Nothing means null.</summary>
        Protected m_Value As Object = Nothing
        ''' <summary>The data type; TypeCode.Empty means "no type yet".</summary>
        Protected m_Type As TypeCode = TypeCode.Empty

        Public Sub New()
        End Sub

        ''' <summary>A null value of the given type.</summary>
        Public Sub New(ByVal aType As TypeCode)
            m_Type = aType
        End Sub

        ''' <summary>
        ''' aValue (a CVariantValue gives its own value) converted to aType; with TypeCode.Empty
        ''' the type is taken from the value. The value stays null when it does not convert.
        ''' </summary>
        Public Sub New(ByVal aValue As Object, ByVal aType As TypeCode)
            If TypeOf aValue Is CVariantValue Then aValue = DirectCast(aValue, CVariantValue).m_Value
            If aType = TypeCode.Empty AndAlso aValue IsNot Nothing Then aType = Type.GetTypeCode(aValue.GetType())
            m_Type = aType
            TryConvert(aValue, aType, m_Value)
        End Sub

        Public ReadOnly Property DataType As TypeCode
            Get
                Return m_Type
            End Get
        End Property

        Public ReadOnly Property IsNull As Boolean
            Get
                Return m_Value Is Nothing
            End Get
        End Property

        Public ReadOnly Property IsString As Boolean
            Get
                Return m_Type = TypeCode.String
            End Get
        End Property

#Region " Reading the value "

        ''' <summary>The value as stored; False when it is null.</summary>
        Public Function GetValue(ByRef aValue As Object) As Boolean
            If m_Value Is Nothing Then Return False
            aValue = m_Value
            Return True
        End Function

        Public Function GetValue(ByRef anValue As Integer) As Boolean
            Return GetConvertValue(anValue) = eConvertValue.Ok
        End Function

        Public Function GetValue(ByRef abValue As Boolean) As Boolean
            Dim obj As Object = Nothing
            If Not TryConvert(m_Value, TypeCode.Boolean, obj) Then Return False
            abValue = CBool(obj)
            Return True
        End Function

        Public Function GetValue(ByRef astrValue As String) As Boolean
            If m_Value Is Nothing Then Return False
            astrValue = ToAnsiString()
            Return True
        End Function

        Public Function GetConvertValue(ByRef anValue As Integer) As eConvertValue
            Dim obj As Object = Nothing
            If Not TryConvert(m_Value, TypeCode.Int32, obj) Then Return eConvertValue.Unknown
            anValue = CInt(obj)
            Return eConvertValue.Ok
        End Function

        Public Function GetConvertValue(ByRef anValue As Long) As eConvertValue
            Dim obj As Object = Nothing
            If Not TryConvert(m_Value, TypeCode.Int64, obj) Then Return eConvertValue.Unknown
            anValue = CLng(obj)
            Return eConvertValue.Ok
        End Function

        Public Function GetConvertValue(ByRef adValue As Double) As eConvertValue
            Dim obj As Object = Nothing
            If Not TryConvert(m_Value, TypeCode.Double, obj) Then Return eConvertValue.Unknown
            adValue = CDbl(obj)
            Return eConvertValue.Ok
        End Function

#End Region

#Region " Setting the value "

        ''' <summary>Converts the text to this value's type; on failure the value is unchanged.</summary>
        Public Function SetConvertValue(ByVal astrValue As String) As eConvertValue
            Return SetConvert(astrValue)
        End Function

        ''' <summary>Takes aValue's value converted to this value's type; on failure nothing changes.</summary>
        Public Function SetConvertValue(ByVal aValue As CVariantValue) As eConvertValue
            If aValue Is Nothing Then Return eConvertValue.Unknown
            Return SetConvert(aValue.m_Value)
        End Function

        Private Function SetConvert(ByVal aValue As Object) As eConvertValue
            Dim aType As TypeCode = m_Type
            If aType = TypeCode.Empty AndAlso aValue IsNot Nothing Then aType = Type.GetTypeCode(aValue.GetType())
            Dim obj As Object = Nothing
            If Not TryConvert(aValue, aType, obj) Then Return eConvertValue.Unknown
            m_Type = aType
            m_Value = obj
            Return eConvertValue.Ok
        End Function

#End Region

#Region " Text "

        ''' <summary>The value as text in the current culture; "" when null.</summary>
        Public Overrides Function ToString() As String
            Return ToString(CultureInfo.CurrentCulture)
        End Function

        Public Overloads Function ToString(ByVal aProvider As IFormatProvider) As String
            If m_Value Is Nothing Then Return String.Empty
            Return Convert.ToString(m_Value, aProvider)
        End Function

        ''' <summary>The value as text in the invariant ("C") culture; "" when null.</summary>
        Public Function ToAnsiString() As String
            Return ToString(CultureInfo.InvariantCulture)
        End Function

#End Region

        ''' <summary>Same data type and equal values (two nulls are equal).</summary>
        Public Overloads Function Equals(ByVal aValue As CVariantValue) As Boolean
            If aValue Is Nothing OrElse aValue.m_Type <> m_Type Then Return False
            If m_Value Is Nothing OrElse aValue.m_Value Is Nothing Then Return m_Value Is aValue.m_Value
            Return m_Value.Equals(aValue.m_Value)
        End Function

#Region " Shared helpers "

        Public Shared Function IsNaN(ByVal aValue As CVariantValue) As Boolean
            Return aValue IsNot Nothing AndAlso (TypeOf aValue.m_Value Is Double OrElse TypeOf aValue.m_Value Is Single) _
                AndAlso Double.IsNaN(CDbl(aValue.m_Value))
        End Function

        Public Shared Function IsInfinity(ByVal aValue As CVariantValue) As Boolean
            Return aValue IsNot Nothing AndAlso (TypeOf aValue.m_Value Is Double OrElse TypeOf aValue.m_Value Is Single) _
                AndAlso Double.IsInfinity(CDbl(aValue.m_Value))
        End Function

        ''' <summary>The TypeCode named by the text ("Int32", case ignored); Empty when unknown.</summary>
        Public Shared Function StringToType(ByVal astrType As String) As TypeCode
            Dim aType As TypeCode
            If [Enum].TryParse(If(astrType, String.Empty).Trim(), True, aType) AndAlso [Enum].IsDefined(GetType(TypeCode), aType) Then Return aType
            Return TypeCode.Empty
        End Function

        ''' <summary>
        ''' Converts aValue to aType (Empty or Object keep it as it is). Text is read in the
        ''' invariant culture; integers also as hex with "0x"; the infinities also as XmlConvert writes
        ''' them ("INF", "-INF"); a number with a fraction is rounded (half away from zero) when read
        ''' as an integer. False when null or not convertible.
        ''' </summary>
        Protected Shared Function TryConvert(ByVal aValue As Object, ByVal aType As TypeCode, ByRef aResult As Object) As Boolean
            If aValue Is Nothing OrElse TypeOf aValue Is DBNull Then Return False
            Dim inv As CultureInfo = CultureInfo.InvariantCulture
            Try
                Select Case aType
                    Case TypeCode.Empty, TypeCode.Object
                        aResult = aValue
                        Return True
                    Case TypeCode.String
                        aResult = Convert.ToString(aValue, inv)
                        Return True
                End Select
                If TypeOf aValue Is String Then
                    Dim str As String = DirectCast(aValue, String).Trim()
                    Select Case aType
                        Case TypeCode.Boolean
                            Dim b As Boolean
                            If Boolean.TryParse(str, b) Then aResult = b : Return True
                        Case TypeCode.DateTime
                            aResult = DateTime.Parse(str, inv)
                            Return True
                        Case TypeCode.Char
                            If str.Length <> 1 Then Return False
                            aResult = str(0)
                            Return True
                    End Select
                    If str.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then
                        aValue = ULong.Parse(str.Substring(2), NumberStyles.AllowHexSpecifier, inv)
                    ElseIf str = "INF" OrElse str = "-INF" Then
                        aValue = Xml.XmlConvert.ToDouble(str)
                    Else
                        aValue = Double.Parse(str, NumberStyles.Float, inv)
                    End If
                End If
                If (TypeOf aValue Is Double OrElse TypeOf aValue Is Single OrElse TypeOf aValue Is Decimal) AndAlso _
                    aType >= TypeCode.SByte AndAlso aType <= TypeCode.UInt64 Then
                    aValue = Math.Round(Convert.ToDecimal(aValue, inv), MidpointRounding.AwayFromZero)
                End If
                aResult = Convert.ChangeType(aValue, aType, inv)
                Return True
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is InvalidCastException
                Return False
            End Try
            Return False
        End Function

#End Region

    End Class

End Namespace
