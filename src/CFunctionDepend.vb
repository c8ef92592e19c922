' Binds a parsed private function and its argument dependencies to the process model, so the
' function can run as a dependency value or as a control update. Parse splits the text into a
' function id and comma-separated arguments and stores one argument depend per row. At run time
' Serialize resolves those rows into an IPrivateFunctionArg array, flattening nested argument
' lists. GetValue and CallFunction then prepare the environment through GetRefreshedEnvironment,
' call CPrivateFunction, and pass any event it reports to the global function notifier. Parse must
' have set the function before Name, IsExecutable or execution are used.
Imports System
Imports System.Collections.Generic
Imports Microsoft.VisualBasic

' Imports the core of LANTAVIA libraries
Imports ICS.Libraries.Core

' Imports the eventlog of libraries
Imports ICS.Libraries.EventLog

' Imports the object access of LANTAVIA libraries
Imports ICS.Libraries.ProcessModel

' Imports the maths parser of LANTAVIA libraries
Imports ICS.Libraries.MathParser

Imports MIDETRA.DTM.Model.PrivateFunctions
Imports PF = MIDETRA.DTM.Model.PrivateFunctions


' --------------------------------------------------------------------------- '
' --- Namespace ------------------------------------------------------------ '
' --------------------------------------------------------------------------- '
' --------------------------------------------------------------------------- '
' --- class ---------------------------------------------------------------- '
' --------------------------------------------------------------------------- '
''' <summary>
'''  Function depend class implementation of PF.IFunctionDepend interface.
''' </summary>
Public Class CFunctionDepend
	Inherits CDependFuncArg
	Implements PrivateFunctions.IFunctionDepend
	' Member variables
	Private m_Function As CPrivateFunction = Nothing
	''' <summary>
	''' One-column table of argument depends, one row per comma-separated argument; it stays Nothing
	''' when the parsed function has no arguments.
	''' </summary>
	Private m_ArgDepend As CProcessDependTable = Nothing

	''' <summary>
	''' Supplies the call context, the application environment and the function notifier used on
	''' every call.
	''' </summary>
	Private m_GlobalData As IMirrorGlobalData = Nothing

	' Construction
	Protected Sub New()
	End Sub

	Public Sub New(ByVal aGlobalData As IMirrorGlobalData)
		m_GlobalData = aGlobalData
	End Sub

	''' <summary>
	''' The parsed function is shared with the source, while the argument table and the global data
	''' are replaced by the provider's clones.
	''' </summary>
	Protected Sub New(ByVal aDepend As CFunctionDepend, ByVal aProvider As ICloneProvider)
		m_Function = aDepend.m_Function
		m_ArgDepend = CCloneDependTableProvider.SelfCloneOf(aProvider, aDepend.m_ArgDepend)
		m_GlobalData = CType(CCloneProxy.SelfCloneOf(aProvider, aDepend.m_GlobalData), IMirrorGlobalData)
	End Sub

	' Implementation
	Private Function SplitFuncArgs(ByVal astrFunc As String, ByRef astrFuncId As String, ByRef astrFuncArgs As String) As Boolean
		' The id runs from the second character up to the first '(' and the arguments lie between
		' that and the last ')', so nested parentheses stay inside the argument text.
		Dim nArgsBegin As Integer = astrFunc.IndexOf("("c)
		Dim nArgsEnd As Integer = astrFunc.LastIndexOf(")"c)
		' Rejects empty text, a ')' before the '(', or only one of the two; a lone '(' fails
		' through nArgsBegin > -1. Example: 'xF(1,2)' has '(' at 2 and ')' at 6, giving id 'F' and
		' arguments '1,2'; 'xF' gives id 'F' and no arguments.
		If astrFunc.Length = 0 OrElse nArgsBegin > nArgsEnd OrElse nArgsBegin = -1 AndAlso nArgsEnd <> -1 Then
			Return False
		ElseIf nArgsBegin = -1 Then
			nArgsBegin = astrFunc.Length
		End If
		astrFuncId = astrFunc.Substring(1, nArgsBegin - 1).Trim()
		astrFuncArgs = String.Empty
		If nArgsEnd <> -1 Then
			astrFuncArgs = astrFunc.Substring(nArgsBegin + 1, nArgsEnd - (nArgsBegin + 1)).Trim()
		End If
		Return True
	End Function


	''' <summary>
	''' Walks column 0 of every row, resolves each depend and appends usable arguments to aArgList
	''' in row order. An argument that carries its own dependency table is expanded recursively in
	''' place, so nested lists come out flat. Any unresolvable or non-argument entry aborts with a
	''' trace and False, leaving aArgList partly filled.
	''' </summary>
	Private Function Serialize(ByVal aDependList As CProcessDependTable, ByVal aArgList As ArrayList) As Boolean
		If aDependList Is Nothing Then
			Return True
		End If
		Dim nColArg As Integer = 0
		For nRowArg As Integer = 0 To aDependList.RowCount - 1
			Dim dpndArg As CProcessDepend = aDependList.GetDepend(nRowArg, nColArg)
			dpndArg = dpndArg.Resolve(Nothing)
			If dpndArg Is CInvalidDepend.Exemplar Then
				CTraceLog.TraceError("Error executing function {0} argument {1} can not be resolved", m_Function.Name, dpndArg.ValueIfString)
				Return False
			End If
			' A null result is replaced by an empty string constant, which is then checked like
			' any other argument.
			If dpndArg Is CNullDepend.Exemplar Then
				dpndArg = New CConstValueDepend(String.Empty)
			End If
			If TypeOf dpndArg Is IPrivateFunctionArg Then
				Dim argDepend As IPrivateFunctionArg = CType(dpndArg, IPrivateFunctionArg)
				Dim dependList As CProcessDependTable = argDepend.Dependences
				If dependList Is Nothing Then
					Dim funcTyped As IFunctionArgument = argDepend.FuncArgument
					If funcTyped Is Nothing Then
						CTraceLog.TraceError("Error executing function {0}: invalid parameter", m_Function.Name)
						Return False
					End If
					aArgList.Add(argDepend)
				ElseIf Not Serialize(dependList, aArgList) Then
					Return False
				End If
			Else
				CTraceLog.TraceError("Error executing function {0}: invalid argument {1}", m_Function.Name, dpndArg.ValueIfString)
				Return False
			End If
		Next
		Return True
	End Function

	''' <summary>
	''' Builds the final argument array with implicit arguments first, then the flattened table.
	''' Example: two implicit values and three table rows give five entries, with the table ones at
	''' indices 2 to 4. With neither a table nor implicit arguments the array stays Nothing.
	''' </summary>
	Private Function Serialize(ByVal aDependList As CProcessDependTable, ByVal aImplizitArgs() As IPrivateFunctionArg, ByRef aFuncArgs() As IPrivateFunctionArg) As Boolean
		aFuncArgs = Nothing
		If aDependList Is Nothing AndAlso aImplizitArgs Is Nothing Then
			Return True
		End If

		Dim aArgList As New ArrayList()
		If Not Serialize(aDependList, aArgList) Then
			Return False
		End If
		Dim nImpLizitCount As Integer = 0
		If aImplizitArgs IsNot Nothing Then
			nImpLizitCount = aImplizitArgs.Length
		End If
		' When both sources are present but empty, this creates a zero-length array rather than
		' Nothing.
		ReDim aFuncArgs(nImpLizitCount + aArgList.Count - 1)
		For nImpLizitArgs As Integer = 0 To nImpLizitCount - 1
			aFuncArgs(nImpLizitArgs) = aImplizitArgs(nImpLizitArgs)
		Next
		For nFuncArgs As Integer = 0 To aArgList.Count - 1
			aFuncArgs(nFuncArgs + nImpLizitCount) = CType(aArgList.Item(nFuncArgs), IPrivateFunctionArg)
		Next
		Return True
	End Function

	''' <summary>
	''' RETRIEVE is replaced by the call context's current action and UPDATE by its current
	''' external-control action; any other action is used as given. The converted action is set on
	''' the environment from the global data before that environment is returned.
	''' </summary>
	Private Function GetRefreshedEnvironment(ByVal anAction As CCallContext.eAction) As CAppEnvironment
		Dim nAction As CCallContext.eAction = anAction
		Dim callContext As CCallContext = m_GlobalData.CallContext
		If anAction = CCallContext.eAction.RETRIEVE Then
			nAction = callContext.CurrentAction
		ElseIf anAction = CCallContext.eAction.DEPEND Then
			Dim nExtCtrlAction As CCallContext.eAction = callContext.CurrentExtCtrlAction
		ElseIf anAction = CCallContext.eAction.UPDATE Then
			nAction = callContext.CurrentExtCtrlAction
		End If
		Dim appEnvironment As CAppEnvironment = m_GlobalData.Environment
		appEnvironment.SetAction(CCallContext.ConvertAction(nAction))
		Return appEnvironment
	End Function

	''' <summary>
	''' Packs the call into the layout GetValue unpacks: client, then action, then optionally the
	''' first two caller values. A non-null argValues must hold at least two values, and any beyond
	''' the second are dropped. Example: ExecuteConversion passes two values, giving four entries,
	''' which GetValue turns into two implicit constant arguments.
	''' </summary>
	Protected Function Execute(ByVal astrClient As String, ByVal argValues() As CProcessValue, ByVal aAction As CCallContext.eAction) As CProcessValue
		Dim arrValues() As CProcessValue
		If argValues Is Nothing Then
			ReDim arrValues(1)
			arrValues(0) = New CProcessValue(astrClient)
			arrValues(1) = New CProcessValue(aAction)
			argValues = arrValues
		Else
			ReDim arrValues(3)
			arrValues(0) = New CProcessValue(astrClient)
			arrValues(1) = New CProcessValue(aAction)
			arrValues(2) = argValues(0)
			arrValues(3) = argValues(1)
			argValues = arrValues
		End If
		Return ResolvedValue(argValues)
	End Function

	' Implementation
	Protected Function CallFunction(ByVal apFunction As PrivateFunctions.CPrivateFunction.PrivFuncDelegate, ByVal aAction As CCallContext.eAction, ByVal astrClient As String) As Boolean
		Dim arrFuncArgs() As IPrivateFunctionArg = Nothing
		' Control updates use only the parsed arguments, with no implicit values in front.
		If Not Serialize(m_ArgDepend, Nothing, arrFuncArgs) Then
			Return False
		End If
		Dim ftctlEvent As IFunctionNotify.ftEvent = Nothing
		Dim bReturn As Boolean = CPrivateFunction.Update(apFunction, astrClient, arrFuncArgs, GetRefreshedEnvironment(aAction), ftctlEvent)
		' Events reported by the update are forwarded with True, whereas evaluation in GetValue
		' forwards them with False.
		If ftctlEvent <> Nothing Then
			m_GlobalData.FunctionNotify.Notify(ftctlEvent, True)
		End If
		Return bReturn
	End Function

	' Access
	Protected Overrides Function GetValue(ByVal argValues() As CProcessValue) As CProcessValue
		Dim arrFuncArgs() As IPrivateFunctionArg = Nothing
		Dim strClient As String = CPrivateFunction.GLOBALCLIENT
		Dim eAction As CCallContext.eAction = PF.CCallContext.eAction.RETRIEVE
		Dim arrImplicitArgs() As CConstValueDepend = Nothing
		' With no values the call runs for the global client with RETRIEVE; otherwise entry 0
		' names the client and entry 1 holds the action as an integer.
		If argValues IsNot Nothing Then
			strClient = argValues(0).ToString()
			Dim nAction As Integer = 0
			argValues(1).GetValue(nAction)
			eAction = CType(nAction, PF.CCallContext.eAction)
			' Only a four-entry call carries the two extra values, which are placed in front of
			' the parsed arguments as constants.
			If argValues.Length = 4 Then
				ReDim arrImplicitArgs(1)
				arrImplicitArgs(0) = New CConstValueDepend(argValues(2))
				arrImplicitArgs(1) = New CConstValueDepend(argValues(3))
			End If
		End If

		' Empty is returned both when the arguments cannot be serialized and when the function
		' cannot return any of this depend's data types; IsExecutable traces the latter case.
		If Not Serialize(m_ArgDepend, arrImplicitArgs, arrFuncArgs) Then
			Return CProcessValue.Empty
		ElseIf Not Me.IsExecutable(Me.DataTypes) Then
			Return CProcessValue.Empty
		End If

		Dim ftctlEvent As IFunctionNotify.ftEvent = Nothing
		Dim cvlResult As CProcessValue = m_Function.Execute(arrFuncArgs, GetRefreshedEnvironment(eAction), strClient, ftctlEvent)
		If ftctlEvent <> Nothing Then
			m_GlobalData.FunctionNotify.Notify(ftctlEvent, False)
		End If
		Return cvlResult
	End Function

	''' <summary>
	''' Returns Nothing for any other depend type, including Nothing itself, instead of throwing.
	''' </summary>
	Public Shared Shadows Function [TryCast](ByVal aDepend As CProcessDepend) As CFunctionDepend
		If Not (TypeOf aDepend Is CFunctionDepend) Then
			Return Nothing
		End If
		Return CType(aDepend, CFunctionDepend)
	End Function


	' Access
	Public ReadOnly Property IsControl() As Boolean
		Get
			' A control function is one that has been parsed and can return an Object.
			If m_Function Is Nothing OrElse Not Me.m_Function.IsExecutable(TypeCode.Object) Then
				Return False
			End If
			Return True
		End Get
	End Property

	Public Overloads Function IsExecutable(ByVal aReturnTypes() As TypeCode) As Boolean
		If Me.m_Function.IsExecutable(aReturnTypes) Then
			Return True
		End If
		CTraceLog.TraceError("Invalid return type of function {0}", m_Function.Name)
		Return False
	End Function

	Public Function Execute(ByVal astrClient As String, ByVal aAction As CCallContext.eAction) As CProcessValue
		Return Me.Execute(astrClient, Nothing, aAction)
	End Function

	''' <summary>
	''' Runs the function for the global client with DISPLAY and places the direction flag and the
	''' value ahead of the parsed arguments. For example, (True, v) reaches the function as True, v,
	''' then the table arguments.
	''' </summary>
	Public Function ExecuteConversion(ByVal abRawToDisplay As Boolean, ByVal aValue As CProcessValue) As CProcessValue
		Dim argValues() As CProcessValue = {New CProcessValue(abRawToDisplay), New CProcessValue(aValue)}
		Return Me.Execute(CPrivateFunction.GLOBALCLIENT, argValues, PF.CCallContext.eAction.DISPLAY)
	End Function

	' Structure change
	Public Function Parse(ByVal aParser As CZenvitecDependParser, ByVal aParam As CParameter, ByVal astrFunc As String, ByVal astrProperty As String, ByVal aReturnType As TypeCode) As Boolean
		' check wether function defined by arguments
		Dim nColArg As Integer
		Dim functionId As String = String.Empty
		Dim strFuncArgs As String = String.Empty
		' The error text is the raw function string, unchanged.
		If Not SplitFuncArgs(astrFunc, functionId, strFuncArgs) Then
			Dim strError As String = String.Format("{0}", astrFunc)
			aParser.Context.TraceError(aParam, astrProperty, strError)
			Return False
		End If


		' try create function with arguments 
		Dim func As New CPrivateFunction(aParser.Context.EventLog)
		If Not func.Parse(aParser, functionId, strFuncArgs, aReturnType) Then
			Dim strError As String = String.Format("can not create function {0}", functionId)
			aParser.Context.TraceError(aParam, astrProperty, strError)
			Return False
		End If
		' The function is kept while the arguments are parsed, but it is cleared again at the end
		' if any argument turns out invalid.
		m_Function = func
		' Without arguments the argument table is left as it was.
		If strFuncArgs = String.Empty Then
			Return True
		End If
		' split all properties
		Dim argStrings() As String = strFuncArgs.Split(New Char() {","c})
		' Arguments are split on every comma and stored as raw pieces. nColArg keeps its default
		' 0, so all arguments go into one column. Example: 'a,b' gives two rows.
		Dim argTable As CZenvitecDependTable = New CZenvitecDependTable()
		argTable.Create(argStrings.Length, 1)
		Dim nValids As Integer = 0
		For nRow As Integer = 0 To argStrings.Length - 1
			Dim dpndArg As CProcessDepend = aParser.ParseProperty(astrProperty, argStrings(nRow))
			' A depend that is independent yet is no function argument is stored as the invalid
			' exemplar, and the loop continues so that every bad argument is reported.
			If dpndArg.IsIndepend AndAlso Not (TypeOf dpndArg Is IPrivateFunctionArg) Then
				Dim strError As String = String.Format("function {0} has an invalid argument {1}", functionId, argStrings(nRow))
				aParser.Context.TraceError(aParam, astrProperty, strError)
				dpndArg = CInvalidDepend.Exemplar
			End If
			argTable.SetDepend(nRow, nColArg, dpndArg)
			If dpndArg IsNot CInvalidDepend.Exemplar Then
				nValids += 1
			End If
		Next

		' evaluate if valid
		If nValids <> argStrings.Length Then
			' Any invalid argument fails the whole parse and drops the function, leaving
			' m_ArgDepend as it was.
			m_Function = Nothing
			Return False
		End If
		m_ArgDepend = argTable
		Return True
	End Function

	' Access
	Public Overrides ReadOnly Property Name() As String
		Get
			Return String.Format("[FUNC]{0}", m_Function.ToString())
		End Get
	End Property

	Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
		Return New CFunctionDepend(Me, aProvider)
	End Function

	''' <summary>
	''' Collects the distinct parameters of all flattened arguments in first-seen order, using
	''' ArrayList.Contains for the duplicate check. It yields Nothing when the arguments cannot be
	''' serialized or there is no argument table.
	''' </summary>
	Public Overrides ReadOnly Property Parameters() As CParameter()
		Get
			Dim arrArgs() As IPrivateFunctionArg = Nothing
			If Not Serialize(m_ArgDepend, Nothing, arrArgs) Then
				Return Nothing
			End If
			If arrArgs Is Nothing Then
				Return Nothing
			End If
			Dim aParams As New ArrayList()
			For nArg As Integer = 0 To arrArgs.Length - 1
				Dim dependArg As IControlingDepend = arrArgs(nArg)
				Dim argParams As CParameter() = dependArg.Parameters
				If argParams Is Nothing Then
					Continue For
				End If
				For nParam As Integer = 0 To argParams.Length - 1
					If Not aParams.Contains(argParams(nParam)) Then
						aParams.Add(argParams(nParam))
					End If
				Next
			Next
			Return CType(aParams.ToArray(GetType(CParameter)), CParameter())
		End Get
	End Property

	' Function information
	Private Function AttachArgs() As PrivateFunctions.IFunctionArgumentEx() Implements PrivateFunctions.IFunctionDepend.AttachArgs
		Dim arrArgs() As IPrivateFunctionArg = Nothing
		If Not Serialize(m_ArgDepend, Nothing, arrArgs) Then
			Return Nothing
		End If
		Return CPrivateFunction.AttachArgs(arrArgs, m_GlobalData.Environment)
	End Function
	Private Sub DetachArgs(ByVal aFuncArgs() As PrivateFunctions.IFunctionArgumentEx, ByVal astrClient As String) Implements PrivateFunctions.IFunctionDepend.DetachArgs
		' An empty or missing client is mapped to the history client's empty key before detaching.
		If String.IsNullOrEmpty(astrClient) Then
			astrClient = CProcessHistoryClient.EmptyKey
		End If
		Dim ftctlEvent As IFunctionNotify.ftEvent = CPrivateFunction.DetachArgs(astrClient, aFuncArgs)
		If ftctlEvent <> Nothing Then
			m_GlobalData.FunctionNotify.Notify(ftctlEvent, True)
		End If
	End Sub

	' Function information
	Private ReadOnly Property ModuleName() As String Implements PrivateFunctions.IFunctionDepend.ModuleName
		Get
			Return m_Function.ModuleName
		End Get
	End Property
	Private ReadOnly Property FuncName() As String Implements PrivateFunctions.IFunctionDepend.FuncName
		Get
			Return m_Function.Name
		End Get
	End Property
	''' <summary>
	''' Evaluates with DEPEND and returns the raw object only when the result is typed Object; any
	''' other type, or a value that cannot be read, yields Nothing.
	''' </summary>
	Private Function Execute(ByVal astrClient As String) As Object Implements PrivateFunctions.IFunctionDepend.Execute
		Dim cvlResult As CProcessValue = Execute(astrClient, PF.CCallContext.eAction.DEPEND)
		If cvlResult.DataType <> TypeCode.Object Then
			Return Nothing
		End If
		Dim retObj As Object = Nothing
		If Not cvlResult.GetValue(retObj) Then
			Return Nothing
		End If
		Return retObj
	End Function
	Private Function Update(ByVal apUpdate As PrivateFunctions.CPrivateFunction.PrivFuncDelegate, ByVal aAction As CCallContext.eAction, ByVal astrClient As String) As Boolean Implements PrivateFunctions.IFunctionDepend.Update
		Return CallFunction(apUpdate, aAction, astrClient)
	End Function
	Private Function GetFunctionInfo() As System.Collections.IDictionary Implements PrivateFunctions.IFunctionDepend.GetFunctionInfo
		Dim idctReturn As IDictionary = m_Function.GetFunctionInfo()
		' IDictionary.Add throws if the function info already holds an AppPath entry.
		idctReturn.Add("AppPath", m_GlobalData.Environment.AppPath)
		Return idctReturn
	End Function
	Private ReadOnly Property Environment() As MIDETRA.DTM.PrivateFunctions.IAppEnvironment Implements PrivateFunctions.IFunctionDepend.Environment
		Get
			Return m_GlobalData.Environment
		End Get
	End Property

	''' <summary>
	''' Called only for the side effect of setting the action on the environment; the returned
	''' environment is discarded.
	''' </summary>
	Public Sub RefreshEnvironmentFromAction(ByVal anAction As CCallContext.eAction)
		GetRefreshedEnvironment(anAction)
	End Sub
End Class
