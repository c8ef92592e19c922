' Holds the dependency objects produced by parsing, in five string-keyed dictionaries split by
' kind: general process dependences, language dependences, function dependences, dependence tables
' and JIT dependences. Entries go in through the AddDepend overloads, which the compiler picks by
' the static type of the argument. They come out through the Get methods, which return Nothing
' instead of throwing when a key is absent. The typed getters such as GetMathDepend all read the
' one general dictionary and filter by runtime type.
Imports ICS.Libraries.ProcessModel

Public Class CParserCollection
    ''' <summary>
    ''' Each dictionary maps a key to one object of its kind; keys are unique within a dictionary,
    ''' but the same key may appear in several dictionaries at once.
    ''' </summary>
    Private m_DependTables As Dictionary(Of String, CZenvitecDependTable) = Nothing
    Private m_LangDependences As Dictionary(Of String, CLangDepend) = Nothing
    Private m_FuncDependences As Dictionary(Of String, CFunctionDepend) = Nothing
    Private m_Dependences As Dictionary(Of String, CProcessDepend) = Nothing
    Private m_JitDependences As Dictionary(Of String, CProcessJitDepend) = Nothing

    Public Sub New()
        m_Dependences = New Dictionary(Of String, CProcessDepend)
        m_DependTables = New Dictionary(Of String, CZenvitecDependTable)
        m_LangDependences = New Dictionary(Of String, CLangDepend)
        m_FuncDependences = New Dictionary(Of String, CFunctionDepend)
        m_JitDependences = New Dictionary(Of String, CProcessJitDepend)
    End Sub

    ''' <summary>
    ''' Chains to the JIT-only constructor first, then fills the other four dictionaries. A Nothing
    ''' argument becomes an empty dictionary, and a supplied one is stored as given, so the caller
    ''' and this collection share the same instance and later changes on either side are seen by
    ''' both.
    ''' </summary>
    Public Sub New(ByVal aDependences As Dictionary(Of String, CProcessDepend), _
                    ByVal aLangDependences As Dictionary(Of String, CLangDepend), _
                    ByVal aFuncDependences As Dictionary(Of String, CFunctionDepend), _
                    ByVal aDependTables As Dictionary(Of String, CZenvitecDependTable), _
                    ByVal aJitDependences As Dictionary(Of String, CProcessJitDepend))
        Me.New(aJitDependences)
        If aDependences Is Nothing Then
            m_Dependences = New Dictionary(Of String, CProcessDepend)
        Else
            m_Dependences = aDependences
        End If
        If aDependTables Is Nothing Then
            m_DependTables = New Dictionary(Of String, CZenvitecDependTable)
        Else
            m_DependTables = aDependTables
        End If
        If aLangDependences Is Nothing Then
            m_LangDependences = New Dictionary(Of String, CLangDepend)
        Else
            m_LangDependences = aLangDependences
        End If
        If aFuncDependences Is Nothing Then
            m_FuncDependences = New Dictionary(Of String, CFunctionDepend)
        Else
            m_FuncDependences = aFuncDependences
        End If
    End Sub

    ''' <summary>
    ''' Only the JIT dictionary is set here; the five-argument constructor chains through this one
    ''' before assigning the rest.
    ''' </summary>
    Public Sub New(ByVal aJitDependences As Dictionary(Of String, CProcessJitDepend))
        If aJitDependences Is Nothing Then
            m_JitDependences = New Dictionary(Of String, CProcessJitDepend)
        Else
            m_JitDependences = aJitDependences
        End If
    End Sub

    ''' <summary>
    ''' Adds only when the key is new: on a duplicate it returns False and keeps the existing entry,
    ''' so the first registration wins. A Nothing key makes ContainsKey throw ArgumentNullException.
    ''' Subtypes such as CSelectParamsDepend and CStructDepend are stored in this dictionary through
    ''' this overload.
    ''' </summary>
    Public Function AddDepend(ByVal astrKey As String, _
            ByVal aDepend As CProcessDepend) As Boolean
        If m_Dependences.ContainsKey(astrKey) Then Return False
        m_Dependences.Add(astrKey, aDepend)
        Return True
    End Function

    Public Function AddDepend(ByVal astrKey As String, _
            ByVal aLangDepend As CLangDepend) As Boolean
        If m_LangDependences.ContainsKey(astrKey) Then Return False
        m_LangDependences.Add(astrKey, aLangDepend)
        Return True
    End Function

    Public Function AddDepend(ByVal astrKey As String, _
            ByVal aFuncDepend As CFunctionDepend) As Boolean
        If m_FuncDependences.ContainsKey(astrKey) Then Return False
        m_FuncDependences.Add(astrKey, aFuncDepend)
        Return True
    End Function

    Public Function AddDepend(ByVal astrKey As String, _
                ByVal aJitDepend As CProcessJitDepend) As Boolean
        If m_JitDependences.ContainsKey(astrKey) Then Return False
        m_JitDependences.Add(astrKey, aJitDepend)
        Return True
    End Function


    Public Function AddDepend(ByVal astrKey As String, _
            ByVal aDependTable As CZenvitecDependTable) As Boolean
        If m_DependTables.ContainsKey(astrKey) Then Return False
        m_DependTables.Add(astrKey, aDependTable)
        Return True
    End Function

    ''' <summary>
    ''' Tables are the only kind this class can remove; an absent key is ignored.
    ''' </summary>
    Public Sub RemoveTable(ByVal astrKey As String)
        If Not m_DependTables.ContainsKey(astrKey) Then Exit Sub
        m_DependTables.Remove(astrKey)
    End Sub

    ''' <summary>
    ''' Returns Nothing for an absent key, so callers cannot tell a missing entry from a key stored
    ''' with a Nothing value.
    ''' </summary>
    Public Function GetDepend(ByVal astrKey As String) As CProcessDepend
        If Not m_Dependences.ContainsKey(astrKey) Then Return Nothing
        Return m_Dependences(astrKey)
    End Function

    Public Function GetLangDepend(ByVal astrKey As String) As CLangDepend
        If Not m_LangDependences.ContainsKey(astrKey) Then Return Nothing
        Return m_LangDependences(astrKey)
    End Function

    Public Function GetFunctionDepend(ByVal astrKey As String) As CFunctionDepend
        If Not m_FuncDependences.ContainsKey(astrKey) Then Return Nothing
        Return m_FuncDependences(astrKey)
    End Function

    ''' <summary>
    ''' Looks the key up in the general dictionary and returns the object only if it is a
    ''' CMathDepend. A key holding another subtype gives Nothing, exactly as an absent key does.
    ''' GetConditionDepend, GetStructDepend and GetSelectParamsDepend follow the same pattern.
    ''' </summary>
    Public Function GetMathDepend(ByVal astrKey As String) As CMathDepend
        Dim aDepend As CProcessDepend = GetDepend(astrKey)
        If aDepend Is Nothing OrElse Not TypeOf aDepend Is CMathDepend Then Return Nothing
        Return CType(aDepend, CMathDepend)
    End Function

    Public Function GetDependTable(ByVal astrKey As String) As CZenvitecDependTable
        If Not m_DependTables.ContainsKey(astrKey) Then Return Nothing
        Return m_DependTables(astrKey)
    End Function

    Public Function GetConditionDepend(ByVal astrKey As String) As CConditionDepend
        Dim aDepend As CProcessDepend = GetDepend(astrKey)
        If aDepend Is Nothing OrElse Not TypeOf aDepend Is CConditionDepend Then Return Nothing
        Return CType(aDepend, CConditionDepend)
    End Function

    Public Function GetStructDepend(ByVal astrKey As String) As CStructDepend
        Dim aDepend As CProcessDepend = GetDepend(astrKey)
        If aDepend Is Nothing OrElse Not TypeOf aDepend Is CStructDepend Then Return Nothing
        Return CType(aDepend, CStructDepend)
    End Function

    ''' <summary>
    ''' Accepts any of three range types and returns the object uncast, so the caller must test
    ''' which of them it got before casting.
    ''' </summary>
    Public Function GetParamRangeDepend(ByVal astrKey As String) As CProcessDepend
        Dim aDepend As CProcessDepend = GetDepend(astrKey)
        If aDepend Is Nothing OrElse _
            Not (TypeOf aDepend Is CParamRangeDepend OrElse _
                TypeOf aDepend Is CParamRangeLimDepend OrElse _
                TypeOf aDepend Is CParamRangeDepends) Then Return Nothing
        Return aDepend
    End Function

    ''' <summary>
    ''' The test is against the IViewPropertyDepend interface rather than a class, so any dependence
    ''' type implementing it qualifies.
    ''' </summary>
    Public Function GetViewPropertyDepend(ByVal astrKey As String) As CProcessDepend
        Dim aDepend As CProcessDepend = GetDepend(astrKey)
        If aDepend Is Nothing OrElse Not TypeOf aDepend Is IViewPropertyDepend Then Return Nothing
        Return aDepend
    End Function

    Public Function GetSelectParamsDepend(ByVal astrKey As String) As CSelectParamsDepend
        Dim aDepend As CProcessDepend = GetDepend(astrKey)
        If aDepend Is Nothing OrElse Not TypeOf aDepend Is CSelectParamsDepend Then Return Nothing
        Return CType(aDepend, CSelectParamsDepend)
    End Function

    Public Function GetJitDepend(ByVal astrKey As String) As CProcessJitDepend
        If Not m_JitDependences.ContainsKey(astrKey) Then Return Nothing
        Return m_JitDependences(astrKey)
    End Function

    ''' <summary>
    ''' Returns the live dictionary, not a copy. Adding through it skips AddDepend, so Add throws on
    ''' a duplicate key instead of returning False; the other dictionary properties behave the same
    ''' way.
    ''' </summary>
    Public ReadOnly Property LangDependences() As Dictionary(Of String, CLangDepend)
        Get
            Return m_LangDependences
        End Get
    End Property

    Public ReadOnly Property FuncDependences() As Dictionary(Of String, CFunctionDepend)
        Get
            Return m_FuncDependences
        End Get
    End Property

    Public ReadOnly Property DependenceTables() As Dictionary(Of String, CZenvitecDependTable)
        Get
            Return m_DependTables
        End Get
    End Property

    Public ReadOnly Property Dependences() As Dictionary(Of String, CProcessDepend)
        Get
            Return m_Dependences
        End Get
    End Property

    Public ReadOnly Property JitDependences() As Dictionary(Of String, CProcessJitDepend)
        Get
            Return m_JitDependences
        End Get
    End Property
End Class
