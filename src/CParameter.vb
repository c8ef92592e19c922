''' <summary>
''' Models a configurable device parameter as a process tag whose descriptive data (Class, State,
''' Range, Unit, Comment, Name, Default and so on) is read by name from a dependency record assigned
''' through Dependences. A parameter class dependency named "PARAMCLASS" turns raw values into
''' display text and parses text back. For the "VALUE" class, NaN and infinity texts are normalised
''' to their XmlConvert spelling. Order callbacks (ConfirmOrder, ResponseOrder) run named Boolean
''' actions such as PreRead or PostWrite through ExecuteBoolAction, and OrderCompleted records the
''' error code and value source. View flags combine explicit tri-state overrides in m_ViewProperties
''' with letters of the "State" property or the tag state.
''' </summary>
Public Class CParameter
    Inherits ICS.Libraries.ProcessModel.CProcessTag
    Implements IGroupItemProperties

    ''' <summary>
    ''' The integer value of each member indexes cCompStateIncluded in GetCompareCondition:
    ''' cpOffline (0) allows the states C and W, and cpOnline (1) allows C, W and R.
    ''' </summary>
    Public Enum eCompare
        cpOffline
        cpOnline
    End Enum

    ''' <summary>
    ''' IsDataModelContext accepts ccDataModel and ccComplete, and IsCommunicationContext accepts
    ''' ccCommunication and ccComplete. ccComplete therefore satisfies both, and ccUnknown satisfies
    ''' neither, so BuildControlingParams adds nothing for it.
    ''' </summary>
    Public Enum eControlingContext
        ccUnknown
        ccDataModel
        ccCommunication
        ccComplete
    End Enum

#Region " Static initialisation/termination "

    ''' <summary>
    ''' Each special value (NaN, positive and negative infinity) is held in three spellings: the
    ''' XmlConvert form, the invariant-culture form and the current-culture form.
    ''' ConvertSpecialNumericValues maps the last two onto the first, and IsXmlNumeric rejects all
    ''' of them.
    ''' </summary>
    Private Shared ReadOnly m_XmlNaN As String
    Private Shared ReadOnly m_ClrInvariantNaN As String
    Private Shared ReadOnly m_ClrCurrentNaN As String
    Private Shared ReadOnly m_XmlPositiveInf As String
    Private Shared ReadOnly m_ClrInvariantPositiveInf As String
    Private Shared ReadOnly m_ClrCurrentPositiveInf As String
    Private Shared ReadOnly m_XmlNegativeInf As String
    Private Shared ReadOnly m_ClrInvariantNegativeInf As String
    Private Shared ReadOnly m_ClrCurrentNegativeInf As String

    ''' <summary>
    ''' A shared constructor runs once per type. The current-culture strings therefore reflect the
    ''' thread culture at first use of CParameter, and a later culture change does not update them.
    ''' </summary>
    Shared Sub New()
        m_XmlNaN = System.Xml.XmlConvert.ToString(Single.NaN)
        m_ClrInvariantNaN = Single.NaN.ToString(System.Globalization.CultureInfo.InvariantCulture)
        m_ClrCurrentNaN = Single.NaN.ToString()
        m_XmlPositiveInf = System.Xml.XmlConvert.ToString(Single.PositiveInfinity)
        m_ClrInvariantPositiveInf = Single.PositiveInfinity.ToString(System.Globalization.CultureInfo.InvariantCulture)
        m_ClrCurrentPositiveInf = Single.PositiveInfinity.ToString()
        m_XmlNegativeInf = System.Xml.XmlConvert.ToString(Single.NegativeInfinity)
        m_ClrInvariantNegativeInf = Single.NegativeInfinity.ToString(System.Globalization.CultureInfo.InvariantCulture)
        m_ClrCurrentNegativeInf = Single.NegativeInfinity.ToString()
    End Sub

#End Region

#Region " Instance initialisation/termination "

    ''' <summary>
    ''' Passes an empty name to the base. It assigns neither m_GlobalData nor the dependences and
    ''' does not call Create on the view properties, unlike the named constructor.
    ''' </summary>
    Protected Sub New(ByVal aTransId As ICS.Libraries.ProcessModel.IProcessTransId)
        MyBase.New(String.Empty, aTransId)
    End Sub

    ''' <summary>
    ''' Keeps its own reference to the global data besides passing it to the base. It calls Create
    ''' so the view properties are set up before any IsVisible or ArgProperties query.
    ''' </summary>
    Protected Sub New(ByVal astrName As String, ByVal aDataType As TypeCode, ByVal aGlobalData As IMirrorGlobalData)
        MyBase.New(astrName, aDataType, aGlobalData)
        m_GlobalData = aGlobalData
        m_ViewProperties.Create()
    End Sub

    ''' <summary>
    ''' Copy constructor for cloning. Global data is cloned through the provider, while semantic,
    ''' dependences and view properties are taken over as references. Init(aProvider) later replaces
    ''' the dependences and view properties with clones whenever the provider does not report this
    ''' object as not cloned.
    ''' </summary>
    Protected Sub New(ByVal aParam As CParameter, ByVal aProvider As ICS.Libraries.Core.ICloneProvider)
        MyBase.New(aParam)
        m_GlobalData = DirectCast(ICS.Libraries.Core.CCloneProxy.SelfCloneOf(aProvider, aParam.m_GlobalData), IMirrorGlobalData)
        m_Semantic = aParam.m_Semantic
        m_Dependences = aParam.m_Dependences
        m_ViewProperties = aParam.m_ViewProperties
    End Sub

    ''' <summary>
    ''' Record that maps property names ("Class", "State", "Range", "Unit", "PARAMCLASS", "PreRead",
    ''' ...) to dependencies. While it is Nothing, GetPropertyValue returns CProcessValue.Empty,
    ''' ParameterClass returns Nothing and ResolveDepend returns False.
    ''' </summary>
    Private m_Dependences As CZenvitecDependRecord = Nothing
    Private m_Semantic As CParameterSemantic = Nothing
    Private m_GlobalData As IMirrorGlobalData = Nothing
    ''' <summary>
    ''' Tri-state overrides for visible, locked, readable, writeable, non-persistent, invalid and
    ''' modified. A null override makes the Is... properties fall back to the State letters or to
    ''' the tag state.
    ''' </summary>
    Private m_ViewProperties As New CParamProperties
    Private m_ComRefParams As ICS.Libraries.ProcessModel.CProcessObjectList = Nothing

    ''' <summary>
    ''' Starts undefined. OrderCompleted sets it to Device after a successful transfer of a
    ''' non-optional value.
    ''' </summary>
    Private m_ParameterSource As MIDETRA.DTM.Model.DataBinding.ParameterSource = DataBinding.ParameterSource._undefined

    ''' <summary>
    ''' -1 means no local override, so ValueIconIndex defers to the parameter class.
    ''' </summary>
    Private m_ValueIconIndex As Integer = -1

    ''' <summary>
    ''' While set, ConfirmOrder refuses read and sync-registered orders, and OrderCompleted suspends
    ''' the transaction of completing reads. Values read from the device are then not taken over.
    ''' </summary>
    Private m_ProtectedByEdit As Boolean = False

    ''' <summary>
    ''' Invoked at the end of ResolveDepend with this parameter, after the parameter class has been
    ''' resolved.
    ''' </summary>
    Public Delegate Sub OnResolveDependDelegate(ByVal aParameter As CParameter)
    Private m_OnResolveDepend As OnResolveDependDelegate = Nothing

#End Region

#Region " Private helper methods "

    ''' <summary>
    ''' Looks up the dependency named astrPropName and wraps it in a CDependAction. It returns False
    ''' for an empty name or when the action cannot run with a Boolean result; otherwise it attaches
    ''' action context and client and returns the action's result. Example: ConfirmOrder for an
    ''' order that is neither read nor write passes an empty name, so the order is refused.
    ''' </summary>
    Private Function ExecuteBoolAction(ByVal astrPropName As String, ByVal aAction As PrivateFunctions.CCallContext.eAction, ByVal astrClient As String, ByRef abCalled As Boolean) As Boolean
        If astrPropName = String.Empty Then Return False
        Dim depend As ICS.Libraries.ProcessModel.CProcessDepend = m_Dependences.GetDepend(astrPropName)
        Dim dependAction As New CDependAction(depend, astrPropName, Me.Name)
        If Not dependAction.IsExecutable(TypeCode.Boolean) Then Return False
        dependAction.Attach(astrPropName, aAction, astrClient)
        Return dependAction.ExecuteBool(abCalled)
    End Function

    ''' <summary>
    ''' In GetCompareCondition only the letter N may follow "!".
    ''' </summary>
    Private Shared cCompStateExcluded As Char() = New Char() {"N"c}
    ''' <summary>
    ''' Indexed by CInt(eCompare): row 0 is for cpOffline, row 1 for cpOnline.
    ''' </summary>
    Private Shared cCompStateIncluded As Char()() = New Char()() { _
        New Char() {"C"c, "W"c}, _
        New Char() {"C"c, "W"c, "R"c} _
    }

    ''' <summary>
    ''' Property names added to the controlling list in a data-model context; PreEdit and PostEdit
    ''' are also the action names run by DoPreEdit and DoPostEdit.
    ''' </summary>
    Private Shared ReadOnly m_strProperties As String() = New String() {"PreEdit", "PostEdit", "Conversion", "PARAMCLASS"}
    ''' <summary>
    ''' Property names added in a communication context; ConfirmOrder runs PreRead and PreWrite, and
    ''' ResponseOrder runs PostRead and PostWrite.
    ''' </summary>
    Private Shared ReadOnly m_strComProperties As String() = New String() {"PreRead", "PostRead", "PreWrite", "PostWrite"}

#End Region

#Region " Static helper methods "

    ''' <summary>
    ''' An explicit override wins; a null override falls back to whether the State letter is set.
    ''' Example: Readable null and State "RW" gives IsStateSet("R") = True.
    ''' </summary>
    Private Function IsEnabled(ByVal aTriState As ICS.Libraries.Core.CTriState, ByVal astrState As String) As Boolean
        If Not aTriState.IsNull() Then Return aTriState.Equals(True)
        Return IsStateSet(astrState)
    End Function

    ''' <summary>
    ''' Maps NaN and infinity text in the invariant or current culture to the XmlConvert spelling
    ''' ("NaN", "INF", "-INF"). Any other string is returned unchanged.
    ''' </summary>
    Private Function ConvertSpecialNumericValues(ByVal aValue As String) As String
        Select Case aValue
            Case m_ClrCurrentNaN, m_ClrInvariantNaN
                Return m_XmlNaN
            Case m_ClrCurrentPositiveInf, m_ClrInvariantPositiveInf
                Return m_XmlPositiveInf
            Case m_ClrCurrentNegativeInf, m_ClrInvariantNegativeInf
                Return m_XmlNegativeInf
        End Select
        Return aValue
    End Function

    ''' <summary>
    ''' VALUE, STRING and ACTION map to StringParam, COMBOBOX and TOGGLE to ListParam, and BITLIST
    ''' to BitListParam. Any other class leaves the enum at its default value. Style passes
    ''' ModelClass, which has already cut "STRING..." prefixes down to "STRING".
    ''' </summary>
    Protected Shared Function GetParameterStyle(ByVal aParameterClass As String) As MIDETRA.DTM.Model.DataBinding.ParameterStyle
        Dim eStyle As MIDETRA.DTM.Model.DataBinding.ParameterStyle = Nothing
        Select Case aParameterClass
            Case "VALUE" : eStyle = DataBinding.ParameterStyle.StringParam
            Case "STRING", "ACTION" : eStyle = DataBinding.ParameterStyle.StringParam
            Case "COMBOBOX", "TOGGLE" : eStyle = DataBinding.ParameterStyle.ListParam
            Case "BITLIST" : eStyle = DataBinding.ParameterStyle.BitListParam
        End Select
        Return eStyle
    End Function

    ''' <summary>
    ''' True only for finite numbers that parse with NumberStyles.Float in the invariant culture.
    ''' Every special-value spelling is rejected first because Double.TryParse accepts the invariant
    ''' NaN and infinity symbols. Float allows no thousands separator, so "1e3" gives True and "1,5"
    ''' gives False.
    ''' </summary>
    Protected Shared Function IsXmlNumeric(ByVal astrValue As String) As Boolean
        Select Case astrValue
            Case m_XmlNaN, m_XmlPositiveInf, m_XmlNegativeInf
                Return False
        End Select

        Select Case astrValue
            Case m_ClrInvariantNaN, m_ClrInvariantPositiveInf, m_ClrInvariantNegativeInf
                Return False
            Case m_ClrCurrentNaN, m_ClrCurrentPositiveInf, m_ClrCurrentNegativeInf
                Return False
        End Select

        Dim dValue As Double = 0
        Return (Double.TryParse(astrValue, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, dValue))
    End Function

#End Region

#Region " Private properties "

    ''' <summary>
    ''' True only when Class is exactly "VALUE". The display methods then normalise special values
    ''' for such parameters.
    ''' </summary>
    Protected ReadOnly Property IsNumeric() As Boolean
        Get
            Return GetPropertyString("Class") = "VALUE"
        End Get
    End Property

    ''' <summary>
    ''' Delegates to the parameter class with this tag's Range, filling aRawValues by reference. It
    ''' returns Nothing when there is no class or the class reports failure; ValueList and
    ''' RawDisplayList depend on this.
    ''' </summary>
    Protected Function GetRawDispValues(ByRef aRawValues() As ICS.Libraries.ProcessModel.CProcessValue) As String()
        Dim aStrings As String() = Nothing
        Dim paramClass As CParameterClass = Me.ParameterClass()
        If (paramClass Is Nothing) Then Return Nothing
        If (paramClass.GetRawDispValues(Me.Range, aRawValues, aStrings) = False) Then Return Nothing
        Return aStrings
    End Function

#End Region

#Region " Protected properties "

    ''' <summary>
    ''' Resolves the named dependency and returns its value. An empty value passes through
    ''' unconverted, and a value of another type is converted to aDataType through the CProcessValue
    ''' constructor.
    ''' </summary>
    Protected Function GetPropertyValue(ByVal astrPropName As String, ByVal aDataType As TypeCode) As ICS.Libraries.ProcessModel.CProcessValue
        If (m_Dependences Is Nothing) Then Return ICS.Libraries.ProcessModel.CProcessValue.Empty
        Dim depend As ICS.Libraries.ProcessModel.CProcessDepend = m_Dependences.GetDepend(astrPropName)
        depend = depend.Resolve()
        Dim aValue As ICS.Libraries.ProcessModel.CProcessValue = depend.Value
        If aValue.IsEmpty Then Return aValue
        If (aValue.DataType = aDataType) Then Return aValue
        Return New ICS.Libraries.ProcessModel.CProcessValue(aValue, aDataType)
    End Function

    ''' <summary>
    ''' Nothing when there are no dependences or when PARAMCLASS maps to the invalid-dependency
    ''' exemplar; otherwise the TryCast result, which callers still test for Nothing.
    ''' </summary>
    Protected ReadOnly Property ParameterClass() As CParameterClass
        Get
            If (m_Dependences Is Nothing) Then Return Nothing
            Dim depend As ICS.Libraries.ProcessModel.CProcessDepend = m_Dependences.GetDepend("PARAMCLASS")
            If (depend Is ICS.Libraries.ProcessModel.CInvalidDepend.Exemplar) Then Return Nothing
            Return CParameterClass.TryCast(depend)
        End Get
    End Property

    Protected Property ProtectedByEdit() As Boolean
        Get
            Return m_ProtectedByEdit
        End Get
        Set(ByVal abProt As Boolean)
            m_ProtectedByEdit = abProt
        End Set
    End Property

#End Region

#Region " Overridden CClonable "

    ''' <summary>
    ''' Does nothing extra when the provider reports this object as not cloned. Otherwise the
    ''' dependences and view properties taken over by reference in the copy constructor are replaced
    ''' by clones, so later changes don't reach the source. The semantic remains shared.
    ''' </summary>
    Protected Overrides Function Init(ByVal aProvider As ICS.Libraries.Core.ICloneProvider) As Boolean
        If Not MyBase.Init(aProvider) Then Return False
        If (aProvider.IsCloned(Me) Is ICS.Libraries.Core.CTriState.FALSE) Then Return True
        If Not (m_Dependences Is Nothing) Then m_Dependences = m_Dependences.Clone(aProvider)
        m_ViewProperties = DirectCast(m_ViewProperties.Clone(aProvider), CParamProperties)
        Return True
    End Function

#End Region

#Region " Overridden CMessageHandler "

    ''' <summary>
    ''' Reads through m_GlobalData, so it needs the global data set by a constructor.
    ''' </summary>
    Protected Overrides ReadOnly Property EventLog() As ICS.Libraries.EventLog.IEventLog
        Get
            Return m_GlobalData.Environment.EventLog()
        End Get
    End Property

#End Region

#Region " Public interface "

    ''' <summary>
    ''' False when there is no parameter class; otherwise the class decides.
    ''' </summary>
    Public ReadOnly Property IsControl() As Boolean
        Get
            Dim paramClass As CParameterClass = Me.ParameterClass()
            If paramClass Is Nothing OrElse (paramClass Is ICS.Libraries.ProcessModel.CInvalidDepend.Exemplar) Then Return False
            Return paramClass.IsControl
        End Get
    End Property

    ''' <summary>
    ''' ccComplete counts as a data-model context as well.
    ''' </summary>
    Public Shared Function IsDataModelContext(ByVal anContext As eControlingContext) As Boolean
        If anContext <> eControlingContext.ccDataModel _
        AndAlso anContext <> eControlingContext.ccComplete Then Return False
        Return True
    End Function

    ''' <summary>
    ''' ccComplete counts as a communication context as well.
    ''' </summary>
    Public Shared Function IsCommunicationContext(ByVal anContext As eControlingContext) As Boolean
        If anContext <> eControlingContext.ccCommunication _
        AndAlso anContext <> eControlingContext.ccComplete Then Return False
        Return True
    End Function

    Public Shared Function GetSemanticCondition() As ICS.Libraries.ProcessModel.IProcessObjectSelectCondition
        Return New CParameterSelectSemantic()
    End Function

    ''' <summary>
    ''' Without exclusions the include condition is returned alone. Otherwise the result is "include
    ''' AND NOT exclude", e.g. ("CW", "N") selects parameters with C and W set and N not set.
    ''' </summary>
    Public Shared Function GetStateCondition(ByVal astrInclude As String, ByVal astrExclude As String) As ICS.Libraries.ProcessModel.IProcessObjectSelectCondition
        If astrExclude = String.Empty Then Return New CParameterSelectState(astrInclude)
        Return New ICS.Libraries.ProcessModel.CProcessSelectAnd( _
            New CParameterSelectState(astrInclude), _
            New ICS.Libraries.ProcessModel.CProcessSelectNot( _
                New CParameterSelectState(astrExclude) _
            ) _
        )
    End Function

    ''' <summary>
    ''' Splits astrStates into included letters and letters preceded by "!". It returns Nothing when
    ''' an excluded letter is not N or an included letter is outside the row for anCompare. Trim
    ''' leaves an empty string only when every character is in the set. Example: cpOnline with
    ''' "CR!N" gives include "CR" and exclude "N", hence GetStateCondition("CR", "N"); cpOffline
    ''' with "R" leaves "R" and gives Nothing.
    ''' </summary>
    Public Shared Function GetCompareCondition(ByVal anCompare As eCompare, ByVal astrStates As String) As ICS.Libraries.ProcessModel.IProcessObjectSelectCondition
        Dim nIndex As Integer
        Dim aStates As Char() = astrStates.ToCharArray
        Dim strStExcl As String
        Dim strStIncl As String
        strStIncl = String.Empty
        strStExcl = String.Empty
        For nIndex = 0 To aStates.Length - 1
            ' Incrementing nIndex here makes the loop step past the letter that follows "!", so
            ' that letter is not also counted as included.
            If aStates(nIndex) = "!"c Then
                nIndex += 1
                strStExcl &= aStates(nIndex)
            Else
                strStIncl &= aStates(nIndex)
            End If
        Next
        Dim strInvalidStateExcl As String = strStExcl.Trim(cCompStateExcluded)
        If strInvalidStateExcl.Length <> 0 Then Return Nothing
        Dim strInvalidStateIncl As String = strStIncl.Trim(cCompStateIncluded(CInt(anCompare)))
        If strInvalidStateIncl.Length <> 0 Then Return Nothing
        Return GetStateCondition(strStIncl, strStExcl)
    End Function

#End Region

#Region " Zenvitec Config Data Dependency "

    ''' <summary>
    ''' Ignored when no parameter class is present.
    ''' </summary>
    Public Sub AddConditionDepend(ByVal depend As CConditionDepend)
        Dim paramClass As CParameterClass = Me.ParameterClass()
        If (paramClass Is Nothing) Then Return
        paramClass.AddConditionDepend(depend)
    End Sub

#End Region

    ''' <summary>
    ''' Must be set before the property lookups, actions and ResolveDepend can return anything other
    ''' than their empty fallbacks.
    ''' </summary>
    Public WriteOnly Property Dependences() As CZenvitecDependRecord
        Set(ByVal avalue As CZenvitecDependRecord)
            m_Dependences = avalue
        End Set
    End Property

    Public WriteOnly Property OnResolveDepend() As OnResolveDependDelegate
        Set(ByVal avalue As OnResolveDependDelegate)
            m_OnResolveDepend = avalue
        End Set
    End Property

#Region " Zenvitec capabilities "

    ''' <summary>
    ''' True only when the DIAGNOSTICS dependency is a CFunctionDepend. ResponseOrder then runs
    ''' DIAGNOSTICS instead of PostRead after a read.
    ''' </summary>
    Public ReadOnly Property IsDiagnostics() As Boolean
        Get
            If (m_Dependences Is Nothing) Then Return False
            Dim depend As ICS.Libraries.ProcessModel.CProcessDepend = m_Dependences.GetDepend("DIAGNOSTICS")
            If (depend Is Nothing) OrElse (Not TypeOf depend Is CFunctionDepend) Then Return False
            Return True
        End Get
    End Property

#End Region

#Region " Semantic "

    Public ReadOnly Property Semantic() As CParameterSemantic
        Get
            Return m_Semantic
        End Get
    End Property

#End Region

#Region " View "

    ''' <summary>
    ''' Returns the total count reported by AddParams across both lists. ccComplete adds both name
    ''' lists, and ccUnknown adds none and returns 0.
    ''' </summary>
    Public Function BuildControlingParams(ByVal aParamList As CControlingParamList, ByVal anContext As eControlingContext) As Integer
        Dim addParams As Integer = 0
        If IsDataModelContext(anContext) Then
            addParams = aParamList.AddParams(m_strProperties, m_Dependences)
        End If
        If IsCommunicationContext(anContext) Then
            addParams += aParamList.AddParams(m_strComProperties, m_Dependences)
        End If
        Return addParams
    End Function

    ''' <summary>
    ''' Converts to this tag's own data type.
    ''' </summary>
    Public Function GetPropertyValue(ByVal astrPropName As String) As ICS.Libraries.ProcessModel.CProcessValue
        Return GetPropertyValue(astrPropName, MyBase.DataType)
    End Function

    ''' <summary>
    ''' Requests the value as a string before calling ToString, so numeric properties such as Class
    ''' codes come back in their string form.
    ''' </summary>
    Public Function GetPropertyString(ByVal astrPropName As String) As String
        Dim aValue As ICS.Libraries.ProcessModel.CProcessValue = GetPropertyValue(astrPropName, TypeCode.String)
        Return aValue.ToString
    End Function

    ''' <summary>
    ''' Returns "#NDEF#" for an empty value or a missing class; otherwise the class formats the
    ''' value. For a "VALUE" class, NaN and infinity texts are then replaced by their XmlConvert
    ''' spelling.
    ''' </summary>
    Public Function GetClassDisplayValue(ByVal aValue As ICS.Libraries.ProcessModel.CProcessValue) As String
        If (aValue.IsEmpty()) Then Return "#NDEF#"
        Dim paramClass As CParameterClass = Me.ParameterClass()
        If (paramClass Is Nothing) Then Return "#NDEF#"
        Dim strValue As String = paramClass.Format(aValue, Me)
        If IsNumeric Then strValue = ConvertSpecialNumericValues(strValue)
        Return strValue
    End Function

    ''' <summary>
    ''' Same as the overload above, but the class formats the tag's current value itself.
    ''' </summary>
    Public Function GetClassDisplayValue() As String 'parametervalue base
        Dim paramClass As CParameterClass = Me.ParameterClass()
        If (paramClass Is Nothing) Then Return "#NDEF#"
        Dim strValue As String = paramClass.Format(Me)
        If IsNumeric Then strValue = ConvertSpecialNumericValues(strValue)
        Return strValue
    End Function

    ''' <summary>
    ''' Wraps the parameter class as an action and returns its function dependency only when it is
    ''' executable with an Object result; otherwise Nothing.
    ''' </summary>
    Public Function GetExternalControlDepend() As CFunctionDepend
        Dim paramClass As CParameterClass = Me.ParameterClass()
        Dim dependAction As New CDependAction(paramClass, "PARAMCLASS", Me.Name)
        If Not dependAction.IsExecutable(TypeCode.Object) Then Return Nothing
        Return dependAction.FunctionDepend
    End Function

    ''' <summary>
    ''' The timestamp is adjusted when the incoming value has none or carries the tag's own
    ''' timestamp. An equal value keeps the tag's timestamp so it does not look newer, and a
    ''' different value is stamped with the current UTC time. CProcessValue is a reference type, so
    ''' the caller's object is changed.
    ''' </summary>
    Public Function SetValueModified(ByVal astrClient As String, ByVal aValue As ICS.Libraries.ProcessModel.CProcessValue, ByVal abForced As Boolean) As Boolean
        If Not aValue.HasTimeStamp OrElse aValue.TimeStamp = Me.TimeStamp Then
            If Me.Value = aValue Then
                aValue.TimeStamp = Me.TimeStamp
            Else
                aValue.TouchUTC()
            End If
        End If
        ' Without a ParameterNotify the value is stored directly. Otherwise the global client name
        ' is swapped for the empty history key, and the notifier decides, taking abForced into
        ' account.
        Dim parameterNotify As IParameterNotify = m_GlobalData.ParameterNotify()
        If parameterNotify Is Nothing Then Return SetValue(aValue, True)
        If astrClient = CPrivateFunction.GLOBALCLIENT Then astrClient = ICS.Libraries.ProcessModel.CProcessHistoryClient.EmptyKey
        Return parameterNotify.SetValue(astrClient, Me, aValue, abForced)
    End Function

    ''' <summary>
    ''' Returns False without a notifier. A control parameter only runs PostEdit and returns False.
    ''' Text equal to the current display text is a no-op returning False. Otherwise the text is
    ''' parsed, stamped with the current time and handed to the notifier; the error is cleared only
    ''' when the notifier reports a change.
    ''' </summary>
    Public Function EditValue(ByVal astrClient As String, ByVal astrValue As String, ByVal aNotify As IParameterNotify) As Boolean
        If aNotify Is Nothing Then Return False
        If IsControl Then
            DoPostEdit(astrClient)
            Return False
        End If
        If GetClassDisplayValue() = astrValue Then Return False
        Dim aChangedValue As ICS.Libraries.ProcessModel.CProcessValue = GetClassRawValue(astrValue)
        aChangedValue.TouchUTC()
        Dim bChanged As Boolean = aNotify.EditValue(astrClient, Me, aChangedValue)
        If bChanged Then ClearError()
        Return bChanged
    End Function

    ''' <summary>
    ''' Runs the PreEdit action in edit context; the result is False if no Boolean PreEdit action
    ''' can run. Whether it was called is discarded.
    ''' </summary>
    Public Function DoPreEdit(ByVal astrClient As String) As Boolean
        Dim bCalled As Boolean = False
        Return ExecuteBoolAction("PreEdit", PrivateFunctions.CCallContext.eAction.acEdit, astrClient, bCalled)
    End Function

    ''' <summary>
    ''' Same as DoPreEdit for the PostEdit action; EditValue calls this for control parameters.
    ''' </summary>
    Public Function DoPostEdit(ByVal astrClient As String) As Boolean
        Dim bCalled As Boolean = False
        Return ExecuteBoolAction("PostEdit", PrivateFunctions.CCallContext.eAction.acEdit, astrClient, bCalled)
    End Function

    ''' <summary>
    ''' 0 when the range reports IsTotal; otherwise the number of range intervals.
    ''' </summary>
    Public ReadOnly Property RangeCount() As Integer
        Get
            If (MyBase.Range.IsTotal) Then Return 0
            Return MyBase.Range.Count
        End Get
    End Property

    ''' <summary>
    ''' One entry per range interval; the whole array is Nothing when the range reports IsTotal. An
    ''' entry is Nothing where the minimum is missing or equals the data type's MinValue, i.e. the
    ''' lower end is open. Otherwise the entry is the class display text. OrElse keeps Equals from
    ''' running on a missing value.
    ''' </summary>
    Public ReadOnly Property RangeMinValues() As String()
        Get
            Dim rValue As String()
            If (MyBase.Range.IsTotal) Then Return Nothing
            ReDim rValue(MyBase.Range.Count - 1)
            Dim aValue As ICS.Libraries.ProcessModel.CProcessValue
            For nIdx As Integer = 0 To MyBase.Range.Count - 1
                aValue = MyBase.Range.GetMin(nIdx)
                If aValue Is Nothing OrElse aValue.Equals(ICS.Libraries.ProcessModel.CProcessValue.MinValue(aValue.DataType)) Then
                    rValue(nIdx) = Nothing
                Else
                    rValue(nIdx) = GetClassDisplayValue(aValue)
                End If
            Next
            Return rValue
        End Get
    End Property

    ''' <summary>
    ''' Mirror of RangeMinValues for the upper ends, using the data type's MaxValue as the open-end
    ''' marker.
    ''' </summary>
    Public ReadOnly Property RangeMaxValues() As String()
        Get
            Dim rValue As String()
            If (MyBase.Range.IsTotal) Then Return Nothing
            ReDim rValue(MyBase.Range.Count - 1)
            Dim aValue As ICS.Libraries.ProcessModel.CProcessValue
            For nIdx As Integer = 0 To MyBase.Range.Count - 1
                aValue = MyBase.Range.GetMax(nIdx)
                If aValue Is Nothing OrElse aValue.Equals(ICS.Libraries.ProcessModel.CProcessValue.MaxValue(aValue.DataType)) Then
                    rValue(nIdx) = Nothing
                Else
                    rValue(nIdx) = GetClassDisplayValue(aValue)
                End If
            Next
            Return rValue
        End Get
    End Property

    ''' <summary>
    ''' Reads the full Class string, not ModelClass, so any suffix after "STRING" is still there for
    ''' ParseStringPrecision.
    ''' </summary>
    Public ReadOnly Property TextLength() As Integer
        Get
            Dim aClass As String = GetPropertyString("Class")
            Return CZenvitecParameterTable.ParseStringPrecision(aClass)
        End Get
    End Property

    ''' <summary>
    ''' Returns the enum default when there is no class. Control classes take precedence over the
    ''' Class-based mapping and give ControlParam.
    ''' </summary>
    Public ReadOnly Property Style() As MIDETRA.DTM.Model.DataBinding.ParameterStyle
        Get
            Dim paramClass As ICS.Libraries.ProcessModel.CProcessDepend = Me.ParameterClass()
            If (paramClass Is Nothing) OrElse (paramClass Is ICS.Libraries.ProcessModel.CInvalidDepend.Exemplar) Then Return Nothing
            If IsControl Then Return DataBinding.ParameterStyle.ControlParam
            Return GetParameterStyle(ModelClass)
        End Get
    End Property

    ''' <summary>
    ''' The global data's label formatter combines Label (from Name), ShortName and the given
    ''' tooltip text.
    ''' </summary>
    Public Function GetUiLabel(ByVal tooltiptext As String) As String
        Return Me.m_GlobalData.LabelFormatter.BuildLabel(Label, ShortName, tooltiptext)
    End Function

    ''' <summary>
    ''' Parses the text through the parameter class and reports out of range when CheckRange rejects
    ''' the result.
    ''' </summary>
    Public Function IsValueOutOfRange(ByVal aValue As String) As Boolean
        Dim aTestValue As ICS.Libraries.ProcessModel.CProcessValue = GetClassRawValue(aValue)
        Return (Not CheckRange(aTestValue))
    End Function

    ''' <summary>
    ''' String of single-letter flags taken from the "State" property and tested by IsStateSet.
    ''' </summary>
    Public ReadOnly Property StateFlags() As String
        Get
            Return GetPropertyString("State")
        End Get
    End Property

    ''' <summary>
    ''' True when every letter of astrStates occurs in StateFlags, and True for an empty request; a
    ''' "#NDEF#" state counts as no flags. Trimming stops at the first missing letter. Example:
    ''' flags "RWS" and request "SJ" leave "J", so the result is False.
    ''' </summary>
    Public Function IsStateSet(ByVal astrStates As String) As Boolean
        If astrStates = String.Empty Then Return True
        Dim strStates As String = Me.StateFlags
        If (strStates = "#NDEF#") Then Return False
        Dim strInvalidStateIncl As String = astrStates.Trim(strStates.ToCharArray)
        Return (strInvalidStateIncl.Length = 0)
    End Function

    Public ReadOnly Property IsAction() As Boolean
        Get
            Return IsStateSet("A")
        End Get
    End Property

    Public ReadOnly Property IsCheckDevice() As Boolean
        Get
            Return IsStateSet("C")
        End Get
    End Property

    ''' <summary>
    ''' Requires both S and J, so every job parameter also answers True to IsStatus.
    ''' </summary>
    Public ReadOnly Property IsJob() As Boolean
        Get
            Return IsStateSet("SJ")
        End Get
    End Property

    Public ReadOnly Property IsCheckVersion() As Boolean
        Get
            Return IsStateSet("SV")
        End Get
    End Property

    Public ReadOnly Property IsStatus() As Boolean
        Get
            Return IsStateSet("S")
        End Get
    End Property

    Public ReadOnly Property IsKeepUnchanged() As Boolean
        Get
            Return IsStateSet("U")
        End Get
    End Property

    Public ReadOnly Property IsExecute() As Boolean
        Get
            Return IsStateSet("X")
        End Get
    End Property

    ''' <summary>
    ''' Any Class starting with "STRING" (ordinal comparison) is reduced to "STRING", so
    ''' GetParameterStyle sees one name for all string lengths.
    ''' </summary>
    Public ReadOnly Property ModelClass() As String
        Get
            Dim strPropValue As String = GetPropertyString("Class")
            If strPropValue.StartsWith("STRING", StringComparison.Ordinal) Then Return "STRING"
            Return strPropValue
        End Get
    End Property

    ''' <summary>
    ''' String value of the resolved edit dependency; String.Empty when there is no class or no edit
    ''' dependency.
    ''' </summary>
    Public ReadOnly Property Edit() As String
        Get
            Dim paramClass As CParameterClass = Me.ParameterClass()
            If paramClass Is Nothing Then Return String.Empty
            Dim editDepend As ICS.Libraries.ProcessModel.CProcessDepend = paramClass.EditDepend()
            If editDepend Is Nothing Then Return String.Empty
            editDepend = editDepend.Resolve()
            Return editDepend.ValueIfString
        End Get
    End Property

    ''' <summary>
    ''' Only a non-function conversion dependency yields text; a CFunctionDepend gives String.Empty,
    ''' as does a missing class or dependency.
    ''' </summary>
    Public ReadOnly Property Conversion() As String
        Get
            Dim paramClass As CParameterClass = Me.ParameterClass()
            If paramClass Is Nothing Then Return String.Empty
            Dim conversionDepend As ICS.Libraries.ProcessModel.CProcessDepend = paramClass.ConversionDepend()
            If (conversionDepend Is Nothing OrElse TypeOf conversionDepend Is CFunctionDepend) Then Return String.Empty
            conversionDepend = conversionDepend.Resolve()
            Return conversionDepend.ValueIfString
        End Get
    End Property

    ''' <summary>
    ''' Read straight from the view properties, with no fallback to State letters.
    ''' </summary>
    Public ReadOnly Property IsVisible() As Boolean Implements IGroupItemProperties.IsVisible
        Get
            Return m_ViewProperties.IsVisible
        End Get
    End Property

    Public ReadOnly Property IsLocked() As Boolean Implements IGroupItemProperties.IsLocked
        Get
            Return m_ViewProperties.IsLocked
        End Get
    End Property

    ''' <summary>
    ''' The explicit Readable override, or the "R" State letter when no override is set.
    ''' </summary>
    Public Overrides ReadOnly Property IsReadable() As Boolean Implements IGroupItemProperties.IsReadable
        Get
            Return IsEnabled(m_ViewProperties.Readable, "R")
        End Get
    End Property

    ''' <summary>
    ''' The explicit Writeable override, or the "W" State letter when no override is set.
    ''' </summary>
    Public Overrides ReadOnly Property IsWriteable() As Boolean Implements IGroupItemProperties.IsWriteable
        Get
            Return IsEnabled(m_ViewProperties.Writeable, "W")
        End Get
    End Property

    ''' <summary>
    ''' An explicit Modified override wins; otherwise the tag state's IsChanged decides.
    ''' </summary>
    Public ReadOnly Property IsModified() As Boolean
        Get
            Dim aState As ICS.Libraries.ProcessModel.CProcessTagState
            Dim tsModified As ICS.Libraries.Core.CTriState = m_ViewProperties.Modified()
            If Not tsModified.IsNull() Then Return tsModified.Equals(True)
            aState = MyBase.State()
            Return aState.IsChanged()
        End Get
    End Property

    ''' <summary>
    ''' A failed error code from the last order makes the parameter invalid even when the Invalid
    ''' override is explicitly False.
    ''' </summary>
    Public ReadOnly Property IsInvalid() As Boolean
        Get
            If IsInvalidModified Then Return True
            Return MyBase.m_ErrorCode.IsFailed()
        End Get
    End Property

    ''' <summary>
    ''' An explicit Invalid override wins; otherwise the tag state's IsViolated decides.
    ''' </summary>
    Public ReadOnly Property IsInvalidModified() As Boolean
        Get
            Dim aState As ICS.Libraries.ProcessModel.CProcessTagState
            Dim tsInvalid As ICS.Libraries.Core.CTriState = m_ViewProperties.Invalid()
            If Not tsInvalid.IsNull() Then Return tsInvalid.Equals(True)
            aState = MyBase.State()
            Return aState.IsViolated()
        End Get
    End Property

    Public Sub SetEnabled(ByVal astrProperty As String, ByVal abValue As Boolean)
        m_ViewProperties.SetEnabled(astrProperty, abValue)
    End Sub

    ''' <summary>
    ''' Getter: a fresh snapshot of the effective flags. Setter: only flags that differ from the
    ''' current effective value are written.
    ''' </summary>
    Public Property ArgProperties() As CArgProperties Implements IGroupItemProperties.ArgProperties
        Get
            Dim aArgProperties As New CArgProperties
            aArgProperties.Visible = Me.IsVisible
            aArgProperties.Locked = Me.IsLocked
            aArgProperties.Readable = Me.IsReadable
            aArgProperties.Writeable = Me.IsWriteable
            aArgProperties.NonPersistent = Me.IsNonPersistent
            aArgProperties.Invalid = Me.IsInvalid
            aArgProperties.Modified = Me.IsModified
            Return aArgProperties
        End Get
        Set(ByVal Value As CArgProperties)
            'if value is true do not set in m_ViewProperties if parameter (State tag) has 
            If Value.Visible <> Me.IsVisible() Then m_ViewProperties.SetEnabled(ICS.Libraries.ProcessModel.CParamProperties.eAttributes.atVisible, Value.Visible)
            If Value.Locked <> Me.IsLocked() Then m_ViewProperties.SetEnabled(ICS.Libraries.ProcessModel.CParamProperties.eAttributes.atLocked, Value.Locked)
            ' Readable, Writeable and NonPersistent pass, as the third argument, whether their
            ' State letter is set. That is the value the fallback would yield without an override.
            Dim strstate As String = StateFlags()
            If Value.Readable <> Me.IsReadable() Then m_ViewProperties.SetXorEnabled(ICS.Libraries.ProcessModel.CParamProperties.eAttributes.atRead, Value.Readable, strstate.IndexOf("R") <> -1)
            If Value.Writeable <> Me.IsWriteable() Then m_ViewProperties.SetXorEnabled(ICS.Libraries.ProcessModel.CParamProperties.eAttributes.atWrite, Value.Writeable, strstate.IndexOf("W") <> -1)
            If Value.NonPersistent <> Me.IsNonPersistent() Then m_ViewProperties.SetXorEnabled(ICS.Libraries.ProcessModel.CParamProperties.eAttributes.atNonpersistent, Value.NonPersistent, strstate.IndexOf("N") <> -1)
            ' Read once for Invalid and Modified. The Invalid fallback combines violation with a
            ' failed error code, matching IsInvalid.
            Dim aState As ICS.Libraries.ProcessModel.CProcessTagState = Me.State() 'all violations are set by readerrors breaks etc.
            If Value.Invalid <> Me.IsInvalid Then m_ViewProperties.SetXorEnabled(ICS.Libraries.ProcessModel.CParamProperties.eAttributes.atInvalid, Value.Invalid, aState.IsViolated Or m_ErrorCode.IsFailed)
            If Value.Modified <> Me.IsModified() Then m_ViewProperties.SetXorEnabled(ICS.Libraries.ProcessModel.CParamProperties.eAttributes.atModified, Value.Modified, aState.IsChanged)
        End Set
    End Property

    ''' <summary>
    ''' Takes the history value for any client; "#NDEF#" when there is none, otherwise its class
    ''' display text.
    ''' </summary>
    Public Function GetPersistentValue(ByVal aHistory As ICS.Libraries.ProcessModel.IProcessHistory) As String
        Dim aValue As ICS.Libraries.ProcessModel.CProcessValue = GetValue(ICS.Libraries.ProcessModel.CProcessHistoryClient.AnyClient, aHistory)
        If aValue Is Nothing Then Return "#NDEF#"
        Return GetClassDisplayValue(aValue)
    End Function

    Public Property ParameterSource() As MIDETRA.DTM.Model.DataBinding.ParameterSource
        Get
            Return m_ParameterSource
        End Get
        Set(ByVal avalue As MIDETRA.DTM.Model.DataBinding.ParameterSource)
            If Not (m_ParameterSource) = avalue Then
                'if not none already set but nothing else can be set than readed do not change
                m_ParameterSource = avalue
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing when no Default property exists; otherwise the default formatted like any other
    ''' value of this parameter.
    ''' </summary>
    Public Overridable ReadOnly Property DefaultValue() As String
        Get
            Dim aValue As ICS.Libraries.ProcessModel.CProcessValue = GetPropertyValue("Default", Me.DataType)
            If aValue.IsEmpty Then Return Nothing
            Return GetClassDisplayValue(aValue)
        End Get
    End Property

    ''' <summary>
    ''' Returns Empty for Nothing or a missing class. "+INF" is accepted as the XmlConvert spelling
    ''' "INF", which carries no sign, before the class parses the text.
    ''' </summary>
    Public Overridable Function GetClassRawValue(ByVal astrValue As String) As ICS.Libraries.ProcessModel.CProcessValue
        If astrValue Is Nothing Then Return ICS.Libraries.ProcessModel.CProcessValue.Empty
        Dim paramClass As CParameterClass = Me.ParameterClass()
        If paramClass Is Nothing Then Return ICS.Libraries.ProcessModel.CProcessValue.Empty
        If astrValue = "+" & m_XmlPositiveInf Then astrValue = m_XmlPositiveInf
        Return paramClass.Parse(astrValue, Me)
    End Function

    ''' <summary>
    ''' Taken from the Name property; GetUiLabel builds on it.
    ''' </summary>
    Public Overridable ReadOnly Property Label() As String Implements IGroupItemProperties.Label
        Get
            Return Me.GetPropertyString("Name")
        End Get
    End Property

    Public ReadOnly Property Help() As String
        Get
            Return Me.GetPropertyString("Comment")
        End Get
    End Property

    Public Overridable ReadOnly Property ShortName() As String
        Get
            Return Me.GetPropertyString("ShortName")
        End Get
    End Property

    ''' <summary>
    ''' A local non-negative value wins. Setting a negative value restores the class lookup, which
    ''' gives -1 without a class.
    ''' </summary>
    Public Overridable Property ValueIconIndex() As Integer
        Get
            If (m_ValueIconIndex >= 0) Then Return m_ValueIconIndex
            Dim paramClass As CParameterClass = Me.ParameterClass()
            If (paramClass Is Nothing) Then Return -1
            Return paramClass.ValueIconIndex
        End Get
        Set(ByVal Value As Integer)
            m_ValueIconIndex = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads PARAMETER_ICON as Int32; -1 when GetValue cannot produce an integer, e.g. for a
    ''' missing property.
    ''' </summary>
    Public ReadOnly Property IconIndex() As Integer
        Get
            Dim iValue As Integer
            If (Me.GetPropertyValue("PARAMETER_ICON", TypeCode.Int32).GetValue(iValue)) Then
                Return iValue
            End If
            Return -1
        End Get
    End Property

    ''' <summary>
    ''' The explicit NonPersistent override, or the "N" State letter when no override is set.
    ''' </summary>
    Public Overridable ReadOnly Property IsNonPersistent() As Boolean
        Get
            Return IsEnabled(m_ViewProperties.NonPersistent, "N")
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty array rather than Nothing, and replaces Nothing entries with String.Empty,
    ''' so consumers get no null entries.
    ''' </summary>
    Public Overridable ReadOnly Property ValueList() As String()
        Get
            Dim aRawValues As ICS.Libraries.ProcessModel.CProcessValue() = Nothing
            Dim aStrings As String() = GetRawDispValues(aRawValues)
            If (aStrings Is Nothing) Then Return New String() {}
            ' fill empty strings
            For nIndex As Integer = 0 To aStrings.Length - 1
                If (aStrings(nIndex) Is Nothing) Then aStrings(nIndex) = String.Empty
            Next
            Return aStrings
        End Get
    End Property

    ''' <summary>
    ''' Builds "raw:display" entries using the invariant-culture text of each raw value, skipping
    ''' Nothing raws and compacting the result. A missing display text becomes empty. Example: raws
    ''' {0, Nothing, 2} with texts {"Off", "x", "On"} give {"0:Off", "2:On"}. If every raw is
    ''' Nothing, ReDim to -1 leaves an empty array.
    ''' </summary>
    Public Overridable ReadOnly Property RawDisplayList() As String()
        Get
            Dim aRawValues As ICS.Libraries.ProcessModel.CProcessValue() = Nothing
            Dim aStrings As String() = GetRawDispValues(aRawValues)
            If (aStrings Is Nothing OrElse aRawValues Is Nothing) Then Return Nothing

            Dim aList As String() = New String(aRawValues.Length - 1) {}
            Dim nCount As Integer = 0
            For idx As Integer = 0 To aRawValues.Length - 1
                If (aRawValues(idx) Is Nothing) Then Continue For
                Dim strDispStr As String = String.Empty
                If (idx < aStrings.Length) Then strDispStr = aStrings(idx)
                aList(nCount) = aRawValues(idx).ToString(System.Globalization.CultureInfo.InvariantCulture) & ":" & strDispStr
                nCount += 1
            Next
            If (nCount < aList.Length) Then ReDim Preserve aList(nCount - 1)
            Return aList
        End Get
    End Property

    ''' <summary>
    ''' Only list classes have rows; for any other class, or none, the result is Nothing.
    ''' </summary>
    Public Overridable ReadOnly Property SelectedRow() As System.Collections.Hashtable
        Get
            Dim paramClass As CParameterClass = Me.ParameterClass()
            If Not TypeOf paramClass Is CParamListClass Then Return Nothing
            Return DirectCast(paramClass, CParamListClass).GetSelectedRow(Me.Value)
        End Get
    End Property

    ''' <summary>
    ''' astrType is not used; the key is looked up as a property converted to the tag's data type.
    ''' </summary>
    Public Overridable Function GetValueFromTypeKey(ByVal astrKey As String, ByVal astrType As String) As ICS.Libraries.ProcessModel.CProcessValue Implements IGroupItemProperties.GetValueFromTypeKey
        Return GetPropertyValue(astrKey)
    End Function

#End Region

#Region " Base class override "

    ''' <summary>
    ''' A descriptor carrying a clone provider skips the semantic setup. Otherwise a semantic is
    ''' built only when the descriptor has one, and a failing semantic Init fails the whole Init.
    ''' </summary>
    Public Overrides Function Init(ByVal aTagDesc As ICS.Libraries.ProcessModel.CProcessTagDesc) As Boolean
        If Not MyBase.Init(aTagDesc) Then Return False
        If aTagDesc.CloneProvider IsNot Nothing Then Return True
        ' This implicit conversion throws for any descriptor that is not a CZenvitecParamDesc.
        Dim aParamDesc As CZenvitecParamDesc = aTagDesc
        Dim semanticDesc As CZenvitecParamSemanticDesc = aParamDesc.SemanticDesc()
        If Not (semanticDesc Is Nothing) Then
            m_Semantic = New CParameterSemantic
            If Not m_Semantic.Init(semanticDesc) Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' With ProtectedByEdit set, sync-registered and read orders are refused; without it,
    ''' sync-registered orders are accepted without running actions. Remaining reads run PreRead and
    ''' writes run PreWrite under the global client, and that result confirms or refuses the order.
    ''' The CType requires the order to be a COrder.
    ''' </summary>
    Public Overrides Function ConfirmOrder(ByVal aOrder As ICS.Libraries.ProcessModel.CProcessOrder, ByVal anPos As Integer) As Boolean
        If m_ProtectedByEdit Then
            If aOrder.IsSyncRegistered OrElse aOrder.IsRead Then Return False
        Else
            If aOrder.IsSyncRegistered Then Return True
        End If
        Dim astrActionFunction As String = String.Empty
        If aOrder.IsRead Then
            astrActionFunction = "PreRead"
        ElseIf aOrder.IsWrite Then
            astrActionFunction = "PreWrite"
        End If
        Dim aCrnAction As PrivateFunctions.CCallContext.eAction = CType(aOrder, COrder).CurrentAction()
        Return ExecuteBoolAction(astrActionFunction, aCrnAction, CPrivateFunction.GLOBALCLIENT, False)
    End Function

    ''' <summary>
    ''' A read completing while ProtectedByEdit is set suspends its transaction, and a suspended
    ''' transaction records nothing. Otherwise the error code is taken over. For a successful
    ''' non-optional value the source becomes Device. After a write, the current value is stamped
    ''' with the order's timestamp and stored again.
    ''' </summary>
    Public Overrides Sub OrderCompleted(ByVal aOrder As ICS.Libraries.ProcessModel.CProcessOrder, ByVal anPos As Integer)
        Dim aTransId As ICS.Libraries.ProcessModel.IProcessTransId = aOrder.GetTransId(anPos)
        If aOrder.IsRead AndAlso m_ProtectedByEdit Then aTransId.Suspend() = True
        If aTransId.Suspend Then Return
        Dim aCOrder As COrder = CType(aOrder, COrder)
        m_ErrorCode = aCOrder.GetErrorCode(anPos)
        If Not m_ErrorCode.IsFailed() AndAlso Not aCOrder.IsOptionalValue(anPos) Then
            m_ParameterSource = DataBinding.ParameterSource.Device
            If Not aCOrder.IsRead() Then
                Dim aRawValue As ICS.Libraries.ProcessModel.CProcessValue = Me.Value()
                aRawValue.TimeStamp = aCOrder.GetProcessValue(anPos).TimeStamp
                SetValue(aRawValue, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Suspended transactions are skipped. After a read, DIAGNOSTICS (for diagnostics parameters)
    ''' or PostRead runs; after a write, PostWrite runs. A failing action sets UnknownError only for
    ''' a status parameter in an order whose ValidateType is not voNone. Example: validated read of
    ''' an "S" parameter whose PostRead returns False gives UnknownError, while any other failure is
    ''' ignored.
    ''' </summary>
    Public Overrides Sub ResponseOrder(ByVal aOrder As ICS.Libraries.ProcessModel.CProcessOrder, ByVal anPos As Integer)
        Dim aTransId As ICS.Libraries.ProcessModel.IProcessTransId = aOrder.GetTransId(anPos)
        If aTransId.Suspend Then Return
        Dim aCOrder As COrder = CType(aOrder, COrder)
        Dim astrPostfunc As String = String.Empty
        If aOrder.IsRead Then
            If IsDiagnostics Then
                astrPostfunc = "DIAGNOSTICS"
            Else
                astrPostfunc = "PostRead"
            End If
        ElseIf aOrder.IsWrite Then
            astrPostfunc = "PostWrite"
        End If
        Dim action As PrivateFunctions.CCallContext.eAction = aCOrder.CurrentAction
        Dim bCheckStatusError As Boolean = False
        If aCOrder.ValidateType <> COrder.eValidateType.voNone Then bCheckStatusError = IsStatus
        If Not ExecuteBoolAction(astrPostfunc, action, CPrivateFunction.GLOBALCLIENT, False) Then
            If Not bCheckStatusError Then Return
            m_ErrorCode = ICS.Libraries.ProcessModel.CProcessTagErrorCode.UnknownError
        End If
    End Sub

    ''' <summary>
    ''' Returns False with no dependences, leaving the ByRef arguments untouched; aNewValue is never
    ''' assigned. Otherwise m_Text, the unit and the range are filled from Comment, Unit and Range.
    ''' The range text uses ".." as separator in the tag's data type, e.g. "0..100". The class is
    ''' resolved before the callback runs, so the callback sees it resolved.
    ''' </summary>
    Public Overrides Function ResolveDepend(ByRef aNewValue As ICS.Libraries.ProcessModel.CProcessValue, ByRef aNewRange As ICS.Libraries.ProcessModel.CProcessRange, ByRef astrNewUnit As String) As Boolean
        If m_Dependences Is Nothing Then Return False
        m_Text = GetPropertyString("Comment")
        astrNewUnit = GetPropertyString("Unit")
        Dim strRange As String = GetPropertyString("Range")
        aNewRange = ICS.Libraries.ProcessModel.CProcessRange.Parse(strRange, "..", Me.DataType)

        ' resolve parameter class
        Dim viewPropertySource As IViewPropertySource = ParameterClass()
        If (viewPropertySource IsNot Nothing) Then viewPropertySource.Resolve()
        If (m_OnResolveDepend IsNot Nothing) Then m_OnResolveDepend(Me)
        Return True
    End Function

#End Region

#Region " Display sugar "

    ''' <summary>
    ''' Returns the base Text; ResolveDepend assigns m_Text from the Comment property.
    ''' </summary>
    Public Overloads ReadOnly Property Description() As String
        Get
            Return MyBase.Text
        End Get
    End Property

#End Region

#Region " Internal Client Usage Support for Comm Port"

    ''' <summary>
    ''' Creates the list on first use and returns True. ResolveServerKey casts every entry to
    ''' CParameter, so only CParameter instances fit, although the signature takes any CProcessTag.
    ''' </summary>
    Public Function AddComRefParam(ByVal aParameter As ICS.Libraries.ProcessModel.CProcessTag) As Boolean
        If (m_ComRefParams Is Nothing) Then m_ComRefParams = New ICS.Libraries.ProcessModel.CProcessObjectList
        m_ComRefParams.Add(aParameter)
        Return True
    End Function

    ''' <summary>
    ''' Dropping the list makes ResolveServerKey return this tag's own server key again and
    ''' ComRefParamList return an empty list.
    ''' </summary>
    Public Sub ClearComRefParam()
        If (m_ComRefParams Is Nothing) Then Return
        m_ComRefParams.Clear()
        m_ComRefParams = Nothing
    End Sub
    ''' <summary>
    ''' Builds a new list on each call; it stays empty when there are no referenced parameters.
    ''' </summary>
    Public ReadOnly Property ComRefParamList() As ICS.Libraries.ProcessModel.CProcessTagList
        Get
            Dim aList As New ICS.Libraries.ProcessModel.CProcessTagList()
            If (m_ComRefParams IsNot Nothing) Then
                ' create reference parameter list
                CType(aList, ICS.Libraries.ProcessModel.CProcessObjectArray).Create(m_ComRefParams, False)
            End If
            Return aList
        End Get
    End Property

    ''' <summary>
    ''' Without references, this tag's own server key. Otherwise the referenced parameters' keys
    ''' joined by commas in insertion order, e.g. "A" and "B" give "A,B".
    ''' </summary>
    Public Function ResolveServerKey() As String
        If (m_ComRefParams Is Nothing) Then Return m_TransId.ServerKey

        Dim strKey As String = String.Empty
        For idx As Integer = 0 To m_ComRefParams.Count - 1
            If (idx > 0) Then strKey &= ","
            Dim param As CParameter = CType(m_ComRefParams(idx), CParameter)
            strKey &= param.TransId().ServerKey
        Next
        Return strKey
    End Function

#End Region

End Class
