' Models a process tag's value range as dependencies that resolve to range text. CParamRangeDepend
' holds either one whole-range dependency or separate min and max dependencies, and when resolved
' it joins the two as "min..max". CParamRangeDepends keeps a list of such ranges and joins their
' resolved texts with commas. CParamRangeLimDepend wraps either kind through IParamRangeDepend and
' yields one absolute bound as a value or a function argument. Each object must be parsed before
' it is resolved, and every child dependency a parse creates gets this object registered through
' AddControledDepend.
Imports System

Imports ICS.Libraries
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.EventLog
Imports ICS.DTM.Model.MathParser
Imports MIDETRA.DTM.Model.PrivateFunctions

Public Class CParamRangeDepend
    Inherits CProcessTagDepend
    Implements IParamRangeDepend

    ''' <summary>
    ''' Property names for a single bound. CParamRangeLimDepend accepts only these two and uses them
    ''' to choose between minimum and maximum.
    ''' </summary>
    Public Const RANGEMIN As String = "Range.Min"
    Public Const RANGEMAX As String = "Range.Max"

    ''' <summary>
    ''' Matched exactly and case-sensitively by IsRangeProperty: the bare "Range" plus both bound
    ''' names.
    ''' </summary>
    Private Shared ReadOnly RANGES As String() = {"Range", _
        RANGEMIN, RANGEMAX}

    ''' <summary>
    ''' When m_MaxDepend is Nothing, m_MinDepend holds the whole range (a constant range or a range
    ''' function). When both are set, they hold the lower and upper bound expressions.
    ''' </summary>
    Private m_MinDepend As CProcessDepend = Nothing
    Private m_MaxDepend As CProcessDepend = Nothing

    Public Sub New(ByVal aParam As CProcessTag)
        MyBase.New(aParam)
    End Sub

    ''' <summary>
    ''' Copies the base state, then gets the min and max dependencies through the clone provider
    ''' instead of sharing the source's fields.
    ''' </summary>
    Protected Sub New(ByVal aDepend As CParamRangeDepend, ByVal aProvider As Core.ICloneProvider)
        MyBase.New(aDepend, aProvider)

        m_MinDepend = CCloneDependProvider.SelfCloneOf(aProvider, aDepend.m_MinDepend)
        m_MaxDepend = CCloneDependProvider.SelfCloneOf(aProvider, aDepend.m_MaxDepend)
    End Sub

    ''' <summary>
    ''' Nothing in m_MinDepend means the object was never parsed, so it resolves to the shared
    ''' invalid exemplar. A min-only object is returned unresolved, so a whole-range constant passes
    ''' straight through. Otherwise both bounds are resolved against this object and the first
    ''' invalid result is returned as is. For example, min 0 and max 100 give the constant "0..100".
    ''' </summary>
    Protected Overrides Function GetDepend(ByVal aPrecDepend As CProcessDepend) As CProcessDepend
        If m_MinDepend Is Nothing Then Return CInvalidDepend.Exemplar
        If m_MaxDepend Is Nothing Then Return m_MinDepend

        Dim vecMinDepend As CProcessDepend = m_MinDepend.Resolve(Me)
        If vecMinDepend.IsValid = False Then Return vecMinDepend
        Dim strMin As String = vecMinDepend.Value.ToAnsiString

        Dim vecMaxDepend As CProcessDepend = m_MaxDepend.Resolve(Me)
        If vecMaxDepend.IsValid = False Then Return vecMaxDepend
        Dim strMax As String = vecMaxDepend.Value.ToAnsiString

        Return New CConstValueDepend(strMin & ".." & strMax)
    End Function

    ''' <summary>
    ''' Returns True only for "Range", "Range.Min" or "Range.Max". Any other text, or a different
    ''' case, gives False.
    ''' </summary>
    Public Shared Function IsRangeProperty(ByVal astrProperty As String) As Boolean
        Return Array.LastIndexOf(RANGES, astrProperty) <> -1
    End Function

    ''' <summary>
    ''' Succeeds only for text that CProcessRange.TryParse reads for the tag's data type as a
    ''' non-empty range. On failure the fields are left untouched.
    ''' </summary>
    Public Function Parse(ByVal astrRange As String) As Boolean
        Dim vecRange As CProcessRange = CProcessRange.TryParse(astrRange, m_ProcessTag.DataType)
        If vecRange Is Nothing OrElse vecRange.IsEmpty Then Return False
        Dim strNewRange As String = vecRange.ToString

        ' The range is stored in its ToString form as a single constant, so GetDepend later
        ' returns it without joining.
        m_MinDepend = New CConstValueDepend(strNewRange)
        m_MaxDepend = Nothing

        m_MinDepend.AddControledDepend(Me)
        Return True
    End Function

    ''' <summary>
    ''' First tries the text as a constant range. Failing that, text without ".." becomes one
    ''' property expression. Otherwise the text is split at the first "..", each side is trimmed and
    ''' parsed separately, so "Low .. High" yields "Low" and "High". The fields stay assigned even
    ''' when the method returns False.
    ''' </summary>
    Public Function Parse(ByVal aParser As CZenvitecDependParser, _
        ByVal astrRange As String, ByVal astrProperty As String) As Boolean

        If Parse(astrRange) Then Return True

        Dim nIndex1 As Integer = astrRange.IndexOf("..")
        If nIndex1 = -1 Then
            m_MinDepend = aParser.ParseProperty(astrProperty, astrRange)
            m_MaxDepend = Nothing
            m_MinDepend.AddControledDepend(Me)
        Else
            Dim strMin As String = astrRange.Substring(0, nIndex1)
            ' Only the first ".." splits the text: "1..2..3" gives min "1" and max "2..3".
            Dim strMax As String = astrRange.Substring(nIndex1 + "..".Length)

            m_MinDepend = aParser.ParseProperty(astrProperty, strMin.Trim())
            m_MaxDepend = aParser.ParseProperty(astrProperty, strMax.Trim())
            m_MinDepend.AddControledDepend(Me)
            m_MaxDepend.AddControledDepend(Me)
        End If

        ' Failure is detected by identity with the shared invalid exemplar. A Nothing max from the
        ' single-expression branch passes this check.
        If m_MinDepend Is CInvalidDepend.Exemplar Then Return False
        If m_MaxDepend Is CInvalidDepend.Exemplar Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Handles only text the parser recognises as a range function; any other text returns False
    ''' with the fields untouched. The whole call is kept as the min-only dependency.
    ''' </summary>
    Public Function ParseFunc(ByVal aParser As CZenvitecDependParser, _
        ByVal astrRange As String, ByVal astrProperty As String) As Boolean

        If CZenvitecDependParser.IsRangeFunc(astrRange) = False Then Return False
        m_MinDepend = aParser.ParseProperty(astrProperty, astrRange)
        m_MaxDepend = Nothing
        m_MinDepend.AddControledDepend(Me)

        Return (m_MinDepend Is CInvalidDepend.Exemplar) = False
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            ' The "[PR]" prefix distinguishes this kind from the list kind's "[PRL]". A tag named
            ' Temp gives "[PR]Temp.Range".
            Return String.Format("[PR]{0}.Range", m_ProcessTag.Name)
        End Get
    End Property

    Public Overrides Function SelfClone(ByVal aProvider As Core.ICloneProvider) As Core.ICloneSource
        Return New CParamRangeDepend(Me, aProvider)
    End Function

    ''' <summary>
    ''' Resolves this dependency and parses the resulting text with the tag's data type. The range
    ''' therefore reflects the current values of any bound expressions.
    ''' </summary>
    Public Overloads ReadOnly Property Range() As CProcessRange Implements IParamRangeDepend.Range
        Get
            Dim vecRangeDepend As CProcessDepend = Me.Resolve(Me)
            Return CProcessRange.Parse(vecRangeDepend.ValueIfString, m_ProcessTag.DataType)
        End Get
    End Property

#Region "IParamRangeDepend Members"

    ''' <summary>
    ''' Both interface members forward to Name and to the clone constructor, so callers through
    ''' IParamRangeDepend get the same results.
    ''' </summary>
    Private ReadOnly Property IParamRangeDepend_Name() As String Implements IParamRangeDepend.Name
        Get
            Return Name
        End Get
    End Property

    Public Function IParamRangeDepend_SelfClone(ByVal aProvider As Core.ICloneProvider) As IParamRangeDepend Implements IParamRangeDepend.SelfClone
        Return New CParamRangeDepend(Me, aProvider)
    End Function

#End Region

End Class

''' <summary>
''' Range made of several comma-separated ranges, each held as its own dependency.
''' </summary>
Public Class CParamRangeDepends
    Inherits CProcessTagDepend
    Implements IParamRangeDepend

    ''' <summary>
    ''' Stays Nothing until a Parse call succeeds. Parse assigns it only after every piece has
    ''' parsed, so a failed Parse keeps the previous list.
    ''' </summary>
    Private m_RangeDepends As CProcessDependArray = Nothing

    Public Sub New(ByVal aParam As CProcessTag)
        MyBase.New(aParam)
    End Sub

    Protected Sub New(ByVal aDepend As CParamRangeDepends, ByVal aProvider As Core.ICloneProvider)
        MyBase.New(aDepend, aProvider)
        ' The source must already hold a parsed list, because its array is cloned without a
        ' Nothing check.
        m_RangeDepends = aDepend.m_RangeDepends.SelfClone(aProvider)
    End Sub

    ''' <summary>
    ''' Elements are resolved in order. A Nothing element gives the invalid exemplar, and the first
    ''' invalid result is returned as is. Otherwise the texts are joined, so "0..10" and "20..30"
    ''' give the constant "0..10,20..30".
    ''' </summary>
    Protected Overrides Function GetDepend(ByVal aPrecDepend As CProcessDepend) As CProcessDepend
        If m_RangeDepends Is Nothing Then Return CInvalidDepend.Exemplar

        Dim aRangeDepend(m_RangeDepends.Length - 1) As String
        For nDepend As Integer = 0 To m_RangeDepends.Length - 1
            Dim vecRangeDepend As CProcessDepend = m_RangeDepends(nDepend)
            If vecRangeDepend Is Nothing Then Return CInvalidDepend.Exemplar
            vecRangeDepend = vecRangeDepend.Resolve(Me)

            If vecRangeDepend.IsValid = False Then Return vecRangeDepend
            aRangeDepend(nDepend) = vecRangeDepend.Value.ToAnsiString()
        Next

        Dim strRange As String = String.Join(",", aRangeDepend)
        Return New CConstValueDepend(strRange)
    End Function

    ''' <summary>
    ''' The text is tried in a fixed order. A Range.Min or Range.Max property becomes a single bound
    ''' dependency. Otherwise the text is tried as a range function, then as one constant range, and
    ''' only then is it split on commas, with each piece parsed by CParamRangeDepend with the
    ''' parser.
    ''' </summary>
    Public Function Parse(ByVal aParser As CZenvitecDependParser, _
        ByVal astrRange As String, ByVal astrProperty As String) As Boolean

        Dim aRangeDepend As CProcessDependArray = Nothing

        If CParamRangeLimDepend.IsRangeProperty(astrProperty) Then

            Dim vecRangeDepend As New CParamRangeLimDepend(m_ProcessTag)
            If vecRangeDepend.Parse(aParser, astrRange, astrProperty) = False Then Return False

            aRangeDepend = New CProcessDependArray(1)
            aRangeDepend(0) = vecRangeDepend

        Else
            Dim vecRangeDepend As New CParamRangeDepend(m_ProcessTag)
            If vecRangeDepend.ParseFunc(aParser, astrRange, astrProperty) Then
                aRangeDepend = New CProcessDependArray(1)
                aRangeDepend(0) = vecRangeDepend
            Else
                ' The whole text is tried as one constant range first, so text the range type
                ' reads as a whole never reaches the comma split.
                If vecRangeDepend.Parse(astrRange) Then
                    aRangeDepend = New CProcessDependArray(1)
                    aRangeDepend(0) = vecRangeDepend
                Else
                    ' Split keeps empty pieces: "1..2,,3..4" gives three pieces, and the empty
                    ' middle one is parsed like the others.
                    Dim aRangeString() As String = astrRange.Split(","c)

                    aRangeDepend = New CProcessDependArray(aRangeString.Length)
                    For nIndex As Integer = 0 To aRangeString.Length - 1
                        vecRangeDepend = New CParamRangeDepend(m_ProcessTag)
                        If vecRangeDepend.Parse(aParser, aRangeString(nIndex), astrProperty) = False Then Return False
                        aRangeDepend(nIndex) = vecRangeDepend
                    Next
                End If
            End If
        End If

        m_RangeDepends = aRangeDepend
        Return True
    End Function

    ''' <summary>
    ''' Delegates to the array's DependIfSingle and needs a parsed list.
    ''' </summary>
    Public ReadOnly Property SingleDepend() As CProcessDepend
        Get
            Return m_RangeDepends.DependIfSingle(Me)
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return String.Format("[PRL]{0}.Range", m_ProcessTag.Name)
        End Get
    End Property

    Public Overrides Function SelfClone(ByVal aProvider As Core.ICloneProvider) As Core.ICloneSource
        Return New CParamRangeDepends(Me, aProvider)
    End Function

    Public ReadOnly Property Range() As CProcessRange Implements IParamRangeDepend.Range
        Get
            Dim vecRangeDepend As CProcessDepend = Me.Resolve(Me)
            Return CProcessRange.Parse(vecRangeDepend.ValueIfString, m_ProcessTag.DataType)
        End Get
    End Property

#Region "IParamRangeDepend Members"

    Private ReadOnly Property IParamRangeDepend_Name() As String Implements IParamRangeDepend.Name
        Get
            Return Name
        End Get
    End Property

    Public Function IParamRangeDepend_SelfClone(ByVal aProvider As Core.ICloneProvider) As IParamRangeDepend Implements IParamRangeDepend.SelfClone
        Return New CParamRangeDepends(Me, aProvider)
    End Function

#End Region

End Class

''' <summary>
''' Exposes one absolute bound of a range dependency as a computed value and as a private function
''' argument.
''' </summary>
Public Class CParamRangeLimDepend
    Inherits CProcessTagDepend
    Implements IPrivateFunctionArg

    ''' <summary>
    ''' Set by the parser-based Parse; Name and GetValue dereference it. m_bIsMin selects the
    ''' minimum until a Parse call says otherwise.
    ''' </summary>
    Private m_Depend As IParamRangeDepend = Nothing
    Private m_bIsMin As Boolean = True

    Public Sub New(ByVal aParam As CProcessTag)
        MyBase.New(aParam)
    End Sub

    Protected Sub New(ByVal aDepend As CParamRangeLimDepend, ByVal aProvider As Core.ICloneProvider)
        MyBase.New(aDepend, aProvider)
        m_Depend = aDepend.m_Depend.SelfClone(aProvider)
        m_bIsMin = aDepend.m_bIsMin
    End Sub

    ''' <summary>
    ''' The argument values are ignored. The range is re-read from m_Depend on every call, so the
    ''' bound follows the current resolved range.
    ''' </summary>
    Protected Overrides Function GetValue(ByVal argValues() As CProcessValue) As CProcessValue
        Dim vecRange As CProcessRange = m_Depend.Range
        If m_bIsMin Then Return vecRange.AbsoluteMin Else Return vecRange.AbsoluteMax
    End Function

    ''' <summary>
    ''' Narrower than CParamRangeDepend.IsRangeProperty, which also accepts the bare "Range".
    ''' CParamRangeDepends.Parse uses this check to choose the bound path.
    ''' </summary>
    Public Shared Function IsRangeProperty(ByVal astrProperty As String) As Boolean
        Return (astrProperty = CParamRangeDepend.RANGEMIN) OrElse (astrProperty = CParamRangeDepend.RANGEMAX)
    End Function

    ''' <summary>
    ''' Asks the parser for the tag's "Range" dependency for this text. Only results implementing
    ''' IParamRangeDepend are accepted. A property other than the two bound names returns False
    ''' after m_Depend has already been set.
    ''' </summary>
    Public Function Parse(ByVal aParser As CZenvitecDependParser, _
        ByVal astrRange As String, ByVal astrProperty As String) As Boolean

        Dim vecDepend As CProcessDepend = aParser.ParseRange(m_ProcessTag, astrRange, "Range")
        If (TypeOf vecDepend Is IParamRangeDepend) = False Then Return False
        m_Depend = CType(vecDepend, IParamRangeDepend)
        m_bIsMin = (astrProperty = CParamRangeDepend.RANGEMIN)
        If (m_bIsMin = False) AndAlso (astrProperty <> CParamRangeDepend.RANGEMAX) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Sets only which bound is read and leaves m_Depend as it is, so a range dependency must
    ''' already be held.
    ''' </summary>
    Public Function Parse(ByVal astrProperty As String) As Boolean
        m_bIsMin = (astrProperty = CParamRangeDepend.RANGEMIN)
        If (m_bIsMin = False) AndAlso (astrProperty <> CParamRangeDepend.RANGEMAX) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Appends the bound to the range's name, e.g. "[PR]Temp.Range.Min".
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Dim strLimName As String
            If m_bIsMin Then strLimName = "Min" Else strLimName = "Max"

            Return String.Format("{0}.{1}", m_Depend.Name, strLimName)
        End Get
    End Property

    Public Overrides Function SelfClone(ByVal aProvider As Core.ICloneProvider) As Core.ICloneSource
        Return New CParamRangeLimDepend(Me, aProvider)
    End Function

    ''' <summary>
    ''' Wraps the value computed at this moment in a CValueArgument, unlike CParamValueDepend, which
    ''' passes the parameter itself.
    ''' </summary>
    Public ReadOnly Property FuncArgument() As IFunctionArgumentEx Implements IPrivateFunctionArg.FuncArgument
        Get
            Dim vecValue As CProcessValue = GetValue()
            Return New CValueArgument(vecValue)
        End Get
    End Property

#Region "IPrivateFunctionArg Members"


    ''' <summary>
    ''' The bound argument reports no further dependences or parameters.
    ''' </summary>
    Public ReadOnly Property Dependences() As CProcessDependTable Implements IPrivateFunctionArg.Dependences
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Parameters() As CParameter() Implements IPrivateFunctionArg.Parameters
        Get
            Return Nothing
        End Get
    End Property

#End Region
End Class
