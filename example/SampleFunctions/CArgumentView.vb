Imports System.Windows.Forms
Imports MIDETRA.DTM.Model.PrivateFunctions
Imports MIDETRA.DTM.PrivateFunctions

''' <summary>
''' The external control of the sample module: one line "name = value unit" per argument, a
''' refresh button that asks the host for fresh data, and a status line for finished operations.
''' A double click on a line asks the host to open that argument's node.
''' </summary>
Public Class CArgumentView
    Inherits UserControl
    Implements IExternGUIControl

    Private m_Title As New Label()
    Private m_List As New ListBox()
    Private m_Status As New Label()
    Private m_Refresh As New Button()
    Private m_astrIds As New List(Of String)
    Private m_strFunctionId As String = String.Empty

    Public Event updateDataEvent(ByVal sender As Object, ByVal e As EventArgs) Implements IExternGUIControl.updateDataEvent
    Public Event OpenDTMFunctionNodeRequestedEvent(ByVal sender As Object, ByVal e As OpenDTMFunctionNodeRequestedEventArgs) Implements IExternGUIControl.OpenDTMFunctionNodeRequestedEvent

    Public Sub New(ByVal aArgs() As IFunctionArgumentEx, ByVal aEnvironment As IAppEnvironment)
        m_Title.Dock = DockStyle.Top
        m_Status.Dock = DockStyle.Bottom
        m_Refresh.Dock = DockStyle.Bottom
        m_List.Dock = DockStyle.Fill
        Controls.AddRange(New Control() {m_List, m_Refresh, m_Status, m_Title})
        AddHandler m_Refresh.Click, Sub(sender As Object, e As EventArgs) RequestUpdate()
        AddHandler m_List.DoubleClick, Sub(sender As Object, e As EventArgs) RequestNode(m_List.SelectedIndex)
        SetLanguage(aEnvironment.Language)
        UpdateData(aArgs, aEnvironment)
    End Sub

    Public ReadOnly Property ExternControl() As Control Implements IExternGUIControl.ExternControl
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' The lines shown, one per argument.
    ''' </summary>
    Public ReadOnly Property Lines() As String()
        Get
            Dim astrLines(m_List.Items.Count - 1) As String
            m_List.Items.CopyTo(astrLines, 0)
            Return astrLines
        End Get
    End Property

    Public ReadOnly Property Status() As String
        Get
            Return m_Status.Text
        End Get
    End Property

    Public Sub SetLanguage(ByVal astrLanguage As String) Implements IExternGUIControl.SetLanguage
        Dim bGerman As Boolean = astrLanguage IsNot Nothing AndAlso astrLanguage.StartsWith("de", StringComparison.OrdinalIgnoreCase)
        m_Title.Text = If(bGerman, "Argumente", "Arguments")
        m_Refresh.Text = If(bGerman, "Aktualisieren", "Refresh")
    End Sub

    Public Function UpdateData(ByVal aArgs() As IFunctionArgumentEx, ByVal aEnvironment As IAppEnvironment) As Boolean Implements IExternGUIControl.UpdateData
        m_strFunctionId = aEnvironment.AppropriateGuiLabel
        m_List.Items.Clear()
        m_astrIds.Clear()
        For Each aArg As IFunctionArgumentEx In aArgs
            m_List.Items.Add(String.Format("{0} = {1} {2}", aArg.Name, aArg.Value, aArg.Unit).TrimEnd())
            m_astrIds.Add(aArg.ID)
        Next
        Return True
    End Function

    Public Sub OperationCompleted(ByVal aResult As AsyncOperationResult) Implements IExternGUIControl.OperationCompleted
        m_Status.Text = String.Format("{0}: {1}", aResult.Token, aResult.Result)
    End Sub

    Public Function Close() As Boolean Implements IExternGUIControl.Close
        If Parent IsNot Nothing Then Parent.Controls.Remove(Me)
        Dispose()
        Return True
    End Function

    ''' <summary>
    ''' Asks the host for fresh data (the refresh button).
    ''' </summary>
    Public Sub RequestUpdate()
        RaiseEvent updateDataEvent(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Asks the host to open the node of the argument at anIndex; returns the host's answer.
    ''' </summary>
    Public Function RequestNode(ByVal anIndex As Integer) As Boolean
        If anIndex < 0 OrElse anIndex >= m_astrIds.Count Then Return False
        Dim aArgs As New OpenDTMFunctionNodeRequestedEventArgs(m_strFunctionId, m_astrIds(anIndex))
        RaiseEvent OpenDTMFunctionNodeRequestedEvent(Me, aArgs)
        Return aArgs.ReturnValue
    End Function

End Class
