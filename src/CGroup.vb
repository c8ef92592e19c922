' Models one group in a parameter tree. Each group holds its items (parameters and separators),
' dependence records for group and item properties, view and tree permission properties, and the
' sorted upload/download order of its parameters. Init with a group description builds the items,
' the separators and the load order. PrepareInit then attaches dependence records and view
' properties from depend tables, so it has to run after that Init. Load lists, validation lists,
' permission checks and modified/invalid checks recurse through child groups via ChildCount and
' GetChild. The copy constructor shares the source's references, and the provider-based Init
' replaces each of them with a clone.
Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.VirtDatabase
Imports MIDETRA.DTM.Model.PrivateFunctions
Imports MIDETRA.DTM.PrivateFunctions

Public MustInherit Class CGroup : Inherits CProcessGroup : Implements IGroupItemAccessor

#Region " Properties "

    ''' <summary>
    ''' The type argument is ignored. The key is treated as a group property name and resolved
    ''' through the group's own dependence record, not an item's.
    ''' </summary>
    Public Overridable Function GetValueFromTypeKey(ByVal astrKey As String, ByVal astrType As String) As ICS.Libraries.ProcessModel.CProcessValue Implements IGroupItemAccessor.GetValueFromTypeKey
        Return GetPropertyValue(astrKey)
    End Function

    ''' <summary>
    ''' BuildControling adds these edit-hook property names when the context is a data-model
    ''' context.
    ''' </summary>
    Private Shared ReadOnly m_strProperties As String() = New String() {"PreEdit", "PostEdit"}
    ''' <summary>
    ''' BuildControling adds these read/write hook names when the context is a communication
    ''' context. The same names are run as Boolean actions by ConfirmLoad and ResponseLoad.
    ''' </summary>
    Private Shared ReadOnly m_strComProperties As String() = New String() {"PreRead", "PostRead", "PreWrite", "PostWrite"}
#End Region

#Region " Data members "

    ''' <summary>
    ''' Environment, EventLog, ParamHistory and GetPersistentValue all dereference this field. A
    ''' group built with the parameterless constructor needs it assigned before any of them is used.
    ''' </summary>
    Protected m_GlobalData As IMirrorGlobalData = Nothing

    ''' <summary>
    ''' This is the group-level dependence record, set by PrepareInit only when the depend table has
    ''' a row whose ID matches this group. While it is Nothing, property lookups fall back to the
    ''' null depend.
    ''' </summary>
    Private m_Dependences As CZenvitecDependRecord = Nothing
    Private m_TreeProperties As CGroupProperties = Nothing
    Private m_DirProperties As CViewProperties = Nothing
    ''' <summary>
    ''' This holds CSeparator objects in the same order as their separator items appear in m_Items.
    ''' It stays Nothing when the description defines no separator.
    ''' </summary>
    Private m_Separators As ArrayList = Nothing
    Private m_Items As List(Of CGroupItem) = Nothing
    ''' <summary>
    ''' This maps an item key to that item's dependence record. Each key appears at most once, and
    ''' the first matching row wins.
    ''' </summary>
    Private m_ItemDependences As Hashtable = Nothing

    ''' <summary>
    ''' This array is indexed by eTransDirection. It has length 1 when both directions share one
    ''' order (see InitLoadOrder) and length 2 otherwise. Each list is keyed by CUpDownLoadKey under
    ''' CUpDownLoadKey.Comparer.
    ''' </summary>
    Private m_UpDownLoad As SortedList(Of CUpDownLoadKey, CParameter)() = Nothing

    'ntrovis
    Private m_State As eState = 0

#End Region

#Region " Methods "

    Protected Sub New()
    End Sub

    Protected Sub New(ByVal aGlobalData As IMirrorGlobalData)
        m_GlobalData = aGlobalData

    End Sub

    ''' <summary>
    ''' This constructor only shares the source group's references. The provider-based Init replaces
    ''' the dependence records, properties, separators, items and load lists with clones, so that
    ''' Init must follow before the copy is changed independently.
    ''' </summary>
    Protected Sub New(ByVal aGroup As CGroup, ByVal aProvider As ICS.Libraries.Core.ICloneProvider)
        MyBase.New(aGroup)

        ' The global data goes through the clone proxy, so the provider decides whether the copy
        ' gets its own instance or a shared one.
        m_GlobalData = DirectCast(CCloneProxy.SelfCloneOf(aProvider, aGroup.m_GlobalData), IMirrorGlobalData)

        m_State = aGroup.m_State
        m_UpDownLoad = aGroup.m_UpDownLoad
        m_Dependences = aGroup.m_Dependences
        m_TreeProperties = aGroup.m_TreeProperties
        m_DirProperties = aGroup.m_DirProperties
        m_Separators = aGroup.m_Separators
        m_Items = aGroup.m_Items
        m_ItemDependences = aGroup.m_ItemDependences
    End Sub

    ''' <summary>
    ''' This tests whether a letter appears in the group's "State" property. For example, "RW" makes
    ''' both IsStateSet("R") and IsStateSet("W") true, and "R" alone blocks writing.
    ''' </summary>
    Private Function IsStateSet(ByVal astrState As String) As Boolean
        Dim lstrState As String = GetPropertyString("State")

        ' The undefined marker would otherwise be searched as text and could match letters inside
        ' it. Clearing it makes an undefined state grant neither R nor W.
        If lstrState = "#NDEF#" Then lstrState = String.Empty
        Return lstrState.IndexOf(astrState) <> -1
    End Function

    ''' <summary>
    ''' This looks for the name in the group's blocks in block order, and the first block that has a
    ''' tag of that name wins.
    ''' </summary>
    Private Function GetParameter(ByVal astrName As String) As CParameter

        If Blocks.Count = 0 Then Return Nothing

        Try
            Dim llngIndex As Integer
            For llngIndex = 0 To m_Blocks.Count - 1
                Dim loBlock As CProcessBlock = m_Blocks.Item(llngIndex)
                Dim loTag As CProcessTag = loBlock.GetTag(astrName)

                If Not loTag Is Nothing Then
                    ' A tag that is not a CParameter throws here, and the Catch traces the
                    ' exception and returns Nothing.
                    Return CType(loTag, CParameter)
                End If
            Next
        Catch ex As Exception
            CTraceLog.TraceErrorExceptionCC(EventLog, ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' This is a linear search by separator name that returns the first match, or Nothing when no
    ''' separators exist.
    ''' </summary>
    Private Function GetSeparator(ByVal astrName As String) As CSeparator

        If m_Separators Is Nothing OrElse m_Separators.Count = 0 Then Return Nothing

        Dim llngIndex As Integer
        For llngIndex = 0 To m_Separators.Count - 1
            Dim loSeparator As CSeparator = CType(m_Separators(llngIndex), CSeparator)

            If loSeparator.Name = astrName Then Return loSeparator
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' This returns Nothing for separators and other non-parameter items, so callers can pass any
    ''' item.
    ''' </summary>
    Private Function GetParameter(ByVal aGroupItem As CGroupItem) As CParameter
        If aGroupItem Is Nothing OrElse (Not aGroupItem.IsParameter) Then Return Nothing
        Return GetParameter(aGroupItem.Name)
    End Function

    Private Function GetSeparator(ByVal aGroupItem As CGroupItem) As CSeparator
        ' Only items typed "_SEPARATOR" are looked up. Any other item yields Nothing.
        If (aGroupItem Is Nothing) OrElse (aGroupItem.Type <> "_SEPARATOR") Then Return Nothing
        Return GetSeparator(aGroupItem.Name)
    End Function

    ''' <summary>
    ''' This gives the named group property as a callable Boolean action. It returns Nothing when
    ''' the group has no dependence record or when the depend cannot run with a Boolean result.
    ''' </summary>
    Private Function GetBoolAction(ByVal astrPropName As String) As CDependAction

        If astrPropName = String.Empty Then Return Nothing
        ' A group without a dependence record has no actions.
        If m_Dependences Is Nothing Then Return Nothing

        Dim loDepend As CProcessDepend = m_Dependences.GetDepend(astrPropName)
        ' The action is bound to the group's Name property, which is read from the same dependence
        ' record.
        Dim loBoolAction As New CDependAction(loDepend, astrPropName, Me.Name)

        If Not loBoolAction.IsExecutable(System.TypeCode.Boolean) Then Return Nothing
        Return loBoolAction
    End Function

    ''' <summary>
    ''' A missing or non-Boolean action yields False, and abCalled is left untouched. Callers that
    ''' need to tell "not defined" from "returned False" must inspect abCalled.
    ''' </summary>
    Private Function ExecuteBoolAction(ByVal astrPropName As String, ByVal aAction As CCallContext.eAction, ByVal astrClient As String, ByRef abCalled As Boolean) As Boolean
        Dim loBoolAction As CDependAction = GetBoolAction(astrPropName)

        If loBoolAction Is Nothing Then Return False
        loBoolAction.Attach(astrPropName, aAction, astrClient)

        Return loBoolAction.ExecuteBool(abCalled)
    End Function

    ''' <summary>
    ''' This reads a property from one item's dependence record. It returns an empty string when the
    ''' item key has no record, and the null depend's value when the record exists but is Nothing.
    ''' </summary>
    Protected Function GetPropertyString(ByVal astrKey As String, ByVal astrPropName As String) As String

        If (m_ItemDependences Is Nothing) OrElse (Not m_ItemDependences.ContainsKey(astrKey)) Then Return String.Empty

        Dim loDepend As CProcessDepend
        Dim loDependList As CZenvitecDependRecord = DirectCast(m_ItemDependences(astrKey), CZenvitecDependRecord)

        loDepend = CNullDepend.Exemplar
        If loDependList IsNot Nothing Then
            loDepend = loDependList.GetDepend(astrPropName)
            ' Resolve follows the depend to the value it finally stands for before the value is
            ' read as a variant.
            loDepend = loDepend.Resolve(Nothing)
        End If

        Return CType(loDepend.Value, CVariantValue).ToString
    End Function

    Protected ReadOnly Property Items As List(Of CGroupItem)
        Get
            Return m_Items
        End Get
    End Property

    ''' <summary>
    ''' This returns the items that follow a separator up to the next separator or the end of the
    ''' list. For example, with items [S1, P1, P2, S2, P3], key S1 gives [P1, P2] and S2 gives [P3].
    ''' A non-separator key gives an empty array.
    ''' </summary>
    Protected Function GetItemsOfSeparator(ByVal astrKey As String) As CGroupItem()

        Dim llngItemIndex As Integer = FindGroupItem(astrKey)
        Dim loItem As CGroupItem = m_Items(llngItemIndex)

        If loItem.Type <> "_SEPARATOR" Then Return New CGroupItem() {}

        Dim llngItems As Integer = 0
        Dim i As Integer
        For i = llngItemIndex + 1 To m_Items.Count - 1
            If m_Items(i).Type = "_SEPARATOR" Then Exit For
            llngItems += 1
        Next

        ' When llngItems is 0 this declares an array with upper bound -1, which is an empty array.
        ' A separator directly followed by another separator therefore returns no items.
        Dim laItems(llngItems - 1) As CGroupItem

        For i = 0 To llngItems - 1
            llngItemIndex += 1
            laItems(i) = m_Items(llngItemIndex)
        Next

        Return laItems
    End Function

    ''' <summary>
    ''' This collects every tag that each non-null block holds for this group's Id, concatenated in
    ''' block order. It builds a new list on each access.
    ''' </summary>
    Protected ReadOnly Property ParametersList() As ArrayList
        Get
            Dim laResult As New ArrayList

            Dim i As Integer
            For i = 0 To Blocks.Count - 1
                Dim loBlock As CProcessBlock = Blocks(i)

                If loBlock IsNot Nothing Then
                    Dim loTagList As CProcessTagList = loBlock.GetAspectTags(Me.Id)
                    Dim j As Integer
                    For j = 0 To loTagList.Count - 1
                        laResult.Add(loTagList(j))
                    Next
                End If
            Next
            Return laResult
        End Get
    End Property

    ''' <summary>
    ''' This returns the first item whose type and name match via IsEqual. Lookup failures are
    ''' traced and turned into Nothing.
    ''' </summary>
    Protected Function GetFirstItem(ByVal astrName As String, ByVal astrType As String) As CGroupItem
        Try
            Dim i As Integer
            For i = 0 To m_Items.Count - 1
                Dim loItem As CGroupItem = m_Items(i)

                If loItem.IsEqual(astrType, astrName) Then Return loItem
            Next
        Catch ex As Exception
            CTraceLog.TraceErrorExceptionCC(EventLog, ex)
        End Try

        Return Nothing
    End Function

    Protected Function GetItemOfParameter(ByVal astrName As String) As CGroupItem
        Return GetFirstItem(astrName, "_PARAMETER")
    End Function

    Protected Function GetItemOfSeparator(ByVal astrName As String) As CGroupItem
        Return GetFirstItem(astrName, "_SEPARATOR")
    End Function


    ''' <summary>
    ''' Separators and other non-parameter items are always reported as writeable (and readable in
    ''' IsReadable), so they never block a load. Only parameter items defer to their own user-level
    ''' rules.
    ''' </summary>
    Protected Function IsWriteable(ByVal aItem As CGroupItem, ByVal anUserLevel As Integer) As Boolean
        If aItem Is Nothing Then Return False
        If aItem.Type <> "_PARAMETER" Then Return True

        Return aItem.IsWriteable(anUserLevel)
    End Function

    Protected Function IsReadable(ByVal aItem As CGroupItem, ByVal anUserLevel As Integer) As Boolean
        If aItem Is Nothing Then Return False
        If aItem.Type <> "_PARAMETER" Then Return True

        Return aItem.IsReadable(anUserLevel)
    End Function

    ''' <summary>
    ''' This counts an item as invalid-modified only when it is a parameter that exists in a block,
    ''' is visible at the user level, and its parameter flags it invalid-modified.
    ''' </summary>
    Protected Function IsInvalidModified(ByVal aItem As CGroupItem, ByVal anUserLevel As Integer, ByVal abIgnoreReadOnly As Boolean) As Boolean

        If aItem Is Nothing Then Return False
        If aItem.Type = "_PARAMETER" Then
            Dim loParameter As CParameter = GetParameter(aItem)

            If loParameter Is Nothing Then Return False
            If Not aItem.IsVisible(anUserLevel) Then Return False
            ' With abIgnoreReadOnly, an item the user can read but not write is skipped. Invalid
            ' edits on read-only parameters then do not count.
            If abIgnoreReadOnly AndAlso IsReadable(aItem, anUserLevel) AndAlso Not IsWriteable(aItem, anUserLevel) Then Return False
            Return loParameter.IsInvalidModified
        End If

        Return False
    End Function

    ''' <summary>
    ''' Any single invalid-modified item in this group makes the result True. Child groups are
    ''' handled by the public overload.
    ''' </summary>
    Protected Function IsInvalidModified(ByVal anUserLevel As Integer, ByVal abIgnoreReadOnly As Boolean) As Boolean
        For Each loItem As CGroupItem In m_Items
            If IsInvalidModified(loItem, anUserLevel, abIgnoreReadOnly) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' The result depends only on the parameter's flags: it must be modified and must not be
    ''' invalid-modified. The user level does not filter this check.
    ''' </summary>
    Protected Function IsValidModified(ByVal aItem As CGroupItem, ByVal anUserLevel As Integer) As Boolean

        If aItem Is Nothing Then Return False
        If aItem.Type = "_PARAMETER" Then
            Dim loParameter As CParameter = GetParameter(aItem)

            If loParameter Is Nothing Then Return False
            If Not loParameter.IsModified Then Return False
            If loParameter.IsInvalidModified Then Return False
            Return True
        End If

        Return False

    End Function

    Protected Function IsValidModified(ByVal anUserLevel As Integer) As Boolean
        For Each loItem As CGroupItem In m_Items
            If IsValidModified(loItem, anUserLevel) Then Return True
        Next
        Return False
    End Function

#Region " Up-/Downloading "

    ''' <summary>
    ''' This builds the upload and download orders from the description for every parameter this
    ''' group owns in its blocks. A parameter whose order key is Nothing, or already taken in that
    ''' direction, is left out of that direction.
    ''' </summary>
    Protected Function InitLoadOrder(ByVal aGroupDesc As CZenvitecGroupDesc) As Boolean

        ' Declaring with upper bound otDownload (1) gives two slots, one per direction.
        Dim lsortedUpDownLoad(eTransDirection.otDownload) As SortedList(Of CUpDownLoadKey, CParameter)

        lsortedUpDownLoad(eTransDirection.otUpload) = New SortedList(Of CUpDownLoadKey, CParameter)(CUpDownLoadKey.Comparer)
        lsortedUpDownLoad(eTransDirection.otDownload) = New SortedList(Of CUpDownLoadKey, CParameter)(CUpDownLoadKey.Comparer)

        Dim lbResult As Boolean = True
        For i As Integer = 0 To m_Blocks.Count - 1
            Dim loBlock As CProcessBlock = m_Blocks.Item(i)
            Dim loList As CProcessTagList = loBlock.GetAspectTags(Me.Id)

            For j As Integer = 0 To loList.Count - 1
                Dim loParameter As CParameter = CType(loList.Item(j), CParameter)
                Dim lstrParamName As String = loParameter.Name
                Dim loUpOrder As CUpDownLoadKey = aGroupDesc.UploadOrder(lstrParamName)
                Dim loDownOrder As CUpDownLoadKey = aGroupDesc.DownloadOrder(lstrParamName)
                Dim lnKeysAdded As Integer = 0

                ' ContainsKey prevents SortedList.Add from throwing when two parameters share an
                ' order key. The later parameter is simply dropped from that direction.
                If (loUpOrder IsNot Nothing) AndAlso (Not lsortedUpDownLoad(eTransDirection.otUpload).ContainsKey(loUpOrder)) Then
                    lsortedUpDownLoad(eTransDirection.otUpload).Add(loUpOrder, loParameter)
                    lnKeysAdded = lnKeysAdded + 1
                End If

                If (loDownOrder IsNot Nothing) AndAlso (Not lsortedUpDownLoad(eTransDirection.otDownload).ContainsKey(loDownOrder)) Then
                    lsortedUpDownLoad(eTransDirection.otDownload).Add(loDownOrder, loParameter)
                    lnKeysAdded = lnKeysAdded + 1
                End If

                ' This stays True only if every parameter landed in both lists under equal keys.
                ' For example, if parameter P has up key 5 and down key 5 and every other
                ' parameter also matches, the directions can share one list.
                lbResult = lbResult AndAlso lnKeysAdded = 2 AndAlso CUpDownLoadKey.IsEqual(loUpOrder, loDownOrder)
            Next
        Next

        ' When both orders agree, only the upload list is kept in a one-element array.
        ' BuildLoadList then uses slot 0 for either direction. The function reports success in
        ' both cases.
        If lbResult Then
            ReDim m_UpDownLoad(eTransDirection.otUpload)
            m_UpDownLoad(eTransDirection.otUpload) = lsortedUpDownLoad(eTransDirection.otUpload)
        Else
            m_UpDownLoad = lsortedUpDownLoad
        End If
        Return True
    End Function

    ''' <summary>
    ''' This decides whether a group takes part in a load. Upload requires the group to be readable
    ''' and download requires it to be writeable, both at the environment's current user level. With
    ''' abConfirmPreFunc set, the PreRead or PreWrite Boolean action must also return True.
    ''' </summary>
    Protected Function ConfirmLoad(ByVal anDirection As eTransDirection, ByVal anUserLevel As Integer, ByVal abConfirmPreFunc As Boolean) As Boolean
        Dim lstrPreFunc As String = String.Empty

        If anDirection = eTransDirection.otUpload Then
            If Not IsReadable(Environment.UserLevel) Then Return False

            lstrPreFunc = "PreRead"
        ElseIf anDirection = eTransDirection.otDownload Then
            If Not IsWriteable(Environment.UserLevel) Then Return False

            lstrPreFunc = "PreWrite"
        End If
        ' Without confirmation the permission check alone decides.
        If Not abConfirmPreFunc Then Return True

        Dim lbCalled As Boolean = False
        Return ExecuteBoolAction(lstrPreFunc, CCallContext.eAction.NoAction, CPrivateFunction.GLOBALCLIENT, lbCalled)
    End Function

    ''' <summary>
    ''' This turns a sorted parameter list into a tag list in key order. Parameters whose TransId is
    ''' not valid are left out, and a Nothing or empty input gives an empty list.
    ''' </summary>
    Protected Function BuildParamList(ByVal aSortedParamList As SortedList(Of CUpDownLoadKey, CParameter)) As CProcessTagList
        Dim loParamList As New CProcessTagList

        If aSortedParamList Is Nothing OrElse aSortedParamList.Count = 0 Then Return loParamList
        ' Capacity is reserved for every entry, even though invalid TransIds may leave the list
        ' shorter.
        loParamList.Alloc(aSortedParamList.Count, False)
        For i As Integer = 0 To aSortedParamList.Count - 1 Step 1
            Dim loParameter As CProcessTag = aSortedParamList.Values(i)
            Dim lID As IProcessTransId = loParameter.TransId

            If lID.IsValid Then loParamList.Add(loParameter)
        Next

        Return loParamList
    End Function

    ''' <summary>
    ''' This recursively fills aSortedParamList with the parameters to transfer. A group that fails
    ''' ConfirmLoad adds nothing but still returns True, so its siblings continue. A False result
    ''' means a conflict and makes the public overload return an empty list.
    ''' </summary>
    Protected Function BuildLoadList(ByVal anDirection As eTransDirection, ByVal anUserLevel As Integer, ByVal abAddChilds As Boolean, ByVal abConfirmPreFunc As Boolean, ByVal anConfirmDepth As Integer, ByVal anDepth As Integer, ByVal aSortedParamList As SortedList(Of CUpDownLoadKey, CParameter)) As Boolean

        ' PreRead/PreWrite only run while anDepth is at most anConfirmDepth. The public overload
        ' passes 0 and 0, so only the starting group runs its hook, and children at depth 1 get
        ' just the permission checks.
        If Not ConfirmLoad(anDirection, anUserLevel, anDepth <= anConfirmDepth AndAlso abConfirmPreFunc) Then Return True
        If aSortedParamList Is Nothing Then Return False

        If m_UpDownLoad IsNot Nothing Then
            Dim lloUpDownLoad As SortedList(Of CUpDownLoadKey, CParameter) = Nothing

            ' A single-slot array means InitLoadOrder found both directions identical, so slot 0
            ' serves upload and download.
            If m_UpDownLoad.Length = 1 Then
                lloUpDownLoad = m_UpDownLoad(0)
            Else
                lloUpDownLoad = m_UpDownLoad(anDirection)
            End If

            If lloUpDownLoad Is Nothing Then Return False

            Dim i As Integer
            For i = 0 To lloUpDownLoad.Count - 1
                ' An order key already present, for example from another group, aborts the whole
                ' build. This keeps SortedList.Add below from failing on a duplicate key.
                If aSortedParamList.ContainsKey(lloUpDownLoad.Keys(i)) Then Return False

                Dim loLoadParam As CParameter = lloUpDownLoad.Values(i)

                ' A parameter already collected under another key, such as a reference added by an
                ' earlier parameter, is not added twice.
                If Not aSortedParamList.ContainsValue(loLoadParam) Then
                    Dim loKey As CUpDownLoadKey = lloUpDownLoad.Keys(i)
                    Dim loItem As CGroupItem = GetItem(loKey.ParamID.ToString)
                    Dim lbContinue As Boolean = False

                    ' Downloads skip parameters that are invalid-modified, action or execute
                    ' parameters, or items the user cannot write. Uploads only need the item to be
                    ' readable at anUserLevel.
                    If anDirection = eTransDirection.otDownload Then
                        lbContinue = (Not loLoadParam.IsInvalidModified) AndAlso (Not loLoadParam.IsAction) AndAlso (Not loLoadParam.IsExecute) AndAlso (IsWriteable(loItem, anUserLevel))
                    ElseIf anDirection = eTransDirection.otUpload Then
                        lbContinue = IsReadable(loItem, anUserLevel)
                    End If

                    If lbContinue Then
                        aSortedParamList.Add(loKey, loLoadParam)

                        ' Each parameter referenced for communication follows its owner under the
                        ' next key from Inc. For example, owner key k followed by two new
                        ' references gives k, k.Inc, k.Inc.Inc.
                        Dim loComRefParamList As CProcessTagList = loLoadParam.ComRefParamList
                        Dim j As Integer
                        For j = 0 To loComRefParamList.Count - 1
                            loLoadParam = DirectCast(loComRefParamList(j), CParameter)
                            If Not aSortedParamList.ContainsValue(loLoadParam) Then
                                loKey = loKey.Inc
                                aSortedParamList.Add(loKey, loLoadParam)
                            End If
                        Next
                    End If
                End If
            Next
        End If

        ' Children are visited only on request, each one level deeper, and the first child that
        ' reports a conflict stops the recursion.
        If Not abAddChilds Then Return True

        Dim llngIndex As Integer
        For llngIndex = 0 To ChildCount - 1
            Dim loChildGroup As CGroup = DirectCast(GetChild(llngIndex), CGroup)

            If Not loChildGroup.BuildLoadList(anDirection, anUserLevel, abAddChilds, abConfirmPreFunc, anConfirmDepth, anDepth + 1, aSortedParamList) Then Return False
        Next
        Return True
    End Function

    'ntrovis
    Protected Function BuildValidateList(ByVal aSortedParamList As SortedList(Of CUpDownLoadKey, CParameter), ByRef abContainsVParam As Boolean) As Boolean
        'LANTAVIA.CTRL.Zenvitec5570.cs.ASaveClass.SetRollbackParams übernommen
        If aSortedParamList Is Nothing Then Return False

        If m_UpDownLoad IsNot Nothing Then
            Dim lloUpDownLoad As SortedList(Of CUpDownLoadKey, CParameter) = Nothing

            ' Slot 0 is used regardless of direction. It is the upload list, or the shared list
            ' when both directions agree.
            lloUpDownLoad = m_UpDownLoad(0)

            If lloUpDownLoad Is Nothing Then Return False

            For i As Integer = 0 To lloUpDownLoad.Count - 1
                If aSortedParamList.ContainsKey(lloUpDownLoad.Keys(i)) Then Return False

                Dim loLoadParam As CParameter = lloUpDownLoad.Values(i)

                ' Only status parameters not yet collected are validated.
                If Not aSortedParamList.ContainsValue(loLoadParam) AndAlso loLoadParam.IsStatus Then
                    ' At most one check-version parameter may appear across the whole tree. The
                    ' flag is shared through ByRef, and a second one fails the build, which makes
                    ' the public overload return an empty list.
                    If loLoadParam.IsCheckVersion Then
                        If abContainsVParam Then Return False
                        abContainsVParam = True
                    End If

                    aSortedParamList.Add(lloUpDownLoad.Keys(i), loLoadParam)
                End If
            Next
        End If

        ' The recursion always covers all children, and any failing child ends it with False.
        For llngIndex As Integer = 0 To ChildCount - 1
            Dim loChildGroup As CGroup = DirectCast(GetChild(llngIndex), CGroup)

            If Not loChildGroup.BuildValidateList(aSortedParamList, abContainsVParam) Then Return False
        Next
        Return True
    End Function

#End Region

    ''' <summary>
    ''' This reads through m_GlobalData, so it fails while that field is Nothing.
    ''' </summary>
    Protected ReadOnly Property Environment() As CAppEnvironment
        Get
            Return m_GlobalData.Environment
        End Get
    End Property


    ''' <summary>
    ''' This returns the "#NDEF#" marker when no block holds the parameter. Otherwise the parameter
    ''' computes its persistent value from the shared parameter history.
    ''' </summary>
    Protected Function GetPersistentValue(ByVal astrParam As String) As String
        Dim loParameter As CParameter = GetParameter(astrParam)

        If loParameter Is Nothing Then Return "#NDEF#"
        Return loParameter.GetPersistentValue(m_GlobalData.ParamHistory)
    End Function

    'ntrovis
    ' unité 5500/5600 überprüft ob ein Befhel eine Aktion ausführt, oder die Parameter aktualisiert.
    ' bei Implementation der Zenvitec 5500/5600 in diesem Modul prüfen ob diese Funktion richtig ist, bzw. so übernommen werden kann
    'LANTAVIA.CTRL.Zenvitec5570.c.CWin3270Main.ControlCommandList übernommen
    Protected Function IsControl(ByVal aName As String) As Boolean
        ' This is true only when the named group property resolves to a function depend flagged as
        ' a control.
        If m_Dependences Is Nothing Then Return False
        Dim depend As CProcessDepend = m_Dependences.GetDepend(aName)
        ' Resolving first lets an indirect depend reach the function depend it stands for before
        ' the type test.
        depend = depend.Resolve(Nothing)
        Dim func As CFunctionDepend = CFunctionDepend.TryCast(depend)
        If (func Is Nothing) OrElse (Not func.IsControl) Then Return False

        Return True
    End Function


    'ntrovis
    ' siehe Kommentar unter IsControl
    'LANTAVIA.CTRL.Zenvitec5570.c.CWin3270Main.GetCommandPromptText übernommen
    Protected Function GetStringDepend(ByVal aName As String) As String
        ' An empty string comes back when there is no dependence record or the depend resolves to
        ' Nothing. Otherwise it is the depend's string value.
        If m_Dependences Is Nothing Then Return String.Empty
        Dim depend As CProcessDepend = m_Dependences.GetDepend(aName)
        depend = depend.Resolve(Nothing)
        If depend Is Nothing Then
            GetStringDepend = ""
        Else
            Return depend.ValueIfString
        End If
    End Function


    'ntrovis5
    'LANTAVIA.CTRL.Zenvitec5570.c.CWin3270Main.GetCommandFunc übernommen
    Protected Function GetExternalControlDepend(ByVal aName As String) As CFunctionDepend
        ' This returns the function depend behind a named group property, ready for an
        ' external-control call. It returns Nothing if the group has no record or the depend
        ' cannot run with an object result.
        If m_Dependences Is Nothing Then Return Nothing
        Dim depend As CProcessDepend = m_Dependences.GetDepend(aName)
        Dim loAction As New CDependAction(depend, aName, Me.Name)
        If Not loAction.IsExecutable(System.TypeCode.Object) Then
            Return Nothing
        Else
            ' Attach binds the action with the external-control action kind and an empty client
            ' before its function depend is handed out.
            loAction.Attach(aName, CCallContext.eAction.acExternalControl, String.Empty)
            Return loAction.FunctionDepend
        End If
    End Function
#End Region

#Region " Initialization "

    ''' <summary>
    ''' This replaces every reference shared by the copy constructor with what the provider's clone
    ''' gives. After the base Init succeeds, the copy can be changed without touching the source
    ''' group.
    ''' </summary>
    Protected Overrides Function Init(ByVal aProvider As ICS.Libraries.Core.ICloneProvider) As Boolean
        If Not MyBase.Init(aProvider) Then Return False

        If Not m_UpDownLoad Is Nothing Then
            Dim lpreUpDownload As SortedList(Of CUpDownLoadKey, CParameter)()

            lpreUpDownload = m_UpDownLoad

            ' The array is reallocated at the same length, so a one-slot (shared) order stays one
            ' slot. Each sorted list is rebuilt with the same keys and comparer but cloned
            ' parameters.
            ReDim m_UpDownLoad(m_UpDownLoad.Length - 1)
            For j As Integer = 0 To lpreUpDownload.Length - 1
                Dim lPreSortedList As SortedList(Of CUpDownLoadKey, CParameter)

                lPreSortedList = lpreUpDownload(j)
                Dim lSortedList As New SortedList(Of CUpDownLoadKey, CParameter)(CUpDownLoadKey.Comparer)

                For i As Integer = 0 To lPreSortedList.Count - 1
                    Dim lKey As CUpDownLoadKey = lPreSortedList.Keys(i)
                    Dim loPreParam As CParameter = lPreSortedList.Values(i)

                    lSortedList.Add(lKey, CType(loPreParam.Clone(aProvider), CParameter))
                Next

                m_UpDownLoad(j) = lSortedList
            Next
        End If
        ' m_TreeProperties and m_DirProperties are cloned without a Nothing check, so both must
        ' already be set, by Init with a description and by PrepareInit.
        If Not m_Dependences Is Nothing Then m_Dependences = m_Dependences.Clone(aProvider)
        m_TreeProperties = DirectCast(m_TreeProperties.Clone(aProvider), CGroupProperties)
        m_DirProperties = m_DirProperties.Clone(aProvider)
        If Not m_Separators Is Nothing Then m_Separators = CSeparator.Clone(m_Separators, aProvider)
        If Not m_Items Is Nothing Then m_Items = CGroupItem.Clone(m_Items, aProvider)
        If Not m_ItemDependences Is Nothing Then m_ItemDependences = CZenvitecDependRecord.Clone(m_ItemDependences, aProvider)

        Return True
    End Function

    ''' <summary>
    ''' This builds the group from its description. Items are created in description order, a
    ''' CSeparator is created per separator item, and the load order is set up when the group owns
    ''' blocks.
    ''' </summary>
    Protected Overrides Function Init(ByVal aGroupDesc As ICS.Libraries.ProcessModel.CProcessGroupDesc) As Boolean
        If Not MyBase.Init(aGroupDesc) Then Return False
        ' A description with a clone provider is handled by the provider-based Init, so nothing is
        ' built here.
        If Not aGroupDesc.CloneProvider Is Nothing Then Return True

        Dim lZenvitecGroupDesc As CZenvitecGroupDesc = CType(aGroupDesc, CZenvitecGroupDesc)
        Dim lbResult As Boolean = True

        m_TreeProperties = New CGroupProperties
        m_TreeProperties.Create(lZenvitecGroupDesc)
        m_Items = New List(Of CGroupItem)
        For llngIndex As Integer = 0 To lZenvitecGroupDesc.ItemCount - 1
            Dim loItem As CGroupItem = CreateGroupItem()

            loItem.Create(llngIndex, lZenvitecGroupDesc)
            Dim lstrKey As String = loItem.Key

            ' Keys must be unique. A second item with an existing key is traced as a warning and
            ' dropped, together with its separator.
            If GetItem(lstrKey) Is Nothing Then
                If loItem.Type = "_SEPARATOR" Then
                    If m_Separators Is Nothing Then m_Separators = New ArrayList
                    Dim loSeparator As CSeparator = CreateSeparator(loItem.Name)
                    m_Separators.Add(loSeparator)
                End If

                m_Items.Add(loItem)
            Else
                CTraceLog.TraceWarningCC(EventLog, "Group {0}: Item {1} is already defined", Me.Id, lstrKey)
            End If
        Next
        ' Without blocks there are no parameters to order, so m_UpDownLoad stays Nothing and
        ' BuildLoadList adds nothing for this group.
        If m_Blocks.Count = 0 Then Return True
        lbResult = InitLoadOrder(lZenvitecGroupDesc) AndAlso lbResult

        Return lbResult
    End Function

    Protected Overrides ReadOnly Property EventLog() As ICS.Libraries.EventLog.IEventLog
        Get
            Return m_GlobalData.Environment.EventLog
        End Get
    End Property

    Protected MustOverride Function CreateSeparator(ByVal astrName As String) As CSeparator
    Protected MustOverride Function CreateGroupItem() As CGroupItem

    'LANTAVIA.CTRL.Zenvitec5570.c.ADataModel.PostInit übernommen 
    Public Function PrepareInit(ByVal aGroupDependTable As CZenvitecDependTable, ByVal aGrpBlockDependTable As CZenvitecDependTable, ByVal aGrpSeparatDependTable As CZenvitecDependTable, ByVal aSeparatDependTable As CZenvitecDependTable, ByVal aViewProperties As Hashtable) As Boolean

        ' PrepareInit needs m_Items and m_Separators from Init with a description. It returns
        ' False without a group table, and also when any lookup throws, for example when a table
        ' argument is Nothing.
        If aGroupDependTable Is Nothing Then Return False

        Dim lbResult As Boolean = False
        Dim lSelCondition As CSelectCondition
        Dim lblockDependTable As CZenvitecDependTable
        Dim ldependTable As CZenvitecDependTable
        Dim lIndex As Integer

        Try
            ' The group's own record is the row whose "ID" equals this group's Id. Without such a
            ' row, m_Dependences stays as it was.
            lSelCondition = New CSelectEqual("ID", Id)
            lIndex = aGroupDependTable.Find(lSelCondition, 0)

            If lIndex <> -1 Then m_Dependences = New CZenvitecDependRecord(aGroupDependTable, lIndex)

            m_ItemDependences = New Hashtable
            ' Block-item rows are first narrowed to those whose "Parent ID" is this group. They
            ' are then searched per item by "Item ID", which is matched against the item's Name.
            lSelCondition = New CSelectEqual("Parent ID", Id)
            lblockDependTable = aGrpBlockDependTable.Select(lSelCondition, String.Empty)
            For liIndex As Integer = 0 To m_Items.Count - 1
                Dim loItem As CGroupItem = m_Items(liIndex)
                Dim lKey As String = loItem.Key
                Dim lName As String = loItem.Name

                lSelCondition = New CSelectEqual("Item ID", lName)
                ldependTable = Nothing
                ' Separator items are looked up in the group-separator table instead. Their
                ' CSeparator also receives its own record from the separator table, matched by
                ' "ID".
                If loItem.Type = "_SEPARATOR" Then
                    lIndex = aGrpSeparatDependTable.Find(lSelCondition, 0)
                    ldependTable = aGrpSeparatDependTable

                    'ntrovis
                    lSelCondition = New CSelectEqual("ID", lName)
                    Dim loSeparator As CSeparator = GetSeparator(loItem)
                    Dim lListItemIndex As Integer = aSeparatDependTable.Find(lSelCondition, 0)
                    loSeparator.Dependences = New CZenvitecDependRecord(aSeparatDependTable, lListItemIndex)


                Else
                    lIndex = lblockDependTable.Find(lSelCondition, 0)
                    ldependTable = lblockDependTable
                End If

                ' Only found rows are stored, and the first record per key is kept.
                If lIndex <> -1 AndAlso Not m_ItemDependences.ContainsKey(lKey) Then
                    m_ItemDependences.Add(lKey, New CZenvitecDependRecord(ldependTable, lIndex))
                End If
            Next

            ' View properties are shared across groups through aViewProperties, keyed by the
            ' group's "Item ID" property. The first group with a given value creates and registers
            ' the entry, and later groups reuse it.
            Dim lvName As String = GetPropertyString("Item ID")
            m_DirProperties = DirectCast(aViewProperties.Item(lvName), CViewProperties)
            If m_DirProperties Is Nothing Then
                m_DirProperties = New CViewProperties
                m_DirProperties.Create()
                aViewProperties.Add(lvName, m_DirProperties)
            End If
            lbResult = True
        Catch ex As Exception
            lbResult = False
        End Try

        Return lbResult
    End Function


    'ntrovis
    ' FindListItem geändert
    Public Function FindGroupItem(ByVal astrKey As String) As Integer

        ' This returns the index of the first item with an exactly equal key, or -1 when none
        ' matches.
        For lIntIndex As Integer = 0 To m_Items.Count - 1
            If m_Items.Item(lIntIndex).Key = astrKey Then
                Return lIntIndex
            End If
        Next

        Return -1
    End Function

    'ntrovis

    Public Function GetItem(ByVal astrKey As String) As CGroupItem


        ' Nothing comes back for an unknown key, and any exception, such as m_Items being Nothing,
        ' is traced rather than thrown.
        Try
            Dim lIndex As Integer = FindGroupItem(astrKey)

            If lIndex = -1 Then Return Nothing
            Return m_Items.Item(lIndex)
        Catch ex As Exception
            CTraceLog.TraceErrorExceptionCC(EventLog, ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Without a dependence record the null depend's value is returned, so callers always receive a
    ''' value object.
    ''' </summary>
    Public Function GetPropertyValue(ByVal astrPropName As String) As CProcessValue
        Dim loDepend As CProcessDepend = CNullDepend.Exemplar

        If Not m_Dependences Is Nothing Then loDepend = m_Dependences.GetDepend(astrPropName)
        loDepend = loDepend.Resolve(Nothing)
        Return loDepend.Value
    End Function

    ''' <summary>
    ''' The value is cast to CVariantValue, so every group property is assumed to hold a variant
    ''' value.
    ''' </summary>
    Public Function GetPropertyString(ByVal astrPropName As String) As String
        Dim loValue As CProcessValue = GetPropertyValue(astrPropName)
        Return CType(loValue, CVariantValue).ToString
    End Function

    ''' <summary>
    ''' Directory view properties are checked at user level 0 and tree properties at the given
    ''' level. Both must allow visibility.
    ''' </summary>
    Public Function IsVisible(ByVal anUserLevel As Integer) As Boolean
        If Not m_DirProperties.IsVisible(0) Then Return False
        If Not m_TreeProperties.IsVisible(anUserLevel) Then Return False

        Return True
    End Function

    Public Function IsLocked(ByVal anUserLevel As Integer) As Boolean
        ' The group is locked if either the view properties or the tree properties lock it.
        If Not m_DirProperties.IsLocked(0) AndAlso Not m_TreeProperties.IsLocked(anUserLevel) Then Return False

        Return True
    End Function

    Public Function IsWriteable(ByVal anUserLevel As Integer) As Boolean
        ' Writing needs all three: view properties, a "W" in the State property, and tree
        ' properties at the user level.
        If Not m_DirProperties.IsWriteable(0) OrElse Not IsStateSet("W") OrElse Not m_TreeProperties.IsWriteable(anUserLevel) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' This is true only if the group itself is writeable and at least one parameter item here is
    ''' writeable. With abChilds, a descendant group that passes the same test also counts.
    ''' </summary>
    Public Function IsWriteable(ByVal anUserLevel As Integer, ByVal abChilds As Boolean) As Boolean
        If Not IsWriteable(anUserLevel) Then Return False

        For i As Integer = 0 To m_Items.Count - 1
            Dim loItem As CGroupItem = m_Items(i)

            If loItem.Type = "_PARAMETER" AndAlso IsWriteable(loItem, anUserLevel) Then Return True
        Next

        If Not abChilds Then Return False

        For i As Integer = 0 To ChildCount - 1
            Dim loGroup As CGroup = DirectCast(GetChild(i), CGroup)

            If loGroup.IsWriteable(anUserLevel, abChilds) Then Return True
        Next
        Return False
    End Function

    Public Function IsReadable(ByVal anUserLevel As Integer) As Boolean
        If Not m_DirProperties.IsReadable(0) OrElse Not IsStateSet("R") OrElse Not m_TreeProperties.IsReadable(anUserLevel) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' This mirrors the writeable check, but with readability and the "R" state letter.
    ''' </summary>
    Public Function IsReadable(ByVal anUserLevel As Integer, ByVal abChilds As Boolean) As Boolean
        If Not IsReadable(anUserLevel) Then Return False

        For i As Integer = 0 To m_Items.Count - 1
            Dim loItem As CGroupItem = m_Items(i)

            If loItem.Type = "_PARAMETER" AndAlso IsReadable(loItem, anUserLevel) Then Return True
        Next

        If Not abChilds Then Return False

        For i As Integer = 0 To ChildCount - 1
            Dim loGroup As CGroup = DirectCast(GetChild(i), CGroup)

            If loGroup.IsReadable(anUserLevel, abChilds) Then Return True
        Next
        Return False
    End Function

    Public Function IsExpanded(ByVal anUserLevel As Integer) As Boolean
        Return m_TreeProperties.IsExpanded(anUserLevel)
    End Function

    Public Function IsPrintable(ByVal anUserLevel As Integer) As Boolean
        Return m_TreeProperties.IsPrintable(anUserLevel)
    End Function

    ''' <summary>
    ''' If the tree properties give printability explicitly, that answer is used. Otherwise the
    ''' group prints exactly when it is visible at the user level.
    ''' </summary>
    Public Function IsVrintable(ByVal anUserLevel As Integer) As Boolean
        Dim lbIsDefault As Boolean = False
        Dim lbIsPrintable As Boolean = m_TreeProperties.IsPrintable(anUserLevel, lbIsDefault)

        ' When the tree properties leave printability undefined, visibility decides.
        ' Otherwise the value from IsPrintable is returned.
        If Not lbIsDefault Then Return lbIsPrintable
        Return IsVisible(anUserLevel)
    End Function

    ''' <summary>
    ''' The group counts as invalid when the last UpdateState set any of the invalid, communication
    ''' or device flags. A command error alone does not count.
    ''' </summary>
    Public ReadOnly Property IsInvalid() As Boolean
        Get
            If (m_State And eState.gsInvalid) = eState.gsInvalid Then Return True
            If (m_State And eState.gsCommInvalid) = eState.gsCommInvalid Then Return True
            If (m_State And eState.gsDeviceInvalid) = eState.gsDeviceInvalid Then Return True

            Return False
        End Get
    End Property

    ''' <summary>
    ''' This checks this group's items first, then, if asked, each child subtree, and stops at the
    ''' first hit.
    ''' </summary>
    Public Function IsInvalidModified(ByVal aCheckChilds As Boolean, ByVal anUserLevel As Integer, ByVal abIgnoreReadOnly As Boolean) As Boolean
        If IsInvalidModified(anUserLevel, abIgnoreReadOnly) Then Return True
        If Not aCheckChilds Then Return False
        For llngIndex As Integer = 0 To ChildCount - 1
            Dim loGroup As CGroup = DirectCast(GetChild(llngIndex), CGroup)

            If loGroup.IsInvalidModified(aCheckChilds, anUserLevel, abIgnoreReadOnly) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' This uses the same traversal as IsInvalidModified but looks for valid edits.
    ''' </summary>
    Public Function IsValidModified(ByVal aCheckChilds As Boolean, ByVal anUserLevel As Integer) As Boolean
        If IsValidModified(anUserLevel) Then Return True
        If Not aCheckChilds Then Return False
        For llngIndex As Integer = 0 To ChildCount - 1
            Dim loGroup As CGroup = DirectCast(GetChild(llngIndex), CGroup)

            If loGroup.IsValidModified(aCheckChilds, anUserLevel) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' This reflects only the flag set by the last UpdateState, not the parameters' current state.
    ''' </summary>
    Public ReadOnly Property IsModified() As Boolean
        Get
            If (m_State And eState.gsModified) = eState.gsModified Then Return True
            Return False
        End Get
    End Property


    ''' <summary>
    ''' A missing or non-Boolean PreEdit action makes this return False.
    ''' </summary>
    Public Function DoPreEdit(ByVal astrClient As String) As Boolean
        Dim lbCalled As Boolean = False
        Return ExecuteBoolAction("PreEdit", CCallContext.eAction.acEdit, astrClient, lbCalled)
    End Function

    Public Function DoPostEdit(ByVal astrClient As String) As Boolean
        Dim lbCalled As Boolean = False
        Return ExecuteBoolAction("PostEdit", CCallContext.eAction.acEdit, astrClient, lbCalled)
    End Function

    ''' <summary>
    ''' This counts the controlling parameters that each CBlock adds for this group, plus the "View"
    ''' property from the group's dependence record.
    ''' </summary>
    Public Function BuildControlingParams(ByVal aParamList As CControlingParamList, ByVal anContext As CParameter.eControlingContext) As Integer
        Dim lnCount As Integer = 0

        For lnBlockIndex As Integer = 0 To Blocks.Count - 1
            Dim loBlock As CBlock = DirectCast(Blocks(lnBlockIndex), CBlock)

            If Not loBlock Is Nothing Then lnCount += loBlock.BuildControlingParams(Me.Id, aParamList, anContext)
        Next

        lnCount += aParamList.AddParams(New String() {"View"}, m_Dependences)

        Return lnCount
    End Function

    ''' <summary>
    ''' This adds the hook property names that fit the context and, if asked, those of all
    ''' descendants. The result is the total that AddParams reports.
    ''' </summary>
    Public Function BuildControling(ByVal aParamList As CControlingParamList, ByVal abChilds As Boolean, ByVal anContext As CParameter.eControlingContext) As Integer

        Dim laSpecialProp As String() = {}
        Dim lnCount As Integer = 0

        If CParameter.IsDataModelContext(anContext) Then lnCount = aParamList.AddParams(m_strProperties, m_Dependences)
        If CParameter.IsCommunicationContext(anContext) Then lnCount += aParamList.AddParams(m_strComProperties, m_Dependences)
        If Not abChilds Then Return lnCount

        For i As Integer = 0 To ChildCount - 1
            Dim loGroup As CGroup = DirectCast(GetChild(i), CGroup)

            lnCount = lnCount + loGroup.BuildControling(aParamList, abChilds, anContext)
        Next
        Return lnCount
    End Function

    ''' <summary>
    ''' This recomputes m_State from scratch as a bitwise OR over child states and this group's own
    ''' parameters. For example, a child with gsModified (1) and an own item with a communication
    ''' error (4) give 5, so both IsModified and IsInvalid become true.
    ''' </summary>
    Public Sub UpdateState(ByVal aIncludeInvisibleParameter As Boolean)


        Dim loGroup As CGroup
        Dim liIndex As Integer
        Dim loGroupItem As CGroupItem
        Dim i As Integer
        Dim lErrorCode As CProcessTagErrorCode
        Dim loParameter As CParameter
        Dim lbOutOfRange As Boolean
        Dim lnRangeIndex As Integer
        Dim lstrHiGrenz As String
        Dim lstrLoGrenz As String

        ' Clearing first means flags from an earlier run vanish once their cause is gone.
        m_State = 0

        For liIndex = 0 To ChildCount - 1
            loGroup = CType(GetChild(liIndex), CGroup)

            ' Children are updated first so that their fresh state can be merged. Hidden children
            ' are skipped unless aIncludeInvisibleParameter is set.
            If loGroup.IsVisible(Environment.UserLevel) OrElse aIncludeInvisibleParameter Then
                loGroup.UpdateState(aIncludeInvisibleParameter)
                m_State = m_State Or loGroup.m_State
            End If
        Next

        For i = 0 To m_Items.Count - 1
            loGroupItem = m_Items.Item(i)

            ' Only visible parameter items contribute unless invisible ones are included, and
            ' separators never do.
            If loGroupItem.Type = "_PARAMETER" Then
                If loGroupItem.IsVisible(Environment.UserLevel) OrElse aIncludeInvisibleParameter Then
                    loParameter = GetParameter(loGroupItem)
                    ' An item whose parameter is in none of the group's blocks adds no state.
                    If loParameter Is Nothing Then Continue For

                    If loParameter.IsModified Then
                        m_State = m_State Or eState.gsModified
                    End If

                    If loParameter.IsInvalid Then

                        m_State = m_State Or eState.gsInvalid
                        lbOutOfRange = Not loParameter.Range.IsBetween(loParameter.Value)
                        If (lbOutOfRange) Then
                            For lnRangeIndex = 0 To loParameter.Range.Count - 1
                                lstrHiGrenz = DirectCast(loParameter.Range.GetMax(lnRangeIndex), CVariantValue).ToAnsiString
                                lstrLoGrenz = DirectCast(loParameter.Range.GetMin(lnRangeIndex), CVariantValue).ToAnsiString
                            Next lnRangeIndex
                        End If
                    End If


                    ' The error code contributes independently of the invalid flag, so a single
                    ' parameter can set several bits.
                    lErrorCode = loParameter.ErrorCode
                    If lErrorCode.IsCommandError Then m_State = m_State Or eState.gsCommandError
                    If lErrorCode.IsCommunicationError Then m_State = m_State Or eState.gsCommInvalid
                    If lErrorCode.IsDeviceError Then m_State = m_State Or eState.gsDeviceInvalid
                End If
            End If
        Next
    End Sub

    Public Sub SetEnabled(ByVal astrProperty As String, ByVal abValue As Boolean)
        m_TreeProperties.SetEnabled(astrProperty, abValue)
    End Sub

    ''' <summary>
    ''' The key is passed to GetItem, which returns Nothing for an unknown key, so the key has to
    ''' exist.
    ''' </summary>
    Public Sub SetEnabled(ByVal astrKey As String, ByVal astrProperty As String, ByVal abValue As Boolean)
        Dim loItem As CGroupItem = GetItem(astrKey)

        loItem.SetEnabled(astrProperty, abValue)
    End Sub

    'ntrovis
    'bThisGroupOnly zugefügt wegen Patch84482 
    Public Sub SetArgProperties(ByVal aDirArgProperties As CArgProperties, ByVal aTreeArgProperties As CArgProperties, ByVal bThisGroupOnly As Boolean)
        'LANTAVIA.IEC.Zenvitec5500.Win32.c.CZenvitec5500configuration.WriteGroupToFile modifiziert
        If Not aDirArgProperties Is Nothing Then
            ' View flags go to the directory properties and Individual is applied with them. The
            ' tree properties follow the same four settings only when tree arguments are given.
            m_DirProperties.SetEnabled("VISIBLE", aDirArgProperties.Visible)
            m_DirProperties.SetEnabled("LOCKED", aDirArgProperties.Locked)
            m_DirProperties.SetEnabled("READ", aDirArgProperties.Readable)
            m_DirProperties.SetEnabled("WRITE", aDirArgProperties.Writeable)

            Individual = aDirArgProperties.Individual
        End If
        If Not aTreeArgProperties Is Nothing Then
            m_TreeProperties.SetEnabled("VISIBLE", aTreeArgProperties.Visible)
            m_TreeProperties.SetEnabled("LOCKED", aTreeArgProperties.Locked)
            m_TreeProperties.SetEnabled("READ", aTreeArgProperties.Readable)
            m_TreeProperties.SetEnabled("WRITE", aTreeArgProperties.Writeable)
        End If


    End Sub

    ''' <summary>
    ''' This fills whichever argument objects are supplied, and does nothing when both are Nothing.
    ''' </summary>
    Public Sub GetArgProperties(ByVal aDirArgProperties As CArgProperties, ByVal aTreeArgProperties As CArgProperties, ByVal anUserLevel As Integer)

        If aDirArgProperties Is Nothing AndAlso aTreeArgProperties Is Nothing Then Return

        If Not aDirArgProperties Is Nothing Then
            aDirArgProperties.Visible = m_DirProperties.IsVisible(0)
            aDirArgProperties.Locked = m_DirProperties.IsLocked(0)
            ' The directory readable and writeable flags also require the "R" and "W" letters in
            ' the State property.
            aDirArgProperties.Readable = m_DirProperties.IsReadable(0) AndAlso IsStateSet("R")
            aDirArgProperties.Writeable = m_DirProperties.IsWriteable(0) AndAlso IsStateSet("W")
            aDirArgProperties.Individual = Individual

        End If

        If Not aTreeArgProperties Is Nothing Then
            ' Tree flags are evaluated at the caller's user level without the State letters.
            aTreeArgProperties.Visible = m_TreeProperties.IsVisible(anUserLevel)
            aTreeArgProperties.Locked = m_TreeProperties.IsLocked(anUserLevel)
            aTreeArgProperties.Readable = m_TreeProperties.IsReadable(anUserLevel)
            aTreeArgProperties.Writeable = m_TreeProperties.IsWriteable(anUserLevel)
        End If
    End Sub

    ''' <summary>
    ''' This runs the recursive build at the environment's user level, starting at depth 0 with
    ''' confirm depth 0. On a key conflict it returns an empty list instead of a partial one.
    ''' </summary>
    Public Function BuildLoadList(ByVal anDirection As eTransDirection, ByVal abAddChilds As Boolean, ByVal abConfirmPreFunc As Boolean) As CProcessTagList
        Dim llngUserLevel As Integer
        Dim lSortedList As New SortedList(Of CUpDownLoadKey, CParameter)(CUpDownLoadKey.Comparer)

        llngUserLevel = Environment.UserLevel
        If Not BuildLoadList(anDirection, llngUserLevel, abAddChilds, abConfirmPreFunc, 0, 0, lSortedList) Then Return BuildParamList(Nothing)
        Return BuildParamList(lSortedList)
    End Function
    ''' <summary>
    ''' This form always confirms through PreRead or PreWrite on the starting group.
    ''' </summary>
    Public Function BuildLoadList(ByVal anDirection As eTransDirection, ByVal abAddChilds As Boolean) As CProcessTagList
        Return BuildLoadList(anDirection, abAddChilds, True)
    End Function


    ''' <summary>
    ''' This collects status parameters from this group and all descendants, in the order of slot 0.
    ''' The list comes back empty if the tree holds more than one check-version parameter or has an
    ''' order-key clash.
    ''' </summary>
    Public Function BuildValidateList() As CProcessTagList
        'LANTAVIA.IEC.Zenvitec5500.Win32.c.CZenvitec5500configuration.WriteParamToFile  übernommen
        Dim lbHasVParam As Boolean

        Dim lSortedList As New SortedList(Of CUpDownLoadKey, CParameter)(CUpDownLoadKey.Comparer)
        Dim laParams As New CProcessTagList

        If Not BuildValidateList(lSortedList, lbHasVParam) Then Return BuildParamList(Nothing)
        Return BuildParamList(lSortedList)
    End Function


    ''' <summary>
    ''' This runs PostRead after uploads or PostWrite after downloads on this group, then on every
    ''' descendant if requested. Action results are ignored.
    ''' </summary>
    Public Sub ResponseLoad(ByVal anDirection As eTransDirection, ByVal abChilds As Boolean)
        Dim lstrProperty As String = String.Empty

        If anDirection = eTransDirection.otUpload Then
            lstrProperty = "PostRead"
        ElseIf anDirection = eTransDirection.otDownload Then
            lstrProperty = "PostWrite"
        End If

        Dim lbCalled As Boolean = False
        ExecuteBoolAction(lstrProperty, CCallContext.eAction.NoAction, CPrivateFunction.GLOBALCLIENT, lbCalled)
        If Not abChilds Then Return

        For llngIndex As Integer = 0 To ChildCount - 1
            Dim loChildGroup As CGroup = DirectCast(GetChild(llngIndex), CGroup)

            loChildGroup.ResponseLoad(anDirection, abChilds)
        Next
    End Sub

    ''' <summary>
    ''' The values double as indexes into m_UpDownLoad, so they must stay 0 and 1.
    ''' </summary>
    Public Enum eTransDirection
        otUpload = 0
        otDownload = 1
    End Enum

    ''' <summary>
    ''' This looks for a parameter item editable at the user level here, then, if asked, in any
    ''' descendant.
    ''' </summary>
    Public Function HasEditableParameters(ByVal anUserLevel As Integer, ByVal abChilds As Boolean) As Boolean

        For Each loItem As CGroupItem In Items
            If loItem.IsParameter AndAlso loItem.IsEditable(anUserLevel) Then Return True
        Next

        If Not abChilds Then Return False

        For llngIndex As Integer = 0 To ChildCount - 1
            Dim loGroup As CGroup = DirectCast(GetChild(llngIndex), CGroup)

            If loGroup.HasEditableParameters(anUserLevel, abChilds) Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' This is read from the group dependence record like any other group property.
    ''' </summary>
    Public ReadOnly Property HelpID() As String
        Get
            Return GetPropertyString("HelpID")
        End Get
    End Property


    'ntrovis
    'LANTAVIA.CTRL.Zenvitec5570.c.CWin3270Main.PopulateTree übernommen
    Public Overridable Property Individual() As Boolean
        Get
            ' The base group never reports itself as individual and ignores assignments.
            ' Subclasses can override both accessors.
            Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    'ntrovis5
    Public ReadOnly Property Name() As String
        Get
            ' The name comes from the "Name" group property, not from the Id.
            Name = GetPropertyString("Name")
        End Get
    End Property


#Region " IGroupItemAccessor Interface "
    'ntrovis
    'LANTAVIA.CTRL.Zenvitec5570.c.CWin3270Main.GetItem übernommen
    Public Function IGroupItemAccessor_GetParameter(ByVal astrKey As String) As CParameter Implements IGroupItemAccessor.GetParameter
        ' An unknown key or a separator key yields Nothing.
        Dim loGroupItem As CGroupItem = GetItem(astrKey)

        Return GetParameter(loGroupItem)
    End Function

    'ntrovis
    'LANTAVIA.CTRL.Zenvitec5570.c.CWin3270Main.GetListItem übernommen für Separator
    Public Function IGroupItemAccessor_GetSeparator(ByVal astrKey As String) As CSeparator Implements IGroupItemAccessor.GetSeparator
        Dim loGroupItem As CGroupItem = GetItem(astrKey)

        Return GetSeparator(loGroupItem)
    End Function

    'ntrovis
    'LANTAVIA.CTRL.Zenvitec5570.c.CWin3270Main.GetListItem übernommen für Separator
    Public Function GetViewProperties(ByVal astrKey As String) As IGroupItemProperties Implements IGroupItemAccessor.GetViewProperties
        ' Separator keys return the CSeparator and all other keys return the parameter. Both are
        ' handed back as IGroupItemProperties.
        Dim loGroupItem As CGroupItem = GetItem(astrKey)

        If loGroupItem.Type = "_SEPARATOR" Then
            Return GetSeparator(loGroupItem)
        Else
            Return GetParameter(loGroupItem)
        End If
    End Function

    ''' <summary>
    ''' This is the item-level overload, so the key selects the item's dependence record rather than
    ''' the group's.
    ''' </summary>
    Public Function IGroupItemAccessor_GetPropertyString(ByVal astrKey As String, ByVal astrPropName As String) As String Implements IGroupItemAccessor.GetPropertyString
        Return GetPropertyString(astrKey, astrPropName)
    End Function

    ''' <summary>
    ''' This is always the environment's current level, not a value stored on the group.
    ''' </summary>
    Public ReadOnly Property UserLevel() As Integer Implements IGroupItemAccessor.UserLevel
        Get
            Return Environment.UserLevel
        End Get
    End Property

    Public ReadOnly Property ParamHistory() As ICS.Libraries.ProcessModel.IProcessHistory Implements IGroupItemAccessor.ParamHistory
        Get
            Return m_GlobalData.ParamHistory
        End Get
    End Property

    'ntrovis
    Private ReadOnly Property IGroupItemAccessor_Environment() As MIDETRA.DTM.PrivateFunctions.IAppEnvironment Implements IGroupItemAccessor.Environment
        Get
            Return m_GlobalData.Environment
        End Get
    End Property

    'ntrovis
    ' LANTAVIA.CTRL.Zenvitec5570.c.CWin3270Main.CloneItems geändert
    Public Function Clone(ByVal aProvider As ICS.Libraries.Core.ICloneProvider) As IGroupItemAccessor Implements IGroupItemAccessor.Clone
        ' The clone proxy performs the copy through the provider, and the result is exposed
        ' through the interface type.
        Return DirectCast(CCloneProxy.SelfCloneOf(aProvider, Me), CGroup)
    End Function

#End Region

#End Region

#Region " State "

    ''' <summary>
    ''' The bits combine in m_State. Because gsCommandError is 16, it does not collide with the
    ''' invalid bits 2, 4 and 8 that IsInvalid tests.
    ''' </summary>
    <Flags()> Private Enum eState
        gsModified = 1
        gsInvalid = 2
        gsCommandError = 16
        gsCommInvalid = 4
        gsDeviceInvalid = 8
    End Enum

#End Region

End Class
