' Fixed-capacity process order that keeps transaction ids and values in parallel arrays, filled in
' insertion order up to the size given at construction. AddTag and AddTagValue both end in Add;
' the diagnostic and optional lists store slot indexes into those arrays, so RemoveTag must shift
' them whenever it compacts the arrays. Per-transaction options travel as an object array built by
' PackTransArgs and read back by position in UnpackTransArgs, and ReleaseTransArgs resets them.
' Subclasses supply the fallback progress object, its phase and the restore step.
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.MathParser

Public MustInherit Class COrder
	Inherits CProcessOrder

	''' <summary>
	''' Slot i of both arrays belongs to the same tag; the array length is the capacity and only the
	''' first m_nCount slots are in use.
	''' </summary>
	Protected m_TransIds As IProcessTransId()
	Protected m_Values As CProcessValue()

	''' <summary>
	''' Both lists hold Integer slot indexes and are created on first use, so Nothing means empty.
	''' </summary>
	Protected m_Optionals As ArrayList
	Protected m_Diagnostics As ArrayList

	''' <summary>
	''' Number of filled slots and the index Add writes to next; RemoveTag lowers it and Clear
	''' resets it.
	''' </summary>
	Dim m_nCount As Integer = 0

	Private Enum eProperty
		opIsComplete
		opIsPrivateFunc
	End Enum

	''' <summary>
	''' Flags keyed by eProperty, set in UnpackTransArgs and cleared by ReleaseTransArgs.
	''' </summary>
	Private m_Properties As New CBitmask

	Enum eValidateType As Integer
		voNone
		voRead
		voWrite
	End Enum

	Private m_ValidateType As eValidateType = eValidateType.voNone

	Protected MustOverride Function CreateUnmanagedProgress() As IWorkProgress

	Protected MustOverride Function GetProgressPhase(ByVal aValidateType As eValidateType) As Integer

	Private m_nIdxTransIds As Integer = 0

	Private m_Progress As IWorkProgress = Nothing

	Private Sub New()
		m_TransIds = Nothing
		m_Values = Nothing
		m_Optionals = Nothing
		m_Diagnostics = Nothing
	End Sub

	Public Sub New(ByVal nTagCount As Integer)
		' VB takes the upper bound, so nTagCount = 4 gives the slots 0 to 3.
		m_TransIds = New IProcessTransId(nTagCount - 1) {}
		m_Values = New CProcessValue(nTagCount - 1) {}
	End Sub

	Protected Sub New(ByVal aOrder As COrder)
		MyBase.New(aOrder)
		' Only the sizes are taken from aOrder; no entries are copied.
		m_TransIds = New IProcessTransId(aOrder.m_TransIds.Length - 1) {}
		m_Values = New CProcessValue(aOrder.m_Values.Length - 1) {}
	End Sub

	''' <summary>
	''' Writes nothing and returns False when the arrays are full or the tag's trans id is invalid.
	''' An empty value means the tag's own Value is stored, which is how AddTag records a tag's
	''' current value while AddTagValue records the supplied one.
	''' </summary>
	Private Function Add(ByVal aParam As CProcessTag, ByVal aValue As CProcessValue, ByVal abIsDiagnostic As Boolean) As Boolean

		If m_nCount = m_TransIds.Length Then Return False

		If aParam.IsValidTransId = False Then Return False

		m_TransIds(m_nCount) = aParam.TransId

		If aValue.IsEmpty = True Then
			m_Values(m_nCount) = aParam.Value
		Else
			m_Values(m_nCount) = aValue
		End If


		If abIsDiagnostic = True Then
			If m_Diagnostics Is Nothing Then m_Diagnostics = New ArrayList
			' The slot index rather than the id is kept, so GetDiagnosticsTransIdList reads the id
			' from m_TransIds later.
			m_Diagnostics.Add(m_nCount)
		End If

		m_nCount += 1

		Return True

	End Function

	Protected Overrides Sub UnpackTransArgs(ByVal aTransArgs As Object())

		Dim lOneArg As Object

		' Element 0 is read without a length check, so the array needs at least one entry; a
		' Nothing there means voNone.
		lOneArg = aTransArgs(0)

		If lOneArg Is Nothing Then
			m_ValidateType = eValidateType.voNone
		Else
			m_ValidateType = DirectCast(lOneArg, eValidateType)
		End If

		Dim lbIsComplete As Boolean = False

		' A missing or Nothing entry leaves the flag False, so a shorter array still unpacks.
		If aTransArgs.Length > 1 Then

			lOneArg = aTransArgs(1)

			lbIsComplete = If(lOneArg Is Nothing, False, DirectCast(lOneArg, Boolean))

		End If

		m_Properties.Set(eProperty.opIsComplete, lbIsComplete)

		Dim lbIsPrivFunc As Boolean = False

		If aTransArgs.Length > 2 Then

			lOneArg = aTransArgs(2)

			lbIsPrivFunc = If(lOneArg Is Nothing, False, DirectCast(lOneArg, Boolean))

		End If

		m_Properties.Set(eProperty.opIsPrivateFunc, lbIsPrivFunc)

		' Progress changes only when a fourth element exists; a Nothing there is replaced by the
		' subclass's unmanaged progress, and either way its Phase is set from the validate type.
		If aTransArgs.Length > 3 Then

			m_Progress = DirectCast(aTransArgs(3), IWorkProgress)

			If m_Progress Is Nothing Then m_Progress = CreateUnmanagedProgress()

			m_Progress.Phase = GetProgressPhase(m_ValidateType)

		End If

	End Sub

	Protected Overrides Sub ReleaseTransArgs()
		m_Properties.Clear()
		m_ValidateType = eValidateType.voNone
		m_Progress = Nothing
	End Sub

	Protected Overrides Function AddTag(ByVal aTag As CProcessTag) As Boolean

		' The cast below throws unless the tag is a CParameter.
		If aTag Is Nothing OrElse m_nCount = m_TransIds.Length Then Return False

		Dim lTag As CParameter = DirectCast(aTag, CParameter)

		Return Add(lTag, CProcessValue.Empty, lTag.IsDiagnostics)

	End Function

	Protected Overrides Function AddTagValue(ByVal aTag As CProcessTag, ByVal aValue As CProcessValue) As Boolean

		' Only a plain CProcessTag, not a subclass, skips the cast and is never diagnostic; any
		' other type must be a CParameter.
		If aTag.GetType.Equals(GetType(CProcessTag)) Then Return Add(aTag, aValue, False)

		Dim lTag As CParameter = DirectCast(aTag, CParameter)

		Return Add(aTag, aValue, lTag.IsDiagnostics)

	End Function

	Public Shared Function PackTransArgs(ByVal aValidate As eValidateType, ByVal abIsComplete As Boolean, ByVal abIsPrivFunc As Boolean, ByVal aProgress As IWorkProgress) As Object()

		' Four elements (0 to 3) in the order UnpackTransArgs expects: validate type, complete,
		' private function, progress.
		Dim lTransArgs(3) As Object
		lTransArgs(0) = aValidate
		lTransArgs(1) = abIsComplete
		lTransArgs(2) = abIsPrivFunc
		lTransArgs(3) = aProgress

		Return lTransArgs

	End Function

	Public Shared Function GetValidateType(ByVal aOrder As CProcessOrder) As eValidateType

		' Any order that is not a read counts as a write.
		If aOrder.IsRead Then
			Return eValidateType.voRead
		Else
			Return eValidateType.voWrite
		End If

	End Function

	Public ReadOnly Property IsComplete() As Boolean
		Get
			Return m_Properties.IsSet(eProperty.opIsComplete)
		End Get
	End Property

	Public ReadOnly Property IsPrivateFunc() As Boolean
		Get
			Return m_Properties.IsSet(eProperty.opIsPrivateFunc)
		End Get
	End Property

	Public Overloads ReadOnly Property IsSucceeded() As Boolean
		Get
			' Both the base result and a non-failed ErrorCode are needed.
			If MyBase.IsSucceeded = False OrElse ErrorCode.IsFailed Then Return False
			Return True
		End Get
	End Property

	Public ReadOnly Property MustConfirm() As Boolean
		Get
			' Confirmation is skipped only with no validate type, an incomplete order and a
			' private function; voRead or voWrite always confirms.
			If ValidateType = eValidateType.voNone Then
				If IsComplete = False AndAlso IsPrivateFunc = True Then Return False
			End If
			Return True
		End Get
	End Property

	Public ReadOnly Property ValidateType() As eValidateType
		Get
			Return m_ValidateType
		End Get
	End Property

	Public ReadOnly Property CurrentAction() As PrivateFunctions.CCallContext.eAction
		Get
			Select Case ValidateType
				Case eValidateType.voRead : Return PrivateFunctions.CCallContext.eAction.PreReadAction
				Case eValidateType.voWrite : Return PrivateFunctions.CCallContext.eAction.PreWriteAction
				' Without a validate type the order's own direction decides; neither gives
				' NoAction.
				Case eValidateType.voNone
					If IsRead = True Then Return PrivateFunctions.CCallContext.eAction.PreReadAction
					If IsWrite = True Then Return PrivateFunctions.CCallContext.eAction.PreWriteAction
			End Select
			Return PrivateFunctions.CCallContext.eAction.NoAction
		End Get
	End Property

	Public ReadOnly Property Progress() As IWorkProgress
		Get
			Return m_Progress
		End Get
	End Property

	Public Function IsOptionalValue(ByVal anIndex As Integer) As Boolean
		' The index is checked against capacity, not Count.
		If anIndex >= m_Values.Length OrElse m_Optionals Is Nothing Then Return False
		Return m_Optionals.Contains(anIndex)
	End Function

	Public Sub SetOptionalValue(ByVal anIndex As Integer)
		If anIndex >= m_Values.Length Then Return
		If m_Optionals Is Nothing Then m_Optionals = New ArrayList
		' Duplicates are not checked, so the same index can be stored twice; RemoveTag drops every
		' copy.
		m_Optionals.Add(anIndex)
	End Sub

	Public Function IsValueChanged(ByVal anIndex As Integer, ByVal aValue As CProcessValue) As Boolean
		If anIndex >= m_Values.Length Then Return False
		' Reference comparison: the stored object gives False, while a clone with equal content
		' gives True.
		Return (aValue IsNot m_Values(anIndex))
	End Function

	Public ReadOnly Property GetDiagnosticsTransIdList() As CProcessTransIdList
		Get
			Dim lTransIdList As New CProcessTransIdList
			Dim nIndex As Integer = 0
			Dim nTransIdsIndex As Integer
			If m_Diagnostics IsNot Nothing Then
				' Ids come out in the order their tags were added as diagnostic.
				For nIndex = 0 To m_Diagnostics.Count - 1
					nTransIdsIndex = DirectCast(m_Diagnostics(nIndex), Integer)
					lTransIdList.Add(m_TransIds(nTransIdsIndex))
				Next
			End If
			Return lTransIdList
		End Get
	End Property

	Public Overrides Sub Clear()

		Dim lIndex As Integer

		' Only filled slots are cleared; the index lists are emptied but kept.
		For lIndex = 0 To Count - 1
			m_TransIds(lIndex) = Nothing
			m_Values(lIndex) = Nothing
		Next

		If m_Optionals IsNot Nothing Then m_Optionals.Clear()
		If m_Diagnostics IsNot Nothing Then m_Diagnostics.Clear()

		MyBase.Clear()

		m_nCount = 0

	End Sub

	Public Overrides ReadOnly Property Count() As Integer
		Get
			Return m_nCount
		End Get
	End Property

	Public Overrides Function GetTransId(ByVal anIndex As Integer) As IProcessTransId
		' Bounded by capacity, so an index between Count and capacity returns whatever that slot
		' holds rather than cInvTransID.
		If anIndex < m_TransIds.Length Then Return m_TransIds(anIndex)
		Return CProcessTag.cInvTransID
	End Function

	Public Overrides ReadOnly Property TransIdList() As CProcessTransIdList
		Get
			Return New CProcessTransIdList(m_TransIds, m_nCount)
		End Get
	End Property

	Public Overrides Function RemoveTag(ByVal aTag As CProcessTag) As Boolean
		Dim lIndex As Integer = Find(aTag)
		If lIndex = -1 Then Return False
		' With Count 4 and removal at 1, slots 2 and 3 move to 1 and 2 and Count becomes 3.
		For lnIndex As Integer = lIndex To m_nCount - 2
			m_TransIds(lnIndex) = m_TransIds(lnIndex + 1)
			m_Values(lnIndex) = m_Values(lnIndex + 1)
		Next
		' The diagnostic and optional slots follow: the removed one is dropped, later ones move down.
		For Each aSlots As ArrayList In {m_Diagnostics, m_Optionals}
			If aSlots Is Nothing Then Continue For
			' Walking backwards keeps RemoveAt from skipping the entry after a removed one.
			For i As Integer = aSlots.Count - 1 To 0 Step -1
				If CInt(aSlots(i)) = lIndex Then
					aSlots.RemoveAt(i)
				ElseIf CInt(aSlots(i)) > lIndex Then
					aSlots(i) = CInt(aSlots(i)) - 1
				End If
			Next
		Next
		m_nCount -= 1
		Return True
	End Function

	Public Overrides Sub SuspendTag(ByVal aTag As CProcessTag, ByVal abSuspend As Boolean)
		Dim lIndex As Integer = Find(aTag)
		If lIndex = -1 Then Return
		' The flag is set on the stored trans id object itself.
		m_TransIds(lIndex).Suspend = abSuspend
	End Sub

	Public Overrides Function ReadProcessValue(ByVal aTag As CProcessTag) As CProcessValue

		Dim lnIndex As Integer

		Dim lTransId As IProcessTransId = aTag.TransId

		' Linear search by IsEqual; the first match wins and an unknown tag gives Empty.
		For lnIndex = 0 To m_nCount - 1
			If lTransId.IsEqual(m_TransIds(lnIndex)) Then Return m_Values(lnIndex)
		Next

		Return CProcessValue.Empty

	End Function

	Public Overrides Sub WriteProcessValue(ByVal aTag As CProcessTag, ByVal aValue As CProcessValue)

		Dim lnIndex As Integer

		Dim lTransId As IProcessTransId = aTag.TransId

		For lnIndex = 0 To m_nCount - 1
			If lTransId.IsEqual(m_TransIds(lnIndex)) Then
				' A clone is stored, unlike SetProcessValue, so later changes to the caller's
				' value do not reach the order; an unknown tag is ignored.
				m_Values(lnIndex) = aValue.Clone()
				Return
			End If
		Next

	End Sub

	Public Overrides Function GetProcessValue(ByVal anIndex As Integer) As CProcessValue
		If anIndex < m_Values.Length Then Return m_Values(anIndex)
		Return CProcessValue.Empty
	End Function

	Public Overrides Sub SetProcessValue(ByVal anIndex As Integer, ByVal aValue As CProcessValue)
		If anIndex >= m_Values.Length Then Return
		m_Values(anIndex) = aValue
	End Sub

	Public MustOverride Function RestoreOnValidateFailed(ByVal aParamList As CProcessTagList) As Boolean

End Class
