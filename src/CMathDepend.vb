' Binds math expressions to the process model by resolving an expression's variable references
' into process depends, so that the function's result becomes the value of a CMathDepend.
' CMathParser.Parse pushes a fresh CMathDependVariables, whose FindSource asks the depend parser
' for each unknown name and stores the depend and its name at the same index. Done pops that set
' so CMathDepend.Parse can keep its depends and names. Cloning rebuilds the variable set over
' cloned depends and rebinds the function to it. The file also defines a list class that maps
' table rows to bit positions of a Long raw value, and an action class that formats to empty text.
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.MathParser

Friend Class CMathDependVariable
    Inherits CMathVariable

    ''' <summary>
    ''' The depend whose current value this variable reports; it is read on every call, so the
    ''' variable follows changes in the process.
    ''' </summary>
    Private m_Depend As CProcessDepend = Nothing
    Public Sub New(ByVal astrName As String, ByVal aDepend As CProcessDepend)
        MyBase.New(astrName)
        m_Depend = aDepend
    End Sub

    ''' <summary>
    ''' The index argument is ignored; the value comes from the depend's CVariantValue, and Nothing
    ''' is returned when that value cannot be extracted.
    ''' </summary>
    Public Overrides Function GetValue(ByVal index As Integer) As Object
        Dim obj As Object = Nothing

        If CType(m_Depend.Value, CVariantValue).GetValue(obj) Then
            Return obj
        End If

        Return Nothing
    End Function
End Class

''' <summary>
''' Variable set over CParameter objects, filled either lazily from a process tag list or eagerly
''' from a fixed parameter list.
''' </summary>
Friend Class CMathParameters
    Inherits CMathVariables

    Private m_SourceList As CProcessTagList = Nothing
    Private m_Parameters As List(Of CParameter) = Nothing

    ''' <summary>
    ''' Lazy mode: variables are created on demand from the tag list, and each one created is
    ''' recorded in m_Parameters.
    ''' </summary>
    Public Sub New(ByVal aSourceList As CProcessTagList)
        m_SourceList = aSourceList
        m_Parameters = New List(Of CParameter)
    End Sub
    ''' <summary>
    ''' Eager mode: one variable per parameter is added up front, and there is no source list, so
    ''' FindSource cannot resolve further names.
    ''' </summary>
    Public Sub New(ByVal aParameters As List(Of CParameter))
        m_Parameters = aParameters
        If aParameters Is Nothing Then Exit Sub

        Dim param As CParameter
        For Each param In aParameters
            Add(New CMathParameter(param))
        Next
    End Sub

    Protected Overrides Function CreateFromSource(ByVal index As Integer) As CMathVariable
        If m_SourceList Is Nothing OrElse index < 0 OrElse index >= m_SourceList.Count Then Return Nothing
        Dim param As CParameter = m_SourceList.Item(index)
        ' Recording the parameter here is what makes it appear in Parameters afterwards.
        m_Parameters.Add(param)
        Return New CMathParameter(param)
    End Function
    Protected Overrides Function TryCreateVariable(ByVal name As String) As CMathVariable
        Return Nothing
    End Function

    Protected Overrides Function FindSource(ByVal name As String) As Integer
        If m_SourceList Is Nothing Then Return -1
        ' Leading and trailing '&' are both stripped before lookup, so "&Temp" and "Temp" find the
        ' same tag.
        Return m_SourceList.Find(name.Trim(New Char() {"&"c}))
    End Function
    Public ReadOnly Property Parameters() As CParameter()
        Get
            ' Callers always receive an array, which is empty when nothing has been recorded.
            If m_Parameters Is Nothing OrElse m_Parameters.Count = 0 Then Return New CParameter() {}
            Return m_Parameters.ToArray()
        End Get
    End Property
    Public Overrides Sub Clear()
        m_Parameters.Clear()
        MyBase.Clear()
    End Sub
End Class
''' <summary>
''' Variable set whose names are resolved into process depends through the depend parser; m_Depends
''' and m_SourceNames are parallel lists that share the same indices.
''' </summary>
Friend Class CMathDependVariables
    Inherits CMathVariables

    Private m_Parser As CZenvitecDependParser = Nothing
    Private m_Depends As CProcessDependList = Nothing
    Private m_SourceNames As List(Of String) = Nothing

    Public Sub New(ByVal aParser As CZenvitecDependParser)
        m_Parser = aParser
        m_Depends = New CProcessDependList
        m_SourceNames = New List(Of String)
    End Sub
    ''' <summary>
    ''' Rebuilds variables from existing parallel lists, as cloning does; there is no parser, so
    ''' FindSource cannot resolve new names afterwards. aSourceNames is indexed by the depend count,
    ''' so it needs at least as many entries as aDepends.
    ''' </summary>
    Public Sub New(ByVal aSourceNames As List(Of String), ByVal aDepends As CProcessDependList)
        If aDepends Is Nothing Then Exit Sub

        m_Depends = aDepends
        m_SourceNames = aSourceNames
        Dim index As Integer
        For index = 0 To aDepends.Count - 1
            Add(New CMathDependVariable(aSourceNames(index), aDepends(index)))
        Next
    End Sub
    Protected Overrides Function CreateFromSource(ByVal index As Integer) As CMathVariable
        If m_Depends Is Nothing OrElse index < 0 OrElse index >= m_Depends.Count Then Return Nothing
        Return New CMathDependVariable(m_SourceNames(index), m_Depends(index))
    End Function
    Protected Overrides Function TryCreateVariable(ByVal name As String) As CMathVariable
        Return Nothing
    End Function
    ''' <summary>
    ''' A name already seen returns its earlier index, so a repeated reference such as "&amp;3 +
    ''' &amp;3" shares one depend. Otherwise the name is parsed as a property with an empty prefix;
    ''' an invalid depend or a refused Add yields -1.
    ''' </summary>
    Protected Overrides Function FindSource(ByVal astrName As String) As Integer
        If m_Parser Is Nothing Then Return -1
        Dim index As Integer
        index = m_SourceNames.FindIndex(Function(x) x = astrName)
        If index <> -1 Then Return index

        Dim depend As CProcessDepend = m_Parser.ParseProperty(String.Empty, astrName)
        If depend Is CInvalidDepend.Exemplar Then Return -1
        ' The returned index is the position in both m_Depends and m_SourceNames, so the two
        ' lists must grow together; CreateFromSource reads both by that index.
        If Not m_Depends.Add(depend) Then Return -1
        m_SourceNames.Add(astrName)
        Return m_SourceNames.Count - 1
    End Function
    Public ReadOnly Property Depends() As CProcessDependList
        Get
            Return m_Depends
        End Get
    End Property
    Public ReadOnly Property SourceNames() As List(Of String)
        Get
            Return m_SourceNames
        End Get
    End Property
    ''' <summary>
    ''' New lists are assigned instead of clearing the old ones, so lists already handed out through
    ''' Depends and SourceNames stay intact.
    ''' </summary>
    Public Overrides Sub Clear()
        m_Depends = New CProcessDependList
        m_SourceNames = New List(Of String)

        MyBase.Clear()
    End Sub
End Class
''' <summary>
''' Parser that treats "&amp;"-prefixed tokens as variables and keeps a stack of variable sets, so a
''' parse can begin while another is still open.
''' </summary>
Friend Class CMathParser
    Inherits ICS.Libraries.MathParser.CMathParser
    ' Wandelt eine Ausdruck in Identifier und numerische Werte um
    ' und stellt sicher, dass der Ausdruck syntaktisch korrekt ist
    Private m_VariablesStack As New Stack(Of CMathDependVariables)
    Public Sub New()
        ' The pattern matches variable tokens such as "&12", "&T3" or "&C7.Value", and the
        ' lookbehind skips a token that directly follows '['.
        MyBase.New(Nothing, "(?<!\[)(&[T,C]?\d+(\.\w+)?)")
    End Sub

    ''' <summary>
    ''' Each call must be paired with exactly one call to Done, also on failure. Otherwise the stack
    ''' keeps a stale set and later parses bind to the wrong variables.
    ''' </summary>
    Public Shadows Function Parse(ByVal aParser As CZenvitecDependParser, ByVal astrExpression As String) As CMathFunction
        m_VariablesStack.Push(New CMathDependVariables(aParser))
        MyBase.Variables = m_VariablesStack.Peek
        Return MyBase.Parse(astrExpression, True)
    End Function
    ''' <summary>
    ''' Pops the current set and restores the enclosing one; when the stack becomes empty, the base
    ''' Variables still points to the popped set.
    ''' </summary>
    Public Function Done() As CMathDependVariables
        Dim vars As CMathDependVariables = m_VariablesStack.Pop
        If m_VariablesStack.Count > 0 Then
            MyBase.Variables = m_VariablesStack.Peek
        End If
        Return vars
    End Function
End Class
''' <summary>
''' Process depend whose value is the result of a parsed math expression over other depends.
''' </summary>
Public Class CMathDepend
    Inherits CProcessDepend
    Implements IControlingDepend

    Private m_MathFunction As CMathFunction = Nothing
    ''' <summary>
    ''' Depends and names from the variable set of the last successful Parse, at matching indices.
    ''' </summary>
    Private m_Depends As CProcessDependList = Nothing
    Private m_SourceNames As List(Of String) = Nothing


    Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' The depends are cloned through the provider, but the source name list is shared with the
    ''' original. The function is cloned onto a new variable set over the cloned depends, so it
    ''' reads those rather than the original's.
    ''' </summary>
    Protected Sub New(ByVal aDepend As CMathDepend, ByVal aProvider As ICloneProvider)
        MyBase.New()
        If aDepend.m_Depends IsNot Nothing Then
            m_Depends = DirectCast(aDepend.m_Depends.SelfClone(aProvider), CProcessDependList)
        End If
        Dim mathVars As New CMathDependVariables(aDepend.m_SourceNames, m_Depends)
        m_MathFunction = aDepend.m_MathFunction.Clone(mathVars)
        m_SourceNames = aDepend.m_SourceNames
    End Sub
    ''' <summary>
    ''' argValues is not used, because the function reads its variables directly. A CMathException
    ''' during execution yields Empty instead of propagating.
    ''' </summary>
    Protected Overrides Function GetValue(ByVal argValues() As CProcessValue) As CProcessValue
        If m_MathFunction Is Nothing Then Return CProcessValue.Empty
        Try
            Return New CProcessValue(m_MathFunction.Execute)
        Catch ex As CMathException
        End Try
        Return CProcessValue.Empty
    End Function
    ''' <summary>
    ''' Takes the text between the first '(' and the last ')' of the relation, e.g. "MATH( &amp;1 +
    ''' &amp;2 )" gives "&amp;1 + &amp;2", then parses it and keeps the resolved depends. Returns
    ''' False when there is no ')', when the last ')' is not after the first '(', or when parsing
    ''' fails.
    ''' </summary>
    Friend Function Parse(ByVal aParser As CZenvitecDependParser, ByVal aMathParser As CMathParser, ByVal aParam As CParameter, ByVal astrRelation As String, ByVal astrProperty As String) As Boolean
        Dim startIndex, endIndex As Integer

        startIndex = astrRelation.IndexOf("("c)
        endIndex = astrRelation.LastIndexOf(")"c)
        If startIndex >= endIndex OrElse endIndex = -1 Then Return False
        Dim strExpression As String = astrRelation.Substring(startIndex + 1, endIndex - (startIndex + 1))
        strExpression = strExpression.Trim

        Try
            m_MathFunction = aMathParser.Parse(aParser, strExpression)
        Catch ex As CMathException
            aParser.Context.TraceError(aParam, astrProperty, ex.Expression)
            aMathParser.Done()
            Return False
        End Try
        Dim mathVars As CMathDependVariables = aMathParser.Done
        m_Depends = mathVars.Depends
        m_SourceNames = mathVars.SourceNames
        Return True
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            Return m_MathFunction.ToString
        End Get
    End Property
    Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
        Return New CMathDepend(Me, aProvider)
    End Function

    ''' <summary>
    ''' Collects controlling parameters from the expression's depends; the result is an empty array
    ''' when nothing was parsed.
    ''' </summary>
    Public ReadOnly Property Parameters() As CParameter() Implements IControlingDepend.Parameters
        Get
            If m_Depends Is Nothing Then Return New CParameter() {}
            Dim paramList As New CControlingParamList
            paramList.AddParams(m_Depends)
            Return paramList.Parameters()
        End Get
    End Property

End Class
''' <summary>
''' Parameter list class whose table rows hold bit numbers that are tested against, or turned into
''' masks of, a Long raw value.
''' </summary>
Public Class CParamBitListClass
    Inherits CParamListClass

    ''' <summary>
    ''' Highest bit number of a 64-bit Long.
    ''' </summary>
    Private Const MAX_BITRAWVALUE As Integer = 63
    Public Sub New(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aEdit As CProcessDepend, ByVal aConv As CProcessDepend)
        MyBase.New(aParam, astrProperty, aEdit, aConv)
    End Sub
    Public Sub New(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aEdit As CProcessDepend, ByVal aConv As CProcessDepend, ByVal aParser As IDependParseProvider)
        MyBase.New(aParam, astrProperty, aEdit, aConv, aParser)
    End Sub

    Protected Sub New(ByVal aDepend As CParamBitListClass, ByVal aProvider As ICloneProvider)
        MyBase.New(aDepend, aProvider)
    End Sub

    Protected Overrides ReadOnly Property ClassName() As String
        Get
            Return "PARAMBITLIST"
        End Get
    End Property
    ''' <summary>
    ''' Each row's bit number is tested against the tag's raw value: a clear bit passes usedValue
    ''' (0) and a set bit passes unusedValue (1). With raw 5 (binary 101), a row with bit 1 gets 0
    ''' and a row with bit 2 gets 1. Rows whose bit number cannot be read are skipped.
    ''' </summary>
    Protected Overrides Function ResolveViewProperties() As Integer
        If m_DependTable Is Nothing OrElse Not m_DependTable.IsViewProperty Then Return 0

        Dim rawValue As CProcessValue
        rawValue = m_ProcessTag.Value
        Dim iRawValue As Long = 0
        If CType(rawValue, CVariantValue).GetConvertValue(iRawValue) = CVariantValue.eConvertValue.Unknown Then Return 0
        Dim usedValue As New CProcessValue(0L, TypeCode.Int16)
        Dim unusedValue As New CProcessValue(1L, TypeCode.Int16)
        Dim showValue As Integer = 0
        Dim row As Integer

        Dim depend As CProcessDepend
        Dim iBit As Integer
        For row = 0 To m_DependTable.RowCount - 1
            depend = m_DependTable.GetDepend(row, m_ValueCol)
            rawValue = depend.Value
            iBit = 0
            If Not CType(rawValue, CVariantValue).GetConvertValue(iBit) = CVariantValue.eConvertValue.Unknown Then
                If (iRawValue And (1L << iBit)) = 0 Then
                    rawValue = usedValue
                Else
                    rawValue = unusedValue
                End If
                m_DependTable.ResolveViewProperties(row, rawValue)
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Fills the arrays with the rows whose bit mask lies in aRange, so the arrays must already
    ''' hold at least RowCount entries. Returns the number of rows filled.
    ''' </summary>
    Protected Overrides Function GetSelectTable(ByVal aRange As CProcessRange, ByRef aRawValues() As CProcessValue, ByRef aDisplayValues() As CProcessDepend) As Integer
        If m_DependTable Is Nothing Then Return 0
        Dim iRow As Integer = 0
        Dim depend As CProcessDepend
        Dim rawV, bitV As CProcessValue
        Dim iBitV As Integer
        Dim iLongValue As Long
        Dim row As Integer
        For row = 0 To m_DependTable.RowCount - 1
            depend = m_DependTable.GetDepend(row, m_ValueCol)
            rawV = depend.Value
            bitV = rawV
            If Not rawV Is Nothing Then
                iBitV = 0
                If Not CType(rawV, CVariantValue).GetConvertValue(iBitV) = CVariantValue.eConvertValue.Unknown Then
                    iLongValue = 0
                    ' Turns the bit number into a mask: bit 4 gives 16, bit 63 gives Long.MinValue
                    ' (the sign bit), and numbers above 63 give 0.
                    If iBitV < MAX_BITRAWVALUE Then
                        iLongValue = 1L << iBitV
                    ElseIf iBitV = MAX_BITRAWVALUE Then
                        iLongValue = Long.MinValue
                    End If

                    bitV = New CProcessValue(iLongValue)
                End If
            End If
            If aRange.IsBetween(bitV) Then
                ' The stored raw value is the bit number, not the mask.
                aRawValues(iRow) = rawV
                aDisplayValues(iRow) = m_DependTable.GetDepend(row, m_LabelCol)
                iRow = iRow + 1
            End If
        Next row
        Return iRow
    End Function

    ''' <summary>
    ''' Bit lists provide no row lookup, so callers get Nothing.
    ''' </summary>
    Public Overrides Function GetSelectedRow(ByVal aValue As CProcessValue) As Hashtable
        Return Nothing
    End Function
    Public Overrides Function Format(ByVal aValue As CProcessValue, ByVal aParameter As CParameter) As String
        Dim iValue As Long = 0
        If CType(aValue, CVariantValue).GetConvertValue(iValue) = CVariantValue.eConvertValue.Unknown Then Return String.Empty
        Return iValue.ToString
    End Function

    Public Overrides Function Format(ByVal aParameter As CParameter) As String
        Dim strState As String
        strState = MyBase.Format(aParameter)
        ' Formats the tag's current value as a decimal Long.
        Return Format(m_ProcessTag.Value, aParameter)
    End Function
    Public Overrides Function Parse(ByVal astrValue As String, ByVal aParameter As CParameter) As CProcessValue
        ' Converts the text to the parameter's data type and checks its range; either failure
        ' returns Empty.
        Dim value As New CProcessValue(aParameter.DataType)
        If CType(value, CVariantValue).SetConvertValue(astrValue) = CVariantValue.eConvertValue.Unknown Then Return CProcessValue.Empty

        If Not aParameter.CheckRange(value, CValueInterval.Empty) Then Return CProcessValue.Empty
        Return value
    End Function
    ''' <summary>
    ''' Returns arrays indexed by bit number: selected bits 0 and 3 give arrays of length 4, with
    ''' entries at 0 and 3 and Nothing at 1 and 2. Fails when nothing is selected or when the
    ''' highest bit number exceeds 63.
    ''' </summary>
    Public Overrides Function GetRawDispValues(ByVal aRange As CProcessRange, ByRef aRawValues() As CProcessValue, ByRef aDisplayValues() As String _
                                            ) As Boolean
        If m_DependTable Is Nothing Then Return False
        Dim iMaxBitValue As Integer
        Dim allBits(m_DependTable.RowCount - 1) As CProcessValue
        Dim depends(m_DependTable.RowCount - 1) As CProcessDepend
        Dim count As Integer

        count = Me.GetSelectTable(aRange, allBits, depends)
        If count <= 0 Then Return False

        ' Starts as Int64, and each later value is converted to that type, so Max compares values
        ' of one type.
        Dim bitValue As CProcessValue = New CProcessValue(allBits(0), TypeCode.Int64)
        Dim i As Integer
        For i = 1 To count - 1
            bitValue = CProcessValue.Max(bitValue, New CProcessValue(allBits(i), CType(bitValue, CVariantValue).DataType))
        Next
        iMaxBitValue = 0
        If CType(bitValue, CVariantValue).GetConvertValue(iMaxBitValue) = CVariantValue.eConvertValue.Unknown Then Return False
        If iMaxBitValue > MAX_BITRAWVALUE Then Return False

        ' ReDim replaces the caller's arrays with new ones sized to the highest bit number plus
        ' one.
        ReDim aRawValues(iMaxBitValue)
        ReDim aDisplayValues(iMaxBitValue)

        Dim iBitValue As Integer = 0
        iMaxBitValue = 0
        For i = 0 To count - 1
            bitValue = allBits(i)
            If CType(bitValue, CVariantValue).GetConvertValue(iBitValue) <> CVariantValue.eConvertValue.Unknown Then
                aRawValues(iBitValue) = allBits(i)
                ' The display text is the current value of the row's label depend.
                aDisplayValues(iBitValue) = CType(depends(i).Value, CVariantValue).ToString
            End If
        Next

        Return True
    End Function

    Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
        Return New CParamBitListClass(Me, aProvider)
    End Function
End Class

''' <summary>
''' Parameter class for actions: its depend is always the edit function, its conversion depend is
''' the null exemplar, and it formats to empty text.
''' </summary>
Public Class CParamControlClass
    Inherits CParameterClass

    Public Sub New(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aEdit As CFunctionDepend)
        MyBase.New(aParam, astrProperty, aEdit, CNullDepend.Exemplar)
    End Sub

    Protected Sub New(ByVal aDepend As CParamControlClass, ByVal aProvider As ICloneProvider)
        MyBase.New(aDepend, aProvider)
    End Sub


    ''' <summary>
    ''' The preceding depend is ignored, and the edit function is returned in its place.
    ''' </summary>
    Protected Overrides Function GetDepend(ByVal aPrecDepend As CProcessDepend) As CProcessDepend
        Return m_EditDepend
    End Function
    Protected Overrides ReadOnly Property ClassName() As String
        Get
            Return "ACTION"
        End Get
    End Property

    Public Overrides ReadOnly Property IsControl() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides Function Format(ByVal aValue As CProcessValue, ByVal aParameter As CParameter) As String
        Return String.Empty
    End Function

    Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
        Return New CParamControlClass(Me, aProvider)
    End Function

End Class
