' Stand-in for the field device that the outside library ICS.Libraries.ProcessModel talks to (no
' device available). It is a plain stand-in, not a rebuilt device: it keeps one value per tag
' name in memory, answers the read and write orders of CProcessModel.Execute, and refuses writes
' to the names in RefusedWrites, so a refused write leaves the old value.

Namespace ICS.Libraries.ProcessModel

    Public Class CDeviceStandIn
        Private ReadOnly m_Values As New Dictionary(Of String, CProcessValue)

        ''' <summary>Names of tags whose writes the device refuses.</summary>
        Public ReadOnly Property RefusedWrites As New HashSet(Of String)

        ''' <summary>The device's value of the tag, Nothing when it has none.</summary>
        Public Function GetValue(ByVal astrName As String) As CProcessValue
            Dim aValue As CProcessValue = Nothing
            m_Values.TryGetValue(astrName, aValue)
            Return aValue
        End Function

        ''' <summary>Sets the device's value of the tag directly (as if the device changed it).</summary>
        Public Sub SetValue(ByVal astrName As String, ByVal aValue As CProcessValue)
            m_Values(astrName) = aValue.Clone()
        End Sub

        ''' <summary>A copy of the device's value, stamped now; False when the device has no value for the tag.</summary>
        Public Function Read(ByVal aTag As CProcessTag, ByRef aValue As CProcessValue) As Boolean
            Dim aStored As CProcessValue = GetValue(aTag.Name)
            If aStored Is Nothing Then Return False
            aValue = aStored.Clone()
            aValue.TouchUTC()
            Return True
        End Function

        ''' <summary>Keeps a copy of the value; False (value unchanged) for a name in RefusedWrites.</summary>
        Public Function Write(ByVal aTag As CProcessTag, ByVal aValue As CProcessValue) As Boolean
            If aValue Is Nothing OrElse RefusedWrites.Contains(aTag.Name) Then Return False
            SetValue(aTag.Name, aValue)
            Return True
        End Function
    End Class

End Namespace
