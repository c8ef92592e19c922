' Stand-in for the outside library ICS.Libraries.Core (not available): the cloning contract. A
' provider hands each source object its clone once (a map source -> clone), so references between
' the objects of a copied model point to the copies. Cloning runs in two steps: SelfClone makes the
' new object (a copy constructor that shares its references), the provider registers it and then
' resumes it (CClonable.Init replaces the shared references with their clones).

Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace ICS.Libraries.Core

    ''' <summary>The point a clone is resumed from; the provider here resumes right after SelfClone and passes Nothing.</summary>
    Public Interface ICloneReEntryPoint
    End Interface

    Public Interface ICloneSource
        ''' <summary>Makes the new object; references may still be shared with this one.</summary>
        Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
        ''' <summary>Called on the new object once it is registered; True when it finished further work.</summary>
        Function [Resume](ByVal aReEntryPoint As ICloneReEntryPoint, ByVal aOriginal As ICloneSource, ByVal aProvider As ICloneProvider) As Boolean
    End Interface

    Public Interface ICloneProvider
        ''' <summary>TRUE for an object this provider made as a clone, FALSE for any other, NULL for Nothing.</summary>
        Function IsCloned(ByVal aObject As Object) As CTriState
        ''' <summary>The clone of aSource, made on the first request and the same object afterwards.</summary>
        Function GetClone(ByVal aSource As ICloneSource) As ICloneSource
    End Interface

    ''' <summary>A clone provider for one copy operation.</summary>
    Public Class CCloneProvider
        Implements ICloneProvider

        Private Class CReferenceComparer
            Implements IEqualityComparer(Of Object)
            Public Function IsSame(ByVal x As Object, ByVal y As Object) As Boolean Implements IEqualityComparer(Of Object).Equals
                Return x Is y
            End Function
            Public Function HashOf(ByVal aObject As Object) As Integer Implements IEqualityComparer(Of Object).GetHashCode
                Return RuntimeHelpers.GetHashCode(aObject)
            End Function
        End Class

        Private ReadOnly m_Clones As New Dictionary(Of Object, ICloneSource)(New CReferenceComparer)
        Private ReadOnly m_Made As New HashSet(Of Object)(New CReferenceComparer)

        Public Function IsCloned(ByVal aObject As Object) As CTriState Implements ICloneProvider.IsCloned
            If aObject Is Nothing Then Return CTriState.NULL
            Return If(m_Made.Contains(aObject), CTriState.TRUE, CTriState.FALSE)
        End Function

        Public Function GetClone(ByVal aSource As ICloneSource) As ICloneSource Implements ICloneProvider.GetClone
            If aSource Is Nothing Then Return Nothing
            Dim aClone As ICloneSource = Nothing
            If m_Clones.TryGetValue(aSource, aClone) Then Return aClone
            Dim aNew As ICloneSource = aSource.SelfClone(Me)
            ' A copy constructor that reached aSource again has registered a clone meanwhile.
            If m_Clones.TryGetValue(aSource, aClone) Then Return aClone
            m_Clones.Add(aSource, aNew)
            ' An object may hand out itself (a shared exemplar); it is then not a clone.
            If aNew IsNot Nothing AndAlso aNew IsNot aSource Then
                m_Made.Add(aNew)
                aNew.Resume(Nothing, aSource, Me)
            End If
            Return aNew
        End Function
    End Class

    Public NotInheritable Class CCloneProxy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The provider's clone of aSource. Nothing, a Nothing provider or an object that is not an
        ''' ICloneSource give aSource itself (shared, not copied).
        ''' </summary>
        Public Shared Function SelfCloneOf(ByVal aProvider As ICloneProvider, ByVal aSource As Object) As Object
            Dim aCloneSource As ICloneSource = TryCast(aSource, ICloneSource)
            If aProvider Is Nothing OrElse aCloneSource Is Nothing Then Return aSource
            Return aProvider.GetClone(aCloneSource)
        End Function
    End Class

    ''' <summary>
    ''' Base of the clonable objects. SelfClone makes the copy with the type's constructor
    ''' (source, ICloneProvider) or, without one, as a memberwise copy; Init then finishes it.
    ''' </summary>
    Public MustInherit Class CClonable
        Implements ICloneSource

        Public Overridable Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource Implements ICloneSource.SelfClone
            Try
                Return DirectCast(Activator.CreateInstance(Me.GetType(), BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic, _
                    Nothing, New Object() {Me, aProvider}, Nothing), ICloneSource)
            Catch ex As MissingMethodException
                Return DirectCast(MemberwiseClone(), ICloneSource)
            End Try
        End Function

        Private Function ResumeClone(ByVal aReEntryPoint As ICloneReEntryPoint, ByVal aOriginal As ICloneSource, ByVal aProvider As ICloneProvider) As Boolean Implements ICloneSource.Resume
            Return Init(aProvider)
        End Function

        ''' <summary>Finishes a clone: replaces the references shared with the source by their clones.</summary>
        Protected Overridable Function Init(ByVal aProvider As ICloneProvider) As Boolean
            Return True
        End Function
    End Class

End Namespace
