Imports System.Globalization
Imports MIDETRA.DTM.Model.PrivateFunctions
Imports MIDETRA.DTM.PrivateFunctions

''' <summary>
''' The private functions of the sample device model, named in its function table. Each is called
''' by CPrivateFunction as Name(aArgs, aEnvironment) with the attached arguments in order; what a
''' function sets on an argument is written back to the parameter after the call.
''' </summary>
Public Class CSampleFunctions

    Private Shared Sub CheckCount(ByVal aArgs() As IFunctionArgumentEx, ByVal anMin As Integer, ByVal anMax As Integer, ByVal astrFunc As String)
        If aArgs.Length < anMin OrElse aArgs.Length > anMax Then
            Throw New ArgumentException(String.Format("{0} takes {1} to {2} arguments, not {3}", astrFunc, anMin, anMax, aArgs.Length))
        End If
    End Sub

    ''' <summary>
    ''' Conversion: direction (True = raw to display), value, factor, [offset].
    ''' Display = raw * factor + offset, raw = (display - offset) / factor.
    ''' </summary>
    Public Shared Function ConvertScale(ByVal aArgs() As IFunctionArgumentEx, ByVal aEnvironment As IAppEnvironment) As String
        CheckCount(aArgs, 3, 4, "ConvertScale")
        Dim bRawToDisplay As Boolean = Boolean.Parse(aArgs(0).Value)
        Dim dValue As Double = aArgs(1).DoubleValue
        Dim dFactor As Double = aArgs(2).DoubleValue
        Dim dOffset As Double = 0
        If aArgs.Length = 4 Then dOffset = aArgs(3).DoubleValue
        If bRawToDisplay Then Return (dValue * dFactor + dOffset).ToString(CultureInfo.InvariantCulture)
        If dFactor = 0 Then Throw New ArgumentException("ConvertScale: factor 0 cannot be inverted")
        Return ((dValue - dOffset) / dFactor).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Action (PreRead, PreWrite, PostWrite): parameter, min, max. Brings the parameter's value
    ''' into [min, max]; False with an error message on the parameter when min > max.
    ''' </summary>
    Public Shared Function LimitValue(ByVal aArgs() As IFunctionArgumentEx, ByVal aEnvironment As IAppEnvironment) As Boolean
        CheckCount(aArgs, 3, 3, "LimitValue")
        Dim dMin As Double = aArgs(1).DoubleValue
        Dim dMax As Double = aArgs(2).DoubleValue
        If dMin > dMax Then
            aArgs(0).ErrorMessage = String.Format(CultureInfo.InvariantCulture, "invalid limits {0} > {1}", dMin, dMax)
            Return False
        End If
        Dim dValue As Double = aArgs(0).DoubleValue
        If dValue < dMin Then aArgs(0).DoubleValue = dMin
        If dValue > dMax Then aArgs(0).DoubleValue = dMax
        Return True
    End Function

    ''' <summary>
    ''' Global validate: low, high. True when low &lt;= high, else an error message on high.
    ''' </summary>
    Public Shared Function ValidateLimits(ByVal aArgs() As IFunctionArgumentEx, ByVal aEnvironment As IAppEnvironment) As Boolean
        CheckCount(aArgs, 2, 2, "ValidateLimits")
        If aArgs(0).DoubleValue <= aArgs(1).DoubleValue Then Return True
        aArgs(1).ErrorMessage = String.Format("{0} must not be below {1}", aArgs(1).Name, aArgs(0).Name)
        Return False
    End Function

    ''' <summary>
    ''' Online diagnosis: status, error bit mask. True when no bit of the mask is set.
    ''' </summary>
    Public Shared Function CheckStatus(ByVal aArgs() As IFunctionArgumentEx, ByVal aEnvironment As IAppEnvironment) As Boolean
        CheckCount(aArgs, 2, 2, "CheckStatus")
        Return (aArgs(0).IntValue And aArgs(1).IntValue) = 0
    End Function

    ''' <summary>
    ''' Device diagnosis: status parameters. "OK", or "name: bits 0, 3" for each one with bits set.
    ''' </summary>
    Public Shared Function DiagnosisText(ByVal aArgs() As IFunctionArgumentEx, ByVal aEnvironment As IAppEnvironment) As String
        CheckCount(aArgs, 1, Integer.MaxValue, "DiagnosisText")
        Dim astrLines As New List(Of String)
        For Each aArg As IFunctionArgumentEx In aArgs
            Dim nStatus As Integer = aArg.IntValue
            Dim astrBits As New List(Of String)
            For nBit As Integer = 0 To 31
                If (nStatus And (1 << nBit)) <> 0 Then astrBits.Add(nBit.ToString(CultureInfo.InvariantCulture))
            Next
            If astrBits.Count > 0 Then astrLines.Add(aArg.Name & ": bits " & String.Join(", ", astrBits))
        Next
        If astrLines.Count = 0 Then Return "OK"
        Return String.Join("; ", astrLines)
    End Function

    ''' <summary>
    ''' External control: any arguments. A view listing each argument's name, value and unit.
    ''' </summary>
    Public Shared Function ArgumentView(ByVal aArgs() As IFunctionArgumentEx, ByVal aEnvironment As IAppEnvironment) As Object
        Return New CArgumentView(aArgs, aEnvironment)
    End Function

End Class
