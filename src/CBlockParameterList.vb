Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.VirtDatabase

''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
'' CBlockParameterList
''
'' implements a Block parameter list
''
Public Class CBlockParameterList

    ''' <summary>
    ''' Block entries are kept in a list rather than a dictionary, so insertion order defines the
    ''' block indices used by BlockName, BlockKey, ParamNames and Tags. Key lookups are linear.
    ''' </summary>
    Private m_Blocks As CProcessBlockList = Nothing
    Private m_ParamLists As List(Of KeyValuePair(Of String, List(Of CProcessTag))) _
        = New List(Of KeyValuePair(Of String, List(Of CProcessTag)))
    '' * @param aBlockParamList the list to be cloned
    '' * return the initialized list
    Protected Sub New(ByVal aBlockParamList As CBlockParameterList)

        ' The block list is shared with the source, not copied.
        m_Blocks = aBlockParamList.m_Blocks

        ' The first pass copies the keys in order into fresh lists; the second fills those lists
        ' with the same tag objects, so tags are shared, not cloned.
        aBlockParamList.m_ParamLists.ForEach( _
            Sub(x As KeyValuePair(Of String, List(Of CProcessTag)))
                m_ParamLists.Add(New KeyValuePair(Of String, List(Of CProcessTag))(x.Key, New List(Of CProcessTag)))
            End Sub)

        For Each lParamListEntry As KeyValuePair(Of String, List(Of CProcessTag)) _
                In aBlockParamList.m_ParamLists

            Dim lList As List(Of CProcessTag)

            ' Find takes the first entry with this key, so tags from entries sharing a key end up
            ' in one list.
            lList = m_ParamLists.Find(Function(x As KeyValuePair(Of String, List(Of CProcessTag))) x.Key = lParamListEntry.Key).Value

            lParamListEntry.Value.ForEach( _
                Sub(x As CProcessTag)

                    lList.Add(x)

                End Sub)

        Next lParamListEntry

    End Sub

    '' * @param aBlockList the block list to work with
    '' *
    '' * return the initialized list
    Public Sub New(ByVal aBlockList As CProcessBlockList)
        m_Blocks = aBlockList
    End Sub

    '' * @return the count of blocks can be used
    '' *
    '' * return the count of blocks
    Protected ReadOnly Property BlockCount As Integer
        Get
            If (m_Blocks Is Nothing) Then

                Return 0

            End If

            Return m_Blocks.Count()
        End Get
    End Property

    '' *
    '' * @param astrKey the key to the block containing the parameter
    '' * @param aParameter the parameter to be added
    '' * @return true if param successfully added, false on not available, or double
    Protected Function AddParam(ByVal astrKey As String, ByVal aParameter As CProcessTag) As Boolean
        Dim lnBlockIndex As Integer = -1

        ' A Nothing key skips the search, so every call with Nothing appends a new entry.
        ' Parameters of unknown blocks therefore each get their own entry, and the duplicate check
        ' never spans them.
        If (astrKey IsNot Nothing) Then

            lnBlockIndex = m_ParamLists.FindIndex(Function(x As KeyValuePair(Of String, List(Of CProcessTag))) x.Key = astrKey)

        End If

        Dim lParameterList As List(Of CProcessTag) = Nothing
        Dim lParameterContainer As KeyValuePair(Of String, List(Of CProcessTag))

        If (lnBlockIndex = -1) Then

            lParameterList = New List(Of CProcessTag)()
            lParameterContainer = New KeyValuePair(Of String, List(Of CProcessTag))(astrKey, lParameterList)
            m_ParamLists.Add(lParameterContainer)

        Else
            lParameterContainer = m_ParamLists(lnBlockIndex)
            lParameterList = lParameterContainer.Value

        End If

        ' check if the parameter has been double added
        If (lParameterList.FindIndex(Function(x As CProcessTag) x.Name = aParameter.Name) <> -1) Then

            ' Duplicates are detected by Name within the same block entry, not by reference; the
            ' first tag of that name is kept.
            Return False

        End If

        lParameterList.Add(aParameter)

        Return True

    End Function
    '' *
    '' * @param astrUnknownKey the unknown key
    '' * @param astrKnownKey the key from a known block
    '' *
    '' * replaces all entries in the list for an unknown block
    Protected Function MakeKnown(ByVal astrUnknownKey As String, ByVal astrKnownKey As String) As Boolean

        ' Only the first entry with the unknown key is renamed. KeyValuePair is immutable, so the
        ' entry is replaced and its tag list is carried over.
        Dim lnIndex As Integer = m_ParamLists.FindIndex(Function(x As KeyValuePair(Of String, List(Of CProcessTag))) x.Key = astrUnknownKey)

        If (lnIndex = -1) Then

            Return False

        End If
        ' replace the entry
        m_ParamLists(lnIndex) = New KeyValuePair(Of String, List(Of CProcessTag))(astrKnownKey, m_ParamLists(lnIndex).Value)

        Return True

    End Function

    '' *
    '' * returns the unknown key for a tag
    '' *
    '' * @param aParameter the parameter
    '' * @return the unknown key
    Protected Overridable Function GetUnknown(ByVal aParameter As CProcessTag) As String
        ' not implemented yet
        Return Nothing
    End Function

    '' *
    '' * clears the list
    '' *
    Public Sub Clear()
        m_ParamLists.Clear()
    End Sub


    '' *
    '' * @param astrBlockKey the key of the block containing the parameter
    '' * @param aParameter the parameter to be added
    '' * @return true if param successfully added, false on not available or double
    '' *
    '' * adds a parameter to the list
    Public Function Add(ByVal astrBlockKey As String, ByVal aParameter As CProcessTag) As Boolean

        ' A block missing from m_Blocks is filed under GetUnknown's key, which is Nothing here
        ' unless a derived class overrides it.
        If ((m_Blocks Is Nothing) OrElse (aParameter Is Nothing)) Then
            Return False
        End If
        ' try to find the block
        ' check if the block is known
        ' finds the parameter
        ' add it to the list
        Dim pBlock As CProcessBlock
        Dim lnBlockIndex As Integer = m_Blocks.Find(astrBlockKey)

        If (lnBlockIndex = -1) Then

            Return AddParam(GetUnknown(aParameter), aParameter)

        End If

        pBlock = m_Blocks(lnBlockIndex)

        ' The tag must exist by name in the block; otherwise it is rejected.
        If (pBlock.FindTag(aParameter.Name) = -1) Then

            Return False

        End If

        ' Entries are stored under pBlock.Key.ToString(), not the caller's string, so Find,
        ' ParamNames and Tags must be queried with that form.
        Return (AddParam(pBlock.Key.ToString(), aParameter))

    End Function
    '' *
    '' * @param aBlock the block containing the parameter
    '' * @param aParameter the parameter to be added
    '' * @return true if param successfully added, false on not available or double
    '' *
    '' * adds a parameter to the list
    Public Function Add(ByVal aBlock As CProcessBlock, ByVal aParameter As CProcessTag) As Boolean
        ' forward to add function
        Return (Add(aBlock.Key.ToString(), aParameter))

    End Function


    '' *
    '' * @param astrBlockKey the key of the block
    '' * @param astrParameter the name of the parameter
    '' * @return true if param successfully added, false if block not found or
    '' *          param already exists
    '' *
    '' * add a parameter to the list
    Public Function Add(ByVal astrBlockKey As String, ByVal astrParameter As String) As Boolean

        ' A Nothing string also equals String.Empty under Visual Basic's "=", so both are
        ' rejected.
        If ((m_Blocks Is Nothing) OrElse (astrParameter = String.Empty)) Then

            Return False

        End If

        ' try to find the block
        Dim pBlock As CProcessBlock
        Dim lnBlockIndex As Integer = m_Blocks.Find(astrBlockKey)

        ' check if the block is known
        If (lnBlockIndex = -1) Then

            Return False

        End If

        pBlock = m_Blocks.Item(lnBlockIndex)

        ' add it to the list
        Return (AddParam(pBlock.Key.ToString(), pBlock.GetTag(astrParameter)))

    End Function
    ''' <summary>
    ''' "And" does not short-circuit, so every tag is tried even after a failure. The result is True
    ''' only if all tags were added, and True for an empty list.
    ''' </summary>
    Public Function Add(ByVal aBlock As CProcessBlock, ByVal aParamList As CProcessTagList) As Boolean
        ' forward to the next
        ' find the tag in the parameter list
        Dim lbSucc As Boolean = True

        For lnIndex As Integer = 0 To aParamList.Count - 1
            lbSucc = lbSucc And (Add(aBlock, aParamList(lnIndex)))
        Next lnIndex

        Return lbSucc
    End Function


    '' *
    '' * @return the number of params in the block
    '' *
    ReadOnly Property Count As Integer
    Get
        ' Counts block entries, not parameters.
        Return (m_ParamLists.Count)
    End Get

    End Property

    '' *
    '' * finds a block/param index pair
    '' *
    '' * @param aBlock the block to be searched
    '' * @param aParameter the parameter to be searched
    '' *
    '' * @return an array, where the elements contain the indices.
    '' *         [0] is the block index
    '' *         [1] is the param index
    '' *         [0] is -1 if the block is not found, [1] = -1 if the parameter is not found,
    '' *         returns [-1, -1] if the key is not there
    '' *
    Public Function Find(ByVal astrBlockKey As String, ByVal aParameter As CProcessTag) As Integer()

        ' Only the first entry with this key is searched.
        Dim lnBlockIndex As Integer = m_ParamLists.FindIndex(Function(x As KeyValuePair(Of String, List(Of CProcessTag))) x.Key = astrBlockKey)

        If (lnBlockIndex = -1) Then

            Return New Integer() {-1, -1}

        End If

        Dim lParamList As List(Of CProcessTag) = m_ParamLists(lnBlockIndex).Value
        Dim lnParamIndex As Integer

        ' aParameter must not be Nothing; the match is by Name.
        lnParamIndex = lParamList.FindIndex(Function(x As CProcessTag) x.Name = aParameter.Name)

        If (lnParamIndex = - 1) Then

            Return New Integer() {lnBlockIndex, -1}

        End If

        Return New Integer() {lnBlockIndex, lnParamIndex}

    End Function

    '' *
    '' *
    '' * @param anIndex the block index
    '' *
    '' * @return the name of the block at index. Empty if out of range
    Public Function BlockName(ByVal anIndex As Integer) As String
    
        If ((anIndex < 0) OrElse (anIndex >= m_ParamLists.Count)) Then

            Return String.Empty

        End If


        Return m_ParamLists(anIndex).Key

    End Function

    '' *
    '' *
    '' * @param anIndex the block index
    '' *
    '' * @return the CProcessKey of the block at index. Null if out of range
    Public Function BlockKey(ByVal anIndex As Integer) As CProcessKey


        If ((anIndex < 0) OrElse (anIndex >= m_ParamLists.Count)) Then

            Return Nothing

        End If


        ' A new key object is built on each call from the stored string.
        Return (New CProcessKey(m_ParamLists(anIndex).Key))

    End Function

    '' *
    '' *
    '' * @param anIndex the block index
    '' *
    '' * @return the array of param names. Returns new string[0] if out of range
    Public Function ParamNames(ByVal anIndex As Integer) As String()

        Dim lListOfParam As List(Of CProcessTag)
        Dim lListOfString As List(Of String)

        If ((anIndex < 0) OrElse (anIndex >= m_ParamLists.Count)) Then

            ' New String(-1) {} is a zero-length array.
            Return New String(-1) {}

        End If

        lListOfParam = m_ParamLists(anIndex).Value
        lListOfString = New List(Of String)()

        ' collect the param names
        lListOfParam.ForEach(Sub(x As CProcessTag) lListOfString.Add(x.Name))

        ' Returns a copy; changing it does not affect the stored list.
        Return lListOfString.ToArray()


    End Function
    Public Function ParamNames(ByVal astrBlockKey As String) As String()

        ' An unknown key gives index -1, which the index overload turns into an empty array.
        Return ParamNames(m_ParamLists.FindIndex(Function(x As KeyValuePair(Of String, List(Of CProcessTag))) x.Key = astrBlockKey))

    End Function

    '' *
    '' *
    '' *
    '' * @param anIndex the block index
    '' *
    '' * @return the array of tags. Returns new CProcessTag[0] if out of range
    Public Function Tags(ByVal anIndex As Integer) As CProcessTag()

        Dim lListOfTags As List(Of CProcessTag)

        If ((anIndex < 0) OrElse (anIndex >= m_ParamLists.Count)) Then

            Return New CProcessTag(-1) {}

        End If

        ' get the tags
        lListOfTags = m_ParamLists(anIndex).Value

        ' The array is a copy, but the tags in it are the stored objects.
        Return lListOfTags.ToArray()

    End Function

    Public Function Tags(ByVal astrBlockKey As String) As CProcessTag()

        Return Tags(m_ParamLists.FindIndex(Function(x As KeyValuePair(Of String, List(Of CProcessTag))) x.Key = astrBlockKey))

    End Function


End Class
