''' <summary>
''' Tracks keyed work through integer progress and phase, messages, and a closing success flag.
''' </summary>
Public Interface IWorkProgress
    Property Progress() As Integer
    Sub SetMessage(ByVal anProgress As Integer, ByVal astrErrorMsg As String)
    Property Phase() As Integer
    ReadOnly Property Key() As String
    Sub Finished(ByVal abSucceeded As Boolean)
End Interface
