Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel

''' <summary>
''' Opens a device model (path as the argument), prints each parameter's label, display value,
''' unit and range, then reads from and writes to the device stand-in through orders.
''' </summary>
Module Program

    Function Main(ByVal astrArgs As String()) As Integer
        If astrArgs.Length <> 1 Then
            Console.Error.WriteLine("usage: mono Example.exe <model.xml>")
            Return 2
        End If
        Dim aDevice As CSampleDevice = CSampleDevice.Open(astrArgs(0))
        Dim aBlock As CBlock = aDevice.DeviceBlock
        Dim strDeviceName As String = String.Empty
        aDevice.ModelDatabase.Database.GetThisVersionTable().GetVersionString("deviceName", strDeviceName)
        Console.WriteLine("{0}: language {1}, user level {2}, {3} parameters, {4} groups", strDeviceName, aDevice.ModelDatabase.LanguageId, aDevice.Environment.UserLevel, aBlock.Tags.Count, aDevice.Groups.Count)
        aDevice.SetDefaults()
        PrintParameters(aBlock.Tags)

        ' The device holds the same values, but measures 23.5 °C (raw 235).
        For i As Integer = 0 To aBlock.Tags.Count - 1
            If Not aBlock.Tags(i).Value.IsEmpty Then aDevice.Model.Device.SetValue(aBlock.Tags(i).Name, aBlock.Tags(i).Value)
        Next
        aDevice.Model.Device.SetValue("1", New CProcessValue(235.0, TypeCode.Double))

        ' One read: the upload list of the group "Process values".
        Dim aProcess As CGroup = aDevice.GetGroup("1")
        Dim aReadList As CProcessTagList = aProcess.BuildLoadList(CGroup.eTransDirection.otUpload, True)
        Console.WriteLine("Read {0}: {1}", aProcess.Name, If(aDevice.Execute(aReadList, False), "succeeded", "failed"))
        PrintParameters(aReadList)

        ' One write: a new lower limit, then the download list of the group "Setup".
        Dim aLow As CParameter = DirectCast(aBlock.GetTag("2"), CParameter)
        aLow.EditValue(CSampleDevice.CLIENT, "30.0", aDevice.GlobalData)
        Dim aSetup As CGroup = aDevice.GetGroup("10")
        Dim aWriteList As CProcessTagList = aSetup.BuildLoadList(CGroup.eTransDirection.otDownload, True)
        Console.WriteLine("Write {0}: {1}", aSetup.Name, If(aDevice.Execute(aWriteList, True), "succeeded", "failed"))
        For i As Integer = 0 To aWriteList.Count - 1
            Dim aParam As CParameter = DirectCast(aWriteList(i), CParameter)
            Console.WriteLine("  {0,-14} device holds {1}", aParam.Label, aParam.GetClassDisplayValue(aDevice.Model.Device.GetValue(aParam.Name)))
        Next
        Return 0
    End Function

    Private Sub PrintParameters(ByVal aTags As CProcessTagList)
        For i As Integer = 0 To aTags.Count - 1
            Dim aParam As CParameter = DirectCast(aTags(i), CParameter)
            Console.WriteLine("  {0,-14} {1,-12} {2,-3} {3}", aParam.Label, aParam.GetClassDisplayValue(), aParam.Unit, RangeText(aParam))
        Next
    End Sub

    Private Function RangeText(ByVal aParam As CParameter) As String
        If aParam.RangeCount = 0 Then Return String.Empty
        Dim astrMin As String() = aParam.RangeMinValues
        Dim astrMax As String() = aParam.RangeMaxValues
        Dim astrRanges(aParam.RangeCount - 1) As String
        For i As Integer = 0 To astrRanges.Length - 1
            astrRanges(i) = astrMin(i) & ".." & astrMax(i)
        Next
        Return String.Join(", ", astrRanges)
    End Function

End Module
