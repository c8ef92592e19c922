' Stand-in for the outside library IXRIRIO.CommonTools2 (not available): CAnsiCFormatter, which
' formats values with ANSI C printf format specifications, in the invariant culture.

Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace IXRIRIO.CommonTools2

    Public NotInheritable Class CAnsiCFormatter

        ' %[flags][width][.precision][length]conversion
        Private Shared ReadOnly m_Spec As New Regex("%([-+ 0#]*)(\d*)(?:\.(\d*))?(?:hh|h|ll|l|L|q|j|z|t)?([diuxXoeEfFgGsc%])")
        Private Shared ReadOnly m_Inv As CultureInfo = CultureInfo.InvariantCulture

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Replaces each specification in astrFormat by the next argument, e.g. ("%.2f", {3.14159})
        ''' gives "3.14", ("%04X", {255L}) gives "00FF", "%%" gives "%". Numeric conversions accept
        ''' numbers and numeric text; %d/%x/%o truncate a fraction. Throws FormatException when an
        ''' argument is missing or not numeric.
        ''' </summary>
        Public Shared Function formatString(ByVal astrFormat As String, ByVal aArgs As Object()) As String
            Dim nArg As Integer = 0
            Return m_Spec.Replace(astrFormat, _
                Function(m As Match) As String
                    Dim chConv As Char = m.Groups(4).Value(0)
                    If chConv = "%"c Then Return "%"
                    If aArgs Is Nothing OrElse nArg >= aArgs.Length Then Throw New FormatException("Missing argument for " & m.Value)
                    Dim arg As Object = aArgs(nArg)
                    nArg += 1
                    Dim strFlags As String = m.Groups(1).Value
                    Dim nWidth As Integer = If(m.Groups(2).Value = String.Empty, 0, Integer.Parse(m.Groups(2).Value, m_Inv))
                    Dim nPrec As Integer = -1
                    If m.Groups(3).Success Then nPrec = If(m.Groups(3).Value = String.Empty, 0, Integer.Parse(m.Groups(3).Value, m_Inv))
                    Return FormatOne(arg, chConv, strFlags, nWidth, nPrec)
                End Function)
        End Function

        Private Shared Function FormatOne(ByVal arg As Object, ByVal chConv As Char, ByVal strFlags As String, ByVal nWidth As Integer, ByVal nPrec As Integer) As String
            Dim strSign As String = String.Empty
            Dim strPrefix As String = String.Empty
            Dim strBody As String
            Dim bNumeric As Boolean = True
            Select Case chConv
                Case "s"c
                    strBody = Convert.ToString(arg, m_Inv)
                    If nPrec >= 0 AndAlso strBody.Length > nPrec Then strBody = strBody.Substring(0, nPrec)
                    bNumeric = False
                Case "c"c
                    strBody = If(TypeOf arg Is String, DirectCast(arg, String).Substring(0, 1), ChrW(CInt(ToLong(arg))).ToString())
                    bNumeric = False
                Case "d"c, "i"c, "u"c, "x"c, "X"c, "o"c
                    Dim n As Long = ToLong(arg)
                    Select Case chConv
                        Case "x"c, "X"c
                            strBody = n.ToString(chConv.ToString(), m_Inv)
                            If strFlags.Contains("#") AndAlso n <> 0 Then strPrefix = If(chConv = "x"c, "0x", "0X")
                        Case "o"c
                            strBody = Convert.ToString(n, 8)
                            If strFlags.Contains("#") AndAlso n <> 0 Then strPrefix = "0"
                        Case "u"c
                            strBody = BitConverter.ToUInt64(BitConverter.GetBytes(n), 0).ToString(m_Inv)
                        Case Else
                            If n < 0 Then strSign = "-"
                            strBody = n.ToString(m_Inv).TrimStart("-"c)
                    End Select
                    If nPrec >= 0 Then strBody = strBody.PadLeft(nPrec, "0"c)
                Case Else ' e E f F g G
                    Dim d As Double = ToDouble(arg)
                    If d < 0 OrElse (d = 0 AndAlso 1 / d < 0) Then strSign = "-"
                    strBody = FormatFloat(Math.Abs(d), Char.ToLowerInvariant(chConv), If(nPrec < 0, 6, nPrec), strFlags.Contains("#"))
                    If Char.IsUpper(chConv) Then strBody = strBody.ToUpperInvariant()
            End Select
            If bNumeric AndAlso strSign = String.Empty Then
                If strFlags.Contains("+") Then
                    strSign = "+"
                ElseIf strFlags.Contains(" ") Then
                    strSign = " "
                End If
            End If
            Dim strResult As String = strSign & strPrefix & strBody
            If strResult.Length >= nWidth Then Return strResult
            If strFlags.Contains("-") Then Return strResult.PadRight(nWidth)
            If bNumeric AndAlso strFlags.Contains("0") Then Return strSign & strPrefix & strBody.PadLeft(nWidth - strSign.Length - strPrefix.Length, "0"c)
            Return strResult.PadLeft(nWidth)
        End Function

        ''' <summary>%f, %e or %g of a value that is not negative.</summary>
        Private Shared Function FormatFloat(ByVal d As Double, ByVal chConv As Char, ByVal nPrec As Integer, ByVal bAlt As Boolean) As String
            If Double.IsNaN(d) Then Return "nan"
            If Double.IsInfinity(d) Then Return "inf"
            Select Case chConv
                Case "f"c
                    Return d.ToString("F" & nPrec.ToString(m_Inv), m_Inv)
                Case "e"c
                    Return d.ToString(If(nPrec = 0, "0", "0." & New String("0"c, nPrec)) & "e+00", m_Inv)
                Case Else ' g: %e or %f with nPrec significant digits, trailing zeros removed
                    Dim nSig As Integer = Math.Max(nPrec, 1)
                    Dim strE As String = FormatFloat(d, "e"c, nSig - 1, bAlt)
                    Dim nExp As Integer = Integer.Parse(strE.Substring(strE.IndexOf("e"c) + 1), m_Inv)
                    Dim strMant As String = strE
                    Dim strExp As String = String.Empty
                    If nExp < -4 OrElse nExp >= nSig Then
                        strMant = strE.Substring(0, strE.IndexOf("e"c))
                        strExp = strE.Substring(strE.IndexOf("e"c))
                    Else
                        strMant = FormatFloat(d, "f"c, nSig - 1 - nExp, bAlt)
                    End If
                    If Not bAlt AndAlso strMant.Contains(".") Then strMant = strMant.TrimEnd("0"c).TrimEnd("."c)
                    Return strMant & strExp
            End Select
        End Function

        Private Shared Function ToDouble(ByVal arg As Object) As Double
            If TypeOf arg Is String Then Return Double.Parse(DirectCast(arg, String).Trim(), NumberStyles.Float, m_Inv)
            Return Convert.ToDouble(arg, m_Inv)
        End Function

        Private Shared Function ToLong(ByVal arg As Object) As Long
            If TypeOf arg Is String OrElse TypeOf arg Is Double OrElse TypeOf arg Is Single OrElse TypeOf arg Is Decimal Then
                Return CLng(Math.Truncate(ToDouble(arg)))
            End If
            Return Convert.ToInt64(arg, m_Inv)
        End Function

    End Class

End Namespace
