' Stand-in for the outside library ICS.Libraries.ProcessModel (not available): the process model,
' which builds blocks, tags and groups from their descriptions through the caller's factories and
' runs orders against a device.

Imports ICS.Libraries.EventLog

Namespace ICS.Libraries.ProcessModel

    ''' <summary>
    ''' Builds the blocks of a block table (one tag per tag description, made by CreateTag and
    ''' initialised with Init(CProcessTagDesc)), attaches block data to the tags, then resolves them
    ''' (ResolveDepend), builds the group tree (Init(CProcessGroupDesc)), and runs orders against
    ''' Device: ConfirmOrder for every tag, the device reads or writes, then OrderCompleted and
    ''' ResponseOrder.
    ''' </summary>
    Public MustInherit Class CProcessModel

        Protected Sub New()
        End Sub

        ''' <summary>The device the orders go to.</summary>
        Public Property Device As CDeviceStandIn

        Protected MustOverride Function CreateBlock(ByVal aKey As CProcessKey, ByVal astrType As String) As CProcessBlock
        ''' <summary>Makes the tag astrName of the block; the model calls Init(aTagDesc) on it.</summary>
        Protected MustOverride Function CreateTag(ByVal aBlock As CProcessBlock, ByVal astrName As String, ByVal aTagDesc As CProcessTagDesc) As CProcessTag
        Protected MustOverride Function CreateGroup(ByVal aGroupDesc As CProcessGroupDesc) As CProcessGroup

#Region " Building "

        ''' <summary>One block per entry of the block table; a block type the description cannot open is left out.</summary>
        Public Function BuildBlocks(ByVal aTable As CProcessBlockTable, ByVal aDesc As CProcessBlockDesc) As CProcessBlockList
            Dim aBlocks As New CProcessBlockList()
            For i As Integer = 0 To aTable.BlockCount - 1
                Dim aKey As CProcessKey = Nothing
                Dim strType As String = Nothing
                aTable.GetBlockInfo(i, aKey, strType)
                Dim aBlock As CProcessBlock = BuildBlock(aKey, strType, aDesc)
                If aBlock IsNot Nothing Then aBlocks.Add(aBlock)
            Next
            Return aBlocks
        End Function

        ''' <summary>The block with one tag per tag description and the description's aspects; Nothing when the type does not open.</summary>
        Public Function BuildBlock(ByVal aKey As CProcessKey, ByVal astrType As String, ByVal aDesc As CProcessBlockDesc) As CProcessBlock
            If Not aDesc.Open(astrType) Then Return Nothing
            Try
                Dim aBlock As CProcessBlock = CreateBlock(aKey, astrType)
                If aBlock Is Nothing Then Return Nothing
                For i As Integer = 0 To aDesc.TagCount - 1
                    Dim strName As String = aDesc.GetTagName(i)
                    Dim aTagDesc As CProcessTagDesc = aDesc.GetTagDesc(i)
                    Dim aTag As CProcessTag = CreateTag(aBlock, strName, aTagDesc)
                    If aTag Is Nothing OrElse Not aTag.Init(aTagDesc) Then
                        CTraceLog.TraceWarning("block {0}: tag {1} not created", aBlock.Name, strName)
                        Continue For
                    End If
                    If Not aTag.IsValidTransId Then aTag.TransId = CProcessTransId.CreateNext()
                    aBlock.AddTag(aTag)
                Next
                For i As Integer = 0 To aDesc.AspectCount - 1
                    Dim aAspect As CProcessAspectDesc = aDesc.GetAspectDesc(i)
                    Dim aNames As New List(Of String)
                    For j As Integer = 0 To aAspect.TagCount - 1
                        aNames.Add(aAspect.GetTagName(j))
                    Next
                    aBlock.AddAspect(aAspect.AspectName, aNames)
                Next
                Return aBlock
            Finally
                aDesc.Close()
            End Try
        End Function

        ''' <summary>
        ''' Selects each block in aData and hands every tag its tag data, then resolves the tags
        ''' that got it (ResolveDepend). False when a block or a tag got no data.
        ''' </summary>
        Public Function Attach(ByVal aBlocks As CProcessBlockList, ByVal aData As CProcessBlockData) As Boolean
            Dim bResult As Boolean = True
            Dim aAttached As New List(Of CProcessTag)
            For Each aBlock As CProcessBlock In aBlocks
                If Not aData.Select(aBlock.Key) Then
                    bResult = False
                    Continue For
                End If
                For i As Integer = 0 To aBlock.Tags.Count - 1
                    Dim aTagData As CProcessTagData = aData.CreateTagData()
                    If aTagData Is Nothing OrElse Not aTagData.Attach(aBlock.Tags(i), i) Then
                        bResult = False
                        Continue For
                    End If
                    aAttached.Add(aBlock.Tags(i))
                Next
            Next
            aAttached.ForEach(Sub(aTag) aTag.Resolve())
            Return bResult
        End Function

        ''' <summary>
        ''' The groups of the description trees, parents before their children. Each group gets the
        ''' blocks holding tags of its aspect (the group id) before Init(CProcessGroupDesc) runs.
        ''' </summary>
        Public Function BuildGroups(ByVal aDescs As IEnumerable(Of CProcessGroupDesc), ByVal aBlocks As CProcessBlockList) As CProcessGroupList
            Dim aGroups As New CProcessGroupList()
            For Each aDesc As CProcessGroupDesc In aDescs
                BuildGroup(aDesc, aBlocks, aGroups)
            Next
            Return aGroups
        End Function

        Private Function BuildGroup(ByVal aDesc As CProcessGroupDesc, ByVal aBlocks As CProcessBlockList, ByVal aGroups As CProcessGroupList) As CProcessGroup
            Dim aGroup As CProcessGroup = CreateGroup(aDesc)
            If aGroup Is Nothing OrElse Not aGroup.Build(aDesc, aBlocks) Then
                CTraceLog.TraceWarning("group {0} not created", aDesc.Id)
                Return Nothing
            End If
            aGroups.Add(aGroup)
            For Each aChildDesc As CProcessGroupDesc In aDesc.Children
                Dim aChild As CProcessGroup = BuildGroup(aChildDesc, aBlocks, aGroups)
                If aChild IsNot Nothing Then aGroup.AddChild(aChild)
            Next
            Return aGroup
        End Function

#End Region

#Region " Orders "

        ''' <summary>
        ''' Runs the order: UnpackTransArgs(aTransArgs); ConfirmOrder for each tag (a refused tag
        ''' gets CommandError and is suspended); the device reads or writes each other slot (a
        ''' refusal gives DeviceError, no device CommunicationError); OrderCompleted for each tag,
        ''' after which a read value that is neither suspended nor failed becomes the tag's value;
        ''' ResponseOrder for each tag; ReleaseTransArgs. True when no slot failed.
        ''' </summary>
        Public Function Execute(ByVal aOrder As CProcessOrder, ByVal abWrite As Boolean, Optional ByVal aTransArgs As Object() = Nothing) As Boolean
            aOrder.BeginExecute(abWrite, aTransArgs)
            Dim nCount As Integer = aOrder.Count
            Dim aTags(nCount - 1) As CProcessTag
            For i As Integer = 0 To nCount - 1
                aTags(i) = aOrder.GetTag(i)
                If aTags(i) Is Nothing OrElse Not aTags(i).ConfirmOrder(aOrder, i) Then
                    aOrder.SetErrorCode(i, CProcessTagErrorCode.CommandError)
                    aOrder.GetTransId(i).Suspend = True
                End If
            Next

            For i As Integer = 0 To nCount - 1
                If aOrder.GetTransId(i).Suspend Then Continue For
                If Device Is Nothing Then
                    aOrder.SetErrorCode(i, CProcessTagErrorCode.CommunicationError)
                ElseIf abWrite Then
                    If Not Device.Write(aTags(i), aOrder.GetProcessValue(i)) Then aOrder.SetErrorCode(i, CProcessTagErrorCode.DeviceError)
                Else
                    Dim aValue As CProcessValue = Nothing
                    If Device.Read(aTags(i), aValue) Then
                        aOrder.SetProcessValue(i, aValue)
                    Else
                        aOrder.SetErrorCode(i, CProcessTagErrorCode.DeviceError)
                    End If
                End If
            Next

            For i As Integer = 0 To nCount - 1
                If aTags(i) Is Nothing Then Continue For
                aTags(i).OrderCompleted(aOrder, i)
                If aOrder.GetTransId(i).Suspend OrElse aOrder.GetErrorCode(i).IsFailed Then Continue For
                aTags(i).SetDeviceValue(aOrder.GetProcessValue(i), Not abWrite)
            Next
            For i As Integer = 0 To nCount - 1
                If aTags(i) IsNot Nothing Then aTags(i).ResponseOrder(aOrder, i)
            Next

            For i As Integer = 0 To nCount - 1
                aOrder.GetTransId(i).Suspend = False
            Next
            aOrder.EndExecute(If(Device Is Nothing, CProcessTagErrorCode.CommunicationError, CProcessTagErrorCode.NoError))
            Return aOrder.IsSucceeded
        End Function

#End Region

    End Class

End Namespace
