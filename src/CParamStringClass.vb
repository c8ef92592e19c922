' Parameter classes that turn a tag's stored value into display text and parse display text back.
' Each relies on the base DoIfConversionFunction. The code treats a Nothing result as meaning the
' ByRef value already holds the converted result, and any other result as a dependency that still
' has to be applied. CParamStringClass then falls back to the base Format and Parse, while
' CParamValueClass treats that dependency's value as a numeric factor, multiplying for display and
' dividing when parsing. CParamValueDepend lets a parameter serve as a private function argument
' and forwards enable changes to it.
Imports System

Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog

Public Class CParamStringClass
    Inherits CParameterClass

    Public Sub New(ByVal aParam As CParameter, ByVal astrProperty As String, _
        ByVal aEdit As CProcessDepend, ByVal aConv As CProcessDepend)

        MyBase.New(aParam, astrProperty, aEdit, aConv)
    End Sub

    Protected Sub New(ByVal aDepend As CParamStringClass, ByVal aProvider As ICloneProvider)
        MyBase.New(aDepend, aProvider)
    End Sub

    ''' <summary>
    ''' When the conversion function yields Nothing, the ByRef result is used. Otherwise the raw tag
    ''' value is taken without applying the returned dependency. In both cases it is rendered with
    ''' ToPrecisionString.
    ''' </summary>
    Protected Overrides Function GetValue(ByVal argValues() As CProcessValue) As CProcessValue
        Dim vecDependConversion As CProcessDepend
        Dim vecConvertedValue As CProcessValue = CProcessValue.Empty
        vecDependConversion = DoIfConversionFunction(m_ProcessTag.Value, True, vecConvertedValue)
        If vecDependConversion IsNot Nothing Then vecConvertedValue = m_ProcessTag.Value
        ' Mit out Parameter ist das Interface IPrivateFunction nicht kompatibel d.h. Parameter als Referenz übergeben
        ' The result is always String-typed, whatever the tag's data type.
        Return New CProcessValue(vecConvertedValue.ToPrecisionString, TypeCode.String)
    End Function

    Protected Overrides ReadOnly Property ClassName() As String
        Get
            Return "_STRING"
        End Get
    End Property

    ''' <summary>
    ''' The conversion function's own result is returned as plain text when it handles the value.
    ''' Otherwise the original value goes to the base Format.
    ''' </summary>
    Public Overrides Function Format(ByVal aValue As CProcessValue, ByVal aParameter As CParameter) As String
        Dim vecDependConversion As CProcessDepend
        Dim vecConvertedValue As CProcessValue = CProcessValue.Empty
        vecDependConversion = DoIfConversionFunction(aValue, True, vecConvertedValue)
        If vecDependConversion Is Nothing Then Return vecConvertedValue.ToString

        Return MyBase.Format(aValue, aParameter)
    End Function

    ''' <summary>
    ''' The input is wrapped as a String value and converted in the display-to-raw direction.
    ''' Without a conversion function result, the base Parse handles the text.
    ''' </summary>
    Public Overrides Function Parse(ByVal astrValue As String, ByVal aParameter As CParameter) As CProcessValue
        Dim vecRawValue As New CProcessValue(astrValue, TypeCode.String)
        Dim vecParsedValue As CProcessValue = CProcessValue.Empty

        Dim vecDependConversion As CProcessDepend
        vecDependConversion = DoIfConversionFunction(vecRawValue, False, vecParsedValue)
        If vecDependConversion Is Nothing Then Return vecParsedValue
        Return MyBase.Parse(astrValue, aParameter)
    End Function

    Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
        Return New CParamStringClass(Me, aProvider)
    End Function
End Class

Public Class CParamValueClass
    Inherits CParameterClass

    Public Sub New(ByVal aParam As CParameter, ByVal astrProperty As String, _
        ByVal aEdit As CProcessDepend, ByVal aConv As CProcessDepend)

        MyBase.New(aParam, astrProperty, aEdit, aConv)
    End Sub

    Protected Sub New(ByVal aDepend As CParamValueClass, ByVal aProvider As ICloneProvider)
        MyBase.New(aDepend, aProvider)
    End Sub

    ''' <summary>
    ''' Empty values, and values that cannot be read as Double, are returned unchanged. Parsing
    ''' divides by the factor, and a zero factor is traced and gives Empty. For example, raw 250
    ''' with factor 0.1 displays as Double 25, while parsing "25" gives 250, typed like the String
    ''' input.
    ''' </summary>
    Protected Function DoScaling(ByVal aValue As CProcessValue, _
        ByVal aConvFactor As CProcessValue, ByVal abRawToDisplay As Boolean) As CProcessValue

        If aValue.IsEmpty Then Return aValue

        Dim dblRaw As Double = 0
        If aValue.GetConvertValue(dblRaw) = CVariantValue.eConvertValue.Unknown Then Return aValue

        Dim dblFactor As Double = 1
        If aConvFactor.IsEmpty = False Then
            ' The factor is read unless it is a string that is also null, and stays 1 when it is
            ' empty.
            If (aConvFactor.IsString = False) OrElse (aConvFactor.IsNull = False) Then aConvFactor.GetConvertValue(dblFactor)
        End If

        If abRawToDisplay Then
            dblRaw *= dblFactor

        Else
            If dblFactor = 0 Then
                CTraceLog.TraceError("Parameter divison by zero at conversion")
                Return CProcessValue.Empty
            End If
            dblRaw /= dblFactor
        End If

        ' A number scaled for display keeps its fraction; otherwise the result keeps the input's
        ' data type.
        Return New CProcessValue(dblRaw, If(abRawToDisplay AndAlso Not aValue.IsString, TypeCode.Double, aValue.DataType))
    End Function

    ''' <summary>
    ''' abScaled tells the caller whether the factor path ran: False means the conversion function's
    ''' value is returned, and True means scaling was attempted. An empty factor value returns the
    ''' input unchanged. Hex parameters get the hex prefix added before scaling.
    ''' </summary>
    Protected Function DoConversion(ByVal aValue As CProcessValue, _
        ByVal abRawToDisplay As Boolean, ByRef abScaled As Boolean) As CProcessValue

        Dim vecConvFactor As CProcessDepend
        Dim vecConvertedValue As CProcessValue = CProcessValue.Empty
        vecConvFactor = DoIfConversionFunction(aValue, abRawToDisplay, vecConvertedValue)
        If vecConvFactor Is Nothing Then
            abScaled = False
            Return vecConvertedValue
        End If

        Dim vecConvFactorValue As CProcessValue = vecConvFactor.Value
        abScaled = True

        If vecConvFactorValue.IsEmpty Then Return aValue

        If Me.IsHex Then aValue = CProcessValue.AddHexPrefix(aValue)
        Return Me.DoScaling(aValue, vecConvFactorValue, abRawToDisplay)
    End Function

    ''' <summary>
    ''' Produces the same text as Format with no parameter, wrapped as a new value.
    ''' </summary>
    Protected Overrides Function GetValue(ByVal argValues() As CProcessValue) As CProcessValue

        Dim strValue As String = Format(m_ProcessTag.Value, Nothing)

        Return New CProcessValue(strValue)
    End Function

    Protected Overrides ReadOnly Property ClassName() As String
        Get
            Return "VALUE"
        End Get
    End Property

    ''' <summary>
    ''' Scaled values go through the base Format, while unscaled conversion results use plain
    ''' ToString.
    ''' </summary>
    Public Overrides Function Format(ByVal aValue As CProcessValue, ByVal aParameter As CParameter) As String

        Dim bIsScaled As Boolean = False
        Dim vecConvertedValue As CProcessValue = DoConversion(aValue, True, bIsScaled)

        If bIsScaled Then Return MyBase.Format(vecConvertedValue, aParameter)

        Return vecConvertedValue.ToString
    End Function

    ''' <summary>
    ''' The result is always converted to the tag's data type. In the example above, the
    ''' String-typed 250 becomes the tag's type here.
    ''' </summary>
    Public Overrides Function Parse(ByVal astrValue As String, ByVal aParameter As CParameter) As CProcessValue
        Dim vecRawValue As New CProcessValue(astrValue, TypeCode.String)
        Dim bIsScaled As Boolean = False
        Dim vecParsedValue As CProcessValue = DoConversion(vecRawValue, False, bIsScaled)

        Return New CProcessValue(vecParsedValue, m_ProcessTag.DataType)
    End Function

    Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
        Return New CParamValueClass(Me, aProvider)
    End Function

End Class

''' <summary>
''' Exposes a parameter's value as a dependency usable as a private function argument and view
''' property.
''' </summary>
Public Class CParamValueDepend
    Inherits CProcessValueDepend
    Implements IPrivateFunctionArg
    Implements IViewProperty
    Implements IControlingDepend

    Public Sub New(ByVal aParam As CParameter)
        MyBase.New(aParam)
    End Sub

    Protected Sub New(ByVal aDepend As CParamValueDepend, ByVal aProvider As ICloneProvider)
        MyBase.New(aDepend, aProvider)
    End Sub

    Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
        Return New CParamValueDepend(Me, aProvider)
    End Function

#Region "IPrivateFunctionArg Members"

    ''' <summary>
    ''' Returns a new CParamArgument over the parameter on each call, so the function sees the
    ''' parameter itself rather than a copied value.
    ''' </summary>
    Public ReadOnly Property FuncArgument() As PrivateFunctions.IFunctionArgumentEx Implements IPrivateFunctionArg.FuncArgument
        Get
            Return New CParamArgument(m_ProcessTag)
        End Get
    End Property

    Public ReadOnly Property Dependences() As CProcessDependTable Implements IPrivateFunctionArg.Dependences
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The cast holds because the public constructor takes a CParameter.
    ''' </summary>
    Public Overridable Sub SetEnabled(ByVal astrProperty As String, ByVal abValue As Boolean) Implements IViewProperty.SetEnabled
        Dim vecParam As CParameter = CType(m_ProcessTag, CParameter)
        vecParam.SetEnabled(astrProperty, abValue)
    End Sub

    ''' <summary>
    ''' Returns a one-element array holding the wrapped parameter, while Dependences stays Nothing.
    ''' </summary>
    Public ReadOnly Property Parameters() As CParameter() Implements IPrivateFunctionArg.Parameters
        Get
            Dim aParam(0) As CParameter
            aParam(0) = CType(m_ProcessTag, CParameter)
            Return aParam
        End Get
    End Property
#End Region

End Class
