' Stand-in for the outside library ICS.Libraries.MathParser (not available): a small arithmetic
' parser. An expression is compiled to postfix form; its variables are resolved through a
' CMathVariables set while parsing and are read (CMathVariable.GetValue) on every Execute.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace ICS.Libraries.MathParser

    ''' <summary>
    ''' A syntax or evaluation error; Expression is the text of the expression concerned.
    ''' </summary>
    Public Class CMathException
        Inherits Exception

        Private m_Expression As String

        Public Sub New(ByVal astrMessage As String, ByVal astrExpression As String)
            MyBase.New(astrMessage)
            m_Expression = astrExpression
        End Sub

        Public ReadOnly Property Expression() As String
            Get
                Return m_Expression
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A named value source; GetValue is asked each time an expression using it is executed.
    ''' </summary>
    Public MustInherit Class CMathVariable
        Private m_Name As String

        Public Sub New(ByVal astrName As String)
            m_Name = astrName
        End Sub

        Friend ReadOnly Property Name() As String
            Get
                Return m_Name
            End Get
        End Property

        ''' <summary>
        ''' The current value (a number, a numeric text or a Boolean), or Nothing when there is none.
        ''' The parser reads scalars only and always passes index 0.
        ''' </summary>
        Public MustOverride Function GetValue(ByVal index As Integer) As Object
    End Class

    ''' <summary>
    ''' A set of variables by name (exact, case-sensitive). A name not yet in the set is looked up
    ''' with FindSource and made with CreateFromSource; failing that, TryCreateVariable is asked.
    ''' </summary>
    Public Class CMathVariables
        Private m_Variables As New Dictionary(Of String, CMathVariable)(StringComparer.Ordinal)

        Public Sub Add(ByVal aVariable As CMathVariable)
            m_Variables(aVariable.Name) = aVariable
        End Sub

        Public Overridable Sub Clear()
            m_Variables.Clear()
        End Sub

        ''' <summary>
        ''' Index of the source for the name, or -1 when there is none.
        ''' </summary>
        Protected Overridable Function FindSource(ByVal name As String) As Integer
            Return -1
        End Function

        Protected Overridable Function CreateFromSource(ByVal index As Integer) As CMathVariable
            Return Nothing
        End Function

        Protected Overridable Function TryCreateVariable(ByVal name As String) As CMathVariable
            Return Nothing
        End Function

        ''' <summary>
        ''' The variable for the name, created and kept under that name on first use; Nothing when
        ''' the name cannot be resolved.
        ''' </summary>
        Friend Function GetVariable(ByVal astrName As String) As CMathVariable
            Dim variable As CMathVariable = Nothing
            If m_Variables.TryGetValue(astrName, variable) Then Return variable

            Dim index As Integer = FindSource(astrName)
            If index >= 0 Then variable = CreateFromSource(index)
            If variable Is Nothing Then variable = TryCreateVariable(astrName)
            If variable IsNot Nothing Then m_Variables(astrName) = variable
            Return variable
        End Function
    End Class

    ''' <summary>
    ''' A parsed expression. Execute computes it as a Double; comparisons and logic give 1 or 0.
    ''' </summary>
    Public Class CMathFunction
        Private m_Expression As String
        ' Postfix items: Double = constant, Integer = index into m_Names/m_Variables, String = operator
        ' ("neg" is the unary minus).
        Private m_Items As Object()
        Private m_Names As String()
        Private m_Variables As CMathVariable()

        Friend Sub New(ByVal astrExpression As String, ByVal aItems As Object(), ByVal astrNames As String(), ByVal aVariables As CMathVariable())
            m_Expression = astrExpression
            m_Items = aItems
            m_Names = astrNames
            m_Variables = aVariables
        End Sub

        ''' <summary>
        ''' The same expression bound to the variables of the same names in aVariables.
        ''' </summary>
        Public Function Clone(ByVal aVariables As CMathVariables) As CMathFunction
            Dim vars(m_Names.Length - 1) As CMathVariable
            Dim i As Integer
            For i = 0 To m_Names.Length - 1
                vars(i) = aVariables.GetVariable(m_Names(i))
                If vars(i) Is Nothing Then Throw New CMathException("Unknown variable " + m_Names(i), m_Expression)
            Next
            Return New CMathFunction(m_Expression, m_Items, m_Names, vars)
        End Function

        Public Function Execute() As Object
            Dim stack As New Stack(Of Double)
            Dim item As Object
            Dim a, b As Double
            For Each item In m_Items
                If TypeOf item Is Double Then
                    stack.Push(DirectCast(item, Double))
                ElseIf TypeOf item Is Integer Then
                    stack.Push(ValueOf(DirectCast(item, Integer)))
                ElseIf DirectCast(item, String) = "neg" Then
                    stack.Push(-stack.Pop())
                Else
                    b = stack.Pop()
                    a = stack.Pop()
                    stack.Push(Apply(DirectCast(item, String), a, b))
                End If
            Next
            Dim result As Double = stack.Pop()
            If Double.IsNaN(result) OrElse Double.IsInfinity(result) Then
                Throw New CMathException("Result is not a number", m_Expression)
            End If
            Return result
        End Function

        Public Overrides Function ToString() As String
            Return m_Expression
        End Function

        Private Function ValueOf(ByVal index As Integer) As Double
            Dim value As Object = m_Variables(index).GetValue(0)
            If value Is Nothing Then Throw New CMathException("Variable " + m_Names(index) + " has no value", m_Expression)
            Try
                Return Convert.ToDouble(value, CultureInfo.InvariantCulture)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
                Throw New CMathException("Variable " + m_Names(index) + " is not a number", m_Expression)
            End Try
        End Function

        Private Shared Function Apply(ByVal astrOp As String, ByVal a As Double, ByVal b As Double) As Double
            Dim result As Boolean
            Select Case astrOp
                Case "+" : Return a + b
                Case "-" : Return a - b
                Case "*" : Return a * b
                Case "/" : Return a / b
                Case "==", "=" : result = (a = b)
                Case "!=", "<>" : result = (a <> b)
                Case "<" : result = (a < b)
                Case "<=" : result = (a <= b)
                Case ">" : result = (a > b)
                Case ">=" : result = (a >= b)
                Case "&&" : result = (a <> 0 AndAlso b <> 0)
                Case "||" : result = (a <> 0 OrElse b <> 0)
            End Select
            Return If(result, 1.0, 0.0)
        End Function
    End Class

    ''' <summary>
    ''' Parses expressions of numbers, variables (the tokens matched by the variable pattern),
    ''' parentheses, unary minus/plus and the binary operators, lowest precedence first:
    ''' ||; &amp;&amp;; == = != &lt;&gt; &lt; &lt;= &gt; &gt;=; + -; * /.
    ''' </summary>
    Public Class CMathParser
        Private Shared ReadOnly s_Levels As String()() = { _
            New String() {"||"}, New String() {"&&"}, _
            New String() {"==", "!=", "<>", "<=", ">=", "<", ">", "="}, _
            New String() {"+", "-"}, New String() {"*", "/"}}
        Private Shared ReadOnly s_Operators As String() = { _
            "||", "&&", "==", "!=", "<>", "<=", ">=", "<", ">", "=", "+", "-", "*", "/", "(", ")"}
        Private Shared ReadOnly s_Number As New Regex("\G(\d+\.?\d*|\.\d+)([eE][+-]?\d+)?")

        Private m_Variables As CMathVariables
        Private m_VariablePattern As Regex

        Public Sub New(ByVal aVariables As CMathVariables, ByVal astrVariablePattern As String)
            m_Variables = aVariables
            m_VariablePattern = New Regex("\G(?:" + astrVariablePattern + ")")
        End Sub

        Public Property Variables() As CMathVariables
            Get
                Return m_Variables
            End Get
            Set(ByVal value As CMathVariables)
                m_Variables = value
            End Set
        End Property

        ''' <summary>
        ''' Parses the expression, resolving its variables through Variables. On a syntax error or
        ''' an unknown variable it throws CMathException, or returns Nothing when abThrowOnError is False.
        ''' </summary>
        Public Function Parse(ByVal astrExpression As String, ByVal abThrowOnError As Boolean) As CMathFunction
            ' The state lives in its own object: resolving a variable may parse another expression
            ' with this parser.
            Dim compiler As New CCompiler(Me, m_Variables, astrExpression)
            Try
                Return compiler.Compile()
            Catch ex As CMathException When Not abThrowOnError
                Return Nothing
            End Try
        End Function

        Private Class CCompiler
            Private m_Parser As CMathParser
            Private m_Variables As CMathVariables
            Private m_Text As String
            Private m_Pos As Integer
            Private m_Token As String
            Private m_IsOperator As Boolean
            Private m_IsVariable As Boolean
            Private m_Items As New List(Of Object)
            Private m_Names As New List(Of String)
            Private m_Vars As New List(Of CMathVariable)

            Public Sub New(ByVal aParser As CMathParser, ByVal aVariables As CMathVariables, ByVal astrText As String)
                m_Parser = aParser
                m_Variables = aVariables
                m_Text = astrText
            End Sub

            Public Function Compile() As CMathFunction
                NextToken()
                ParseLevel(0)
                If m_Token IsNot Nothing Then Fail("Unexpected " + m_Token)
                Return New CMathFunction(m_Text, m_Items.ToArray(), m_Names.ToArray(), m_Vars.ToArray())
            End Function

            Private Sub ParseLevel(ByVal anLevel As Integer)
                If anLevel = s_Levels.Length Then
                    ParseUnary()
                    Return
                End If
                ParseLevel(anLevel + 1)
                Do While m_IsOperator AndAlso Array.IndexOf(s_Levels(anLevel), m_Token) >= 0
                    Dim op As String = m_Token
                    NextToken()
                    ParseLevel(anLevel + 1)
                    m_Items.Add(op)
                Loop
            End Sub

            Private Sub ParseUnary()
                If m_IsOperator AndAlso (m_Token = "-" OrElse m_Token = "+") Then
                    Dim op As String = m_Token
                    NextToken()
                    ParseUnary()
                    If op = "-" Then m_Items.Add("neg")
                ElseIf m_IsOperator AndAlso m_Token = "(" Then
                    NextToken()
                    ParseLevel(0)
                    If Not (m_IsOperator AndAlso m_Token = ")") Then Fail("')' expected")
                    NextToken()
                ElseIf m_Token Is Nothing OrElse m_IsOperator Then
                    Fail("Operand expected")
                ElseIf m_IsVariable Then
                    AddVariable(m_Token)
                    NextToken()
                Else
                    m_Items.Add(Double.Parse(m_Token, CultureInfo.InvariantCulture))
                    NextToken()
                End If
            End Sub

            Private Sub AddVariable(ByVal astrName As String)
                Dim index As Integer = m_Names.IndexOf(astrName)
                If index = -1 Then
                    Dim variable As CMathVariable = Nothing
                    If m_Variables IsNot Nothing Then variable = m_Variables.GetVariable(astrName)
                    If variable Is Nothing Then Fail("Unknown variable " + astrName)
                    m_Names.Add(astrName)
                    m_Vars.Add(variable)
                    index = m_Names.Count - 1
                End If
                m_Items.Add(index)
            End Sub

            ''' <summary>
            ''' Reads the next token into m_Token (Nothing at the end of the text).
            ''' </summary>
            Private Sub NextToken()
                Do While m_Pos < m_Text.Length AndAlso Char.IsWhiteSpace(m_Text(m_Pos))
                    m_Pos += 1
                Loop
                m_Token = Nothing
                m_IsOperator = False
                m_IsVariable = False
                If m_Pos >= m_Text.Length Then Return

                Dim match As Match = m_Parser.m_VariablePattern.Match(m_Text, m_Pos)
                m_IsVariable = match.Success AndAlso match.Length > 0
                If Not m_IsVariable Then match = s_Number.Match(m_Text, m_Pos)
                If match.Success AndAlso match.Length > 0 Then
                    m_Token = match.Value
                Else
                    Dim op As String
                    For Each op In s_Operators
                        If String.CompareOrdinal(m_Text, m_Pos, op, 0, op.Length) = 0 Then
                            m_Token = op
                            m_IsOperator = True
                            Exit For
                        End If
                    Next
                    If m_Token Is Nothing Then Fail("Unexpected character '" + m_Text(m_Pos) + "'")
                End If
                m_Pos += m_Token.Length
            End Sub

            Private Sub Fail(ByVal astrMessage As String)
                Throw New CMathException(String.Format("{0} at position {1} in ""{2}""", astrMessage, m_Pos, m_Text), m_Text)
            End Sub
        End Class
    End Class

End Namespace
