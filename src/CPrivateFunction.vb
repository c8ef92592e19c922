' Wraps a private function from a module so it can be looked up, type-checked and run against
' dependency arguments. Parse finds the function by ID in the function table, resolves its module
' and loads it for an expected return type. Execute and Update then attach each argument with the
' environment's user level, run the base implementation and detach the arguments again for a
' client. Detaching combines the notify events the arguments report. Attaching and detaching
' bracket every call, and if AttachArgs returns Nothing the base call gets Nothing.
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog
Imports MIDETRA.DTM.Model.PrivateFunctions

Public Class CPrivateFunction
    Inherits MIDETRA.DTM.Model.PrivateFunctions.CPrivateFunction

    Public Shared ReadOnly GLOBALCLIENT As String = "GLOBAL"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal aEventLog As IEventLog)
        MyBase.New(aEventLog)
    End Sub

    ''' <summary>
    ''' Returns Empty without attaching anything when the function was not loaded. The accepted
    ''' return types are passed to the base Execute.
    ''' </summary>
    Protected Function Execute(ByVal aFuncArgs() As IPrivateFunctionArg, _
        ByVal aEnvironment As MIDETRA.DTM.PrivateFunctions.IAppEnvironment, _
        ByVal aReturnTypes() As System.TypeCode, ByVal astrClient As String, _
        ByRef anNotifyEvent As IFunctionNotify.ftEvent) As CProcessValue

        If Exists = False Then Return CProcessValue.Empty

        Dim aFuncArguments() As MIDETRA.DTM.Model.PrivateFunctions.IFunctionArgumentEx = AttachArgs(aFuncArgs, aEnvironment)
        Dim vecRetVal As CProcessValue = MyBase.Execute(aFuncArguments, aEnvironment, aReturnTypes)
        ' Overwrites anNotifyEvent, whereas Update ORs into it. The arguments are detached
        ' whatever the call gave.
        anNotifyEvent = DetachArgs(astrClient, aFuncArguments)

        ' Compared by reference with Empty.
        If vecRetVal Is CProcessValue.Empty Then Return CProcessValue.Empty

        Return vecRetVal
    End Function

    ''' <summary>
    ''' Builds one attached entry per argument. An argument without a FuncArgument abandons the
    ''' whole list, and Nothing is returned.
    ''' </summary>
    Public Shared Function AttachArgs(ByVal aFuncArgs() As IPrivateFunctionArg, _
        ByVal aEnvironment As MIDETRA.DTM.PrivateFunctions.IAppEnvironment) As MIDETRA.DTM.Model.PrivateFunctions.IFunctionArgumentEx()

        Dim aFuncArguments() As MIDETRA.DTM.Model.PrivateFunctions.IFunctionArgumentEx = Nothing

        ' Obwohl aArgs ggf. keine Werte enthält, muss dennoch die Argument-Prüfung
        ' vollzogen werden. Schon die Anzahl der Argumente in der FKT-Deklaration
        ' entscheidet, ob Fkt. ausführbar oder nicht!
        If aFuncArgs Is Nothing Then
            ReDim aFuncArguments(-1)
        Else
            ReDim aFuncArguments(aFuncArgs.Length - 1)
            For nIndex As Integer = 0 To aFuncArgs.Length - 1
                Dim aFuncArgument As MIDETRA.DTM.Model.PrivateFunctions.IFunctionArgumentEx = _
                    aFuncArgs(nIndex).FuncArgument
                If aFuncArgument Is Nothing Then Return Nothing
                ' Each argument is attached with the environment's user level.
                aFuncArgument.Attach(aEnvironment.UserLevel)
                aFuncArguments(nIndex) = aFuncArgument
            Next
        End If

        Return aFuncArguments
    End Function

    Public Shared Function DetachArgs(ByVal astrClient As String, ByVal aFuncArgs() As MIDETRA.DTM.Model.PrivateFunctions.IFunctionArgumentEx) As IFunctionNotify.ftEvent
        Dim nNotifyEvent As IFunctionNotify.ftEvent = IFunctionNotify.ftEvent.none

        ' Nothing (no arguments were attached) gives no events. Events from all arguments are
        ' OR-ed, so 1 and 4 give 5.
        If aFuncArgs Is Nothing Then Return nNotifyEvent
        For nIndex As Integer = 0 To aFuncArgs.Length - 1
            nNotifyEvent = nNotifyEvent Or aFuncArgs(nIndex).Detach(astrClient)
        Next

        Return nNotifyEvent
    End Function

    ''' <summary>
    ''' Runs the delegate through the base class's shared Update between attach and detach. The
    ''' result is the delegate's Boolean, and events accumulate across successive calls on the
    ''' caller's variable.
    ''' </summary>
    Public Shared Function Update(ByVal apFunction As PrivFuncDelegate, _
        ByVal astrClient As String, ByVal aFuncArgs() As IPrivateFunctionArg, _
        ByVal aEnvironment As MIDETRA.DTM.PrivateFunctions.IAppEnvironment, _
        ByRef anNotifyEvent As IFunctionNotify.ftEvent) As Boolean

        Dim aFuncArguments() As MIDETRA.DTM.Model.PrivateFunctions.IFunctionArgumentEx = CPrivateFunction.AttachArgs(aFuncArgs, aEnvironment)
        ' Aus Logging-Gründen Parameter explizit übergeben, normal mit Me.Execute
        Dim bRet As Boolean = MIDETRA.DTM.Model.PrivateFunctions.CPrivateFunction.Update(apFunction, aFuncArguments, aEnvironment)
        anNotifyEvent = anNotifyEvent Or CPrivateFunction.DetachArgs(astrClient, aFuncArguments)

        Return bRet
    End Function

    ''' <summary>
    ''' False when no function is loaded, and True for a Nothing list. Otherwise the loaded return
    ''' type must appear in the list, so Double against {Double, String} gives True.
    ''' </summary>
    Public Overloads Function IsExecutable(ByVal aReturnTypes() As System.TypeCode) As Boolean
        If Exists = False Then Return False
        If aReturnTypes Is Nothing Then Return True

        Return (Array.IndexOf(aReturnTypes, MyBase.ReturnType) <> -1)
    End Function

    ''' <summary>
    ''' Wraps the single type in a one-element array for the list overload.
    ''' </summary>
    Public Overloads Function IsExecutable(ByVal aReturnType As System.TypeCode) As Boolean
        Return Me.IsExecutable(New System.TypeCode() {aReturnType})
    End Function

    ''' <summary>
    ''' The trimmed ID is searched in the table's "ID" column, and no match returns False. The
    ''' module name "DLL_PRIVATE" is replaced by the main table's module. An empty argument text is
    ''' filled from the stored structure through the ByRef parameter.
    ''' </summary>
    Public Function Parse( _
        ByVal aParser As CZenvitecDependParser, _
        ByVal astrFuncId As String, _
        ByRef astrFuncArgs As String, _
        ByVal aReturnType As System.TypeCode) As Boolean

        Dim vecFunctionTable As New CZenvitecFunctionTable()
        If vecFunctionTable.Open(aParser.Database) = False Then Return False

        Dim nFunction As Integer = vecFunctionTable.Find("ID", astrFuncId.Trim, 0)
        If nFunction = -1 Then Return False

        Dim nStatus As Integer
        Dim strId As String = vecFunctionTable.GetName(nFunction)
        Dim strModule As String = vecFunctionTable.GetFileName(nFunction)
        If strModule = "DLL_PRIVATE" Then
            Dim vecMainTable As New CZenvitecMainTable()
            If vecMainTable.Open(aParser.Database) = False Then Return False
            strModule = vecMainTable.GetDllPrivate
        End If

        If astrFuncArgs = String.Empty Then astrFuncArgs = vecFunctionTable.GetStructure(nFunction)
        ' A negative status fails. Zero means the return type differs from the expected one: it is
        ' traced, but the result still follows Exists.
        nStatus = Create(strModule, strId, aParser.AppPath, aReturnType)
        If nStatus < 0 Then Return False
        If nStatus = 0 Then
            Dim strWarning As String = String.Format("invalid return type {0} of function {1} must be {2}", ReturnType, astrFuncId, aReturnType)
            aParser.Context.TraceError(strWarning)
        End If

        Return Me.Exists
    End Function

    ''' <summary>
    ''' Accepts only the function's own return type.
    ''' </summary>
    Public Function Execute(ByVal aFuncArgs() As IPrivateFunctionArg, _
                ByVal aEnvironment As MIDETRA.DTM.PrivateFunctions.IAppEnvironment, _
                ByVal astrClient As String, ByRef anNotifyEvent As IFunctionNotify.ftEvent) As CProcessValue

        Dim aReturnTypes() As System.TypeCode = {MyBase.ReturnType}
        Return Execute(aFuncArgs, aEnvironment, aReturnTypes, astrClient, anNotifyEvent)

    End Function

    ''' <summary>
    ''' Builds a new Hashtable on each call with the keys "ModuleName" and "Name".
    ''' </summary>
    Public Function GetFunctionInfo() As System.Collections.IDictionary
        Dim aInfo As New System.Collections.Hashtable()
        aInfo.Add("ModuleName", Me.ModuleName)
        aInfo.Add("Name", Me.Name)
        Return aInfo
    End Function

End Class

Public Class CSDCDependTable
    Inherits CZenvitecDependTable

    ''' <summary>
    ''' Passes no clone provider; code outside the class goes through Create.
    ''' </summary>
    Protected Sub New(ByVal aDependTable As CZenvitecDependTable)
        MyBase.New(aDependTable, Nothing)
    End Sub

    Public Sub New(ByVal aDependTable As CSDCDependTable, ByVal aProvider As ICS.Libraries.Core.ICloneProvider)
        MyBase.New(aDependTable, aProvider)
    End Sub

    Public Shared Function Create(ByVal aDependTable As CZenvitecDependTable) As CSDCDependTable
        Return New CSDCDependTable(aDependTable)
    End Function

    ''' <summary>
    ''' Looks the key up through GetRefItem with the "Type" and "Name" columns.
    ''' </summary>
    Public Overloads Function GetItem(ByVal astrKey As String) As String
        Return MyBase.GetRefItem("Type", "Name", astrKey)
    End Function

    ''' <summary>
    ''' -1 marks text that cannot be converted to Integer. A stored -1 reads the same, and the ByRef
    ''' overload then returns False and leaves aValue unchanged.
    ''' </summary>
    Public Overloads Function GetItemValue(ByVal astrKey As String) As Integer
        Dim vecValue As New CProcessValue(GetItem(astrKey))
        Dim nItem As Integer = 0
        If vecValue.GetConvertValue(nItem) = CVariantValue.eConvertValue.Unknown Then Return -1
        Return nItem
    End Function

    Public Overloads Function GetItemValue(ByVal astrKey As String, ByRef aValue As Integer) As Boolean
        Dim nValue As Integer = GetItemValue(astrKey)
        If nValue <> -1 Then aValue = nValue
        Return nValue <> -1
    End Function

End Class
