' Stand-in for the outside library ICS.Libraries.ProcessModel (not available): dependencies
' (depends), the objects a tag property is computed from, their lists and tables, and the clone
' helpers for them.

Imports ICS.Libraries.Core

Namespace ICS.Libraries.ProcessModel

    ''' <summary>
    ''' A dependency. Resolve follows GetDepend to the final depend (GetDepend returns Me when this
    ''' depend is final); Value is the final depend's GetValue.
    ''' </summary>
    Public Class CProcessDepend
        Inherits CClonable

        Public Sub New()
        End Sub

        Protected Sub New(ByVal aDepend As CProcessDepend, ByVal aProvider As ICloneProvider)
        End Sub

        ''' <summary>The value of this (final) depend; argValues are optional call arguments.</summary>
        Protected Overridable Function GetValue(ByVal argValues() As CProcessValue) As CProcessValue
            Return CProcessValue.Empty
        End Function

        ''' <summary>The depend this one stands for, Me when it is final.</summary>
        Protected Overridable Function GetDepend(ByVal aPrecDepend As CProcessDepend) As CProcessDepend
            Return Me
        End Function

        Public Function Resolve() As CProcessDepend
            Return Resolve(Nothing)
        End Function

        ''' <summary>The final depend; CInvalidDepend.Exemplar when none can be found.</summary>
        Public Function Resolve(ByVal aPrecDepend As CProcessDepend) As CProcessDepend
            Dim aDepend As CProcessDepend = GetDepend(aPrecDepend)
            If aDepend Is Nothing Then Return CInvalidDepend.Exemplar
            If aDepend Is Me Then Return Me
            Return aDepend.Resolve(Me)
        End Function

        ''' <summary>The value of the final depend, computed with argValues.</summary>
        Public Function ResolvedValue(ByVal argValues() As CProcessValue) As CProcessValue
            Dim aValue As CProcessValue = Resolve(Nothing).GetValue(argValues)
            Return If(aValue, CProcessValue.Empty)
        End Function

        Public Function GetValue() As CProcessValue
            Return ResolvedValue(Nothing)
        End Function

        Public ReadOnly Property Value As CProcessValue
            Get
                Return ResolvedValue(Nothing)
            End Get
        End Property

        ''' <summary>The value as text ("" when null), numbers in invariant form.</summary>
        Public ReadOnly Property ValueIfString As String
            Get
                Dim aValue As CProcessValue = Value
                If aValue.IsNull Then Return String.Empty
                Return If(aValue.IsString, aValue.ToString(), aValue.ToAnsiString())
            End Get
        End Property

        Public Overridable ReadOnly Property Name As String
            Get
                Return "[" & Me.GetType().Name & "]"
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Not TypeOf Me Is CInvalidDepend
            End Get
        End Property

        ''' <summary>True when the depend resolves to a valid depend.</summary>
        Public Overridable ReadOnly Property IsResolved As Boolean
            Get
                Return Resolve(Nothing).IsValid
            End Get
        End Property

        ''' <summary>True when the value does not depend on any tag (constants).</summary>
        Public Overridable ReadOnly Property IsIndepend As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>The value types this depend may give; Nothing allows any type.</summary>
        Public Overridable ReadOnly Property DataTypes As TypeCode()
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>Tells this depend that aDepend is computed from it; a depend on a tag passes this on to its tag.</summary>
        Public Overridable Sub AddControledDepend(ByVal aDepend As CProcessDepend)
        End Sub
    End Class

    ''' <summary>The base of the two exemplars: valued Empty, independent, its own clone.</summary>
    Public MustInherit Class CExemplarDepend
        Inherits CProcessDepend

        Public Overrides ReadOnly Property IsIndepend As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
            Return Me
        End Function
    End Class

    ''' <summary>"Cannot be resolved": the shared Exemplar, valued Empty.</summary>
    Public Class CInvalidDepend
        Inherits CExemplarDepend

        Public Shared ReadOnly Exemplar As CProcessDepend = New CInvalidDepend()

        Private Sub New()
        End Sub
    End Class

    ''' <summary>"No dependency": the shared Exemplar, valued Empty ("#NDEF#").</summary>
    Public Class CNullDepend
        Inherits CExemplarDepend

        Public Shared ReadOnly Exemplar As CProcessDepend = New CNullDepend()

        Private Sub New()
        End Sub
    End Class

    ''' <summary>A constant value (text or any typed value).</summary>
    Public Class CConstDepend
        Inherits CProcessDepend

        Protected m_Value As CProcessValue

        Public Sub New(ByVal astrValue As String)
            m_Value = New CProcessValue(If(astrValue, String.Empty), TypeCode.String)
        End Sub

        Public Sub New(ByVal aValue As CProcessValue)
            m_Value = If(aValue, CProcessValue.Empty)
        End Sub

        Protected Overrides Function GetValue(ByVal argValues() As CProcessValue) As CProcessValue
            Return m_Value
        End Function

        Public Overrides ReadOnly Property Name As String
            Get
                Return """" & m_Value.ToAnsiString() & """"
            End Get
        End Property

        Public Overrides ReadOnly Property IsIndepend As Boolean
            Get
                Return True
            End Get
        End Property
    End Class

    ''' <summary>A depend on a tag; its value is the tag's value unless a subclass computes another.</summary>
    Public Class CProcessTagDepend
        Inherits CProcessDepend

        Protected m_ProcessTag As CProcessTag

        Public Sub New(ByVal aTag As CProcessTag)
            m_ProcessTag = aTag
        End Sub

        Protected Sub New(ByVal aDepend As CProcessTagDepend, ByVal aProvider As ICloneProvider)
            MyBase.New(aDepend, aProvider)
            m_ProcessTag = DirectCast(CCloneProxy.SelfCloneOf(aProvider, aDepend.m_ProcessTag), CProcessTag)
        End Sub

        Protected Overrides Function GetValue(ByVal argValues() As CProcessValue) As CProcessValue
            If m_ProcessTag Is Nothing Then Return CProcessValue.Empty
            Return m_ProcessTag.Value
        End Function

        ''' <summary>When aDepend is a depend on a tag too, that tag is resolved again whenever this tag's value changes.</summary>
        Public Overrides Sub AddControledDepend(ByVal aDepend As CProcessDepend)
            Dim aControled As CProcessTagDepend = TryCast(aDepend, CProcessTagDepend)
            If m_ProcessTag Is Nothing OrElse aControled Is Nothing OrElse aControled.m_ProcessTag Is Nothing Then Return
            m_ProcessTag.AddControledTag(aControled.m_ProcessTag)
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "[TAG]" & If(m_ProcessTag Is Nothing, String.Empty, m_ProcessTag.Name)
            End Get
        End Property
    End Class

    ''' <summary>A depend whose value is the value of a tag.</summary>
    Public Class CProcessValueDepend
        Inherits CProcessTagDepend

        Public Sub New(ByVal aTag As CProcessTag)
            MyBase.New(aTag)
        End Sub

        Protected Sub New(ByVal aDepend As CProcessValueDepend, ByVal aProvider As ICloneProvider)
            MyBase.New(aDepend, aProvider)
        End Sub
    End Class

    ''' <summary>Makes the depend of a just-in-time depend (the data model's IJitDependSource inherits it).</summary>
    Public Interface IProcessDependSource
        Inherits ICloneSource
        Function Create() As CProcessDepend
    End Interface

    ''' <summary>A depend made from its source the first time it is resolved.</summary>
    Public Class CProcessJitDepend
        Inherits CProcessDepend

        Private ReadOnly m_strName As String
        Private ReadOnly m_Source As IProcessDependSource
        Private m_Depend As CProcessDepend = Nothing

        Public Sub New(ByVal astrName As String, ByVal aSource As IProcessDependSource)
            m_strName = astrName
            m_Source = aSource
        End Sub

        Protected Sub New(ByVal aDepend As CProcessJitDepend, ByVal aProvider As ICloneProvider)
            MyBase.New(aDepend, aProvider)
            m_strName = aDepend.m_strName
            m_Source = DirectCast(CCloneProxy.SelfCloneOf(aProvider, aDepend.m_Source), IProcessDependSource)
            m_Depend = CCloneDependProvider.SelfCloneOf(aProvider, aDepend.m_Depend)
        End Sub

        Protected Overrides Function GetDepend(ByVal aPrecDepend As CProcessDepend) As CProcessDepend
            If m_Depend Is Nothing AndAlso m_Source IsNot Nothing Then m_Depend = m_Source.Create()
            If m_Depend Is Nothing Then Return CInvalidDepend.Exemplar
            Return m_Depend
        End Function

        Public Overrides ReadOnly Property Name As String
            Get
                Return "[JIT]" & m_strName
            End Get
        End Property
    End Class

    ''' <summary>A growing list of depends.</summary>
    Public Class CProcessDependList
        Implements ICloneSource

        Private ReadOnly m_Depends As New List(Of CProcessDepend)

        ''' <summary>False for Nothing; the same depend may be added twice.</summary>
        Public Function Add(ByVal aDepend As CProcessDepend) As Boolean
            If aDepend Is Nothing Then Return False
            m_Depends.Add(aDepend)
            Return True
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return m_Depends.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal anIndex As Integer) As CProcessDepend
            Get
                Return m_Depends(anIndex)
            End Get
        End Property

        Public Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource Implements ICloneSource.SelfClone
            Dim aList As New CProcessDependList
            For Each aDepend As CProcessDepend In m_Depends
                aList.m_Depends.Add(CCloneDependProvider.SelfCloneOf(aProvider, aDepend))
            Next
            Return aList
        End Function

        Private Function ResumeClone(ByVal aReEntryPoint As ICloneReEntryPoint, ByVal aOriginal As ICloneSource, ByVal aProvider As ICloneProvider) As Boolean Implements ICloneSource.Resume
            Return False
        End Function
    End Class

    ''' <summary>A fixed number of depends.</summary>
    Public Class CProcessDependArray
        Implements ICloneSource

        Private ReadOnly m_Depends() As CProcessDepend

        Public Sub New(ByVal anCount As Integer)
            m_Depends = New CProcessDepend(anCount - 1) {}
        End Sub

        Default Public Property Item(ByVal anIndex As Integer) As CProcessDepend
            Get
                Return m_Depends(anIndex)
            End Get
            Set(ByVal Value As CProcessDepend)
                m_Depends(anIndex) = Value
            End Set
        End Property

        Public ReadOnly Property Length As Integer
            Get
                Return m_Depends.Length
            End Get
        End Property

        ''' <summary>The only element, or aOwner when there are more or none.</summary>
        Public Function DependIfSingle(ByVal aOwner As CProcessDepend) As CProcessDepend
            If m_Depends.Length = 1 Then Return m_Depends(0)
            Return aOwner
        End Function

        Public Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource Implements ICloneSource.SelfClone
            Dim aArray As New CProcessDependArray(m_Depends.Length)
            For i As Integer = 0 To m_Depends.Length - 1
                aArray.m_Depends(i) = CCloneDependProvider.SelfCloneOf(aProvider, m_Depends(i))
            Next
            Return aArray
        End Function

        Private Function ResumeClone(ByVal aReEntryPoint As ICloneReEntryPoint, ByVal aOriginal As ICloneSource, ByVal aProvider As ICloneProvider) As Boolean Implements ICloneSource.Resume
            Return False
        End Function
    End Class

    ''' <summary>
    ''' A table of depends (rows x columns). A cell outside the table gives CInvalidDepend.Exemplar,
    ''' a cell never set CNullDepend.Exemplar.
    ''' </summary>
    Public Class CProcessDependTable
        Inherits CClonable

        Private m_Depends(,) As CProcessDepend = New CProcessDepend(-1, -1) {}

        Public Sub New()
        End Sub

        ''' <summary>Copy constructor: every cell through the provider (shared with a Nothing provider).</summary>
        Protected Sub New(ByVal aTable As CProcessDependTable, ByVal aProvider As ICloneProvider)
            m_Depends = New CProcessDepend(aTable.RowCount - 1, aTable.ColCount - 1) {}
            For nRow As Integer = 0 To RowCount - 1
                For nCol As Integer = 0 To ColCount - 1
                    m_Depends(nRow, nCol) = CCloneDependProvider.SelfCloneOf(aProvider, aTable.m_Depends(nRow, nCol))
                Next
            Next
        End Sub

        ''' <summary>Makes an empty table of the given size (the previous cells are dropped).</summary>
        Public Function Create(ByVal anRows As Integer, ByVal anCols As Integer) As Boolean
            If anRows < 0 OrElse anCols < 0 Then Return False
            m_Depends = New CProcessDepend(anRows - 1, anCols - 1) {}
            Return True
        End Function

        Public ReadOnly Property RowCount As Integer
            Get
                Return m_Depends.GetLength(0)
            End Get
        End Property

        Public ReadOnly Property ColCount As Integer
            Get
                Return m_Depends.GetLength(1)
            End Get
        End Property

        Public Function GetDepend(ByVal anRow As Integer, ByVal anCol As Integer) As CProcessDepend
            If anRow < 0 OrElse anRow >= RowCount OrElse anCol < 0 OrElse anCol >= ColCount Then Return CInvalidDepend.Exemplar
            Return If(m_Depends(anRow, anCol), CNullDepend.Exemplar)
        End Function

        Public Sub SetDepend(ByVal anRow As Integer, ByVal anCol As Integer, ByVal aDepend As CProcessDepend)
            m_Depends(anRow, anCol) = aDepend
        End Sub
    End Class

    Public NotInheritable Class CCloneDependProvider
        Private Sub New()
        End Sub

        ''' <summary>The provider's clone of the depend; Nothing stays Nothing.</summary>
        Public Shared Function SelfCloneOf(ByVal aProvider As ICloneProvider, ByVal aDepend As CProcessDepend) As CProcessDepend
            Return DirectCast(CCloneProxy.SelfCloneOf(aProvider, aDepend), CProcessDepend)
        End Function
    End Class

    Public NotInheritable Class CCloneDependTableProvider
        Private Sub New()
        End Sub

        Public Shared Function SelfCloneOf(ByVal aProvider As ICloneProvider, ByVal aTable As CProcessDependTable) As CProcessDependTable
            Return DirectCast(CCloneProxy.SelfCloneOf(aProvider, aTable), CProcessDependTable)
        End Function
    End Class

    ''' <summary>Clones a dictionary of depend tables (or other clonable values) into a new dictionary.</summary>
    Public NotInheritable Class CCloneDependTablesProvider(Of T As Class)
        Private Sub New()
        End Sub

        Public Shared Function SelfCloneOf(ByVal aProvider As ICloneProvider, ByVal aTables As Dictionary(Of String, T)) As Dictionary(Of String, T)
            If aTables Is Nothing OrElse aProvider Is Nothing Then Return aTables
            Dim aResult As New Dictionary(Of String, T)
            For Each aPair As KeyValuePair(Of String, T) In aTables
                aResult.Add(aPair.Key, DirectCast(CCloneProxy.SelfCloneOf(aProvider, aPair.Value), T))
            Next
            Return aResult
        End Function
    End Class

End Namespace
