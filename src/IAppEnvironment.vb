' Provides the shared runtime environment. CAppEnvironment keeps session state (language, user
' level, system tag, version text, current action, communication, database provider and event log)
' and fills it through Set methods, leaving user interface, configuration, tracing and event-log
' creation to derived classes. Table and dictionary lookups go through the database provider and
' return Nothing while none is set. The protected copy constructor carries over another
' environment's state but takes new communication and database objects. CArgProperties stores
' visibility and access flags as bits in a lazily created CBitmask and converts them to and from
' the parameter, directory, tree-item and separator flag enumerations.
Imports System.Windows.Forms

Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.PrivateFunctions

''' <summary>
''' Instances start with empty strings, user level 0, and no communication, database provider or
''' event log until the Set methods are called.
''' </summary>
Public MustInherit Class CAppEnvironment
  Implements IAppEnvironment, System.IDisposable
  Private m_strLanguage As String = String.Empty
  Private m_nUserLevel As Integer = 0
  Private m_strSystemTag As String = String.Empty
  Private m_strVersionInformation As String = String.Empty
  Private m_ComServer As ICommunication = Nothing
  Private m_DatabaseProvider As IDatabaseProvider = Nothing
  Private m_CurrentAction As TCurrentAction = Nothing
  ''' <summary>
  ''' Created on the first read of EventLog and carried over by the copy constructor.
  ''' </summary>
  Private m_EventLog As ICS.Libraries.EventLog.IEventLog = Nothing

  Public MustOverride Function CreateEventLog() As ICS.Libraries.EventLog.IEventLog
  Public MustOverride ReadOnly Property MainAssembly() As System.Reflection.Assembly
  Public MustOverride Function Clone(ByVal aComServer As ICommunication, ByVal aDatabaseProvider As IDatabaseProvider) As CAppEnvironment
  Public MustOverride Function GetConfigValue(ByVal aKey As String, ByVal aDefaultValue As Object) As Object
  Public MustOverride Function ShowMessage(ByVal a_strMessage As String, ByVal a_strCaption As String, ByVal a_buttons As System.Windows.Forms.MessageBoxButtons, ByVal a_Icon As System.Windows.Forms.MessageBoxIcon, ByVal a_defaultButton As System.Windows.Forms.MessageBoxDefaultButton) As System.Windows.Forms.DialogResult
  Public MustOverride Sub TraceMessage(ByVal a_strMessage As String, ByVal a_severity As TSeverity)
  Public MustOverride ReadOnly Property PrivateDialogEnabled() As Boolean Implements IAppEnvironment.PrivateDialogEnabled
  Public MustOverride ReadOnly Property AppropriateGuiLabel() As String Implements IAppEnvironment.AppropriateGuiLabel
  Public MustOverride ReadOnly Property AppPath() As String Implements IAppEnvironment.AppPath
  Public MustOverride Function GetPropertyStore(ByVal a_strName As String, ByVal a_bPersistent As Boolean) As IPropertyStore Implements IAppEnvironment.GetPropertyStore

  Protected Sub New()

  End Sub

  ''' <summary>
  ''' Copies the value fields, the current action and the event log field. The new communication and
  ''' database objects are adopted only where the source environment had one. For example, copying
  ''' an environment whose provider is Nothing leaves m_DatabaseProvider Nothing even when
  ''' aDatabaseProvider is given.
  ''' </summary>
  Protected Sub New(ByVal aEnvironment As CAppEnvironment, ByVal aComServer As ICommunication, ByVal aDatabaseProvider As IDatabaseProvider)
    m_strLanguage = aEnvironment.m_strLanguage
    m_nUserLevel = aEnvironment.m_nUserLevel
    m_strSystemTag = aEnvironment.m_strSystemTag
    m_strVersionInformation = aEnvironment.m_strVersionInformation
    m_CurrentAction = aEnvironment.m_CurrentAction
    m_EventLog = aEnvironment.m_EventLog

    If Not aEnvironment.m_ComServer Is Nothing Then
      m_ComServer = aComServer
    End If

    If Not aEnvironment.m_DatabaseProvider Is Nothing Then
      m_DatabaseProvider = aDatabaseProvider
    End If
  End Sub

  ''' <summary>
  ''' The setters only replace the stored value, with no validation or notification, so callers must
  ''' set state before other code reads it.
  ''' </summary>
  Public Sub SetAction(ByVal aAction As TCurrentAction)
    m_CurrentAction = aAction
  End Sub

  Public Sub SetUserLevel(ByVal anUserLevel As Integer)
    m_nUserLevel = anUserLevel
  End Sub

  Public Sub SetLanguageId(ByVal astrLanguageId As String)
    m_strLanguage = astrLanguageId
  End Sub

  Public Sub SetCommunication(ByVal aCommunication As ICommunication)
    m_ComServer = aCommunication
  End Sub

  Public Sub SetDatabaseProvider(ByVal aDatabaseProvider As IDatabaseProvider)
    m_DatabaseProvider = aDatabaseProvider
  End Sub

  Public Sub SetInstanceInfo(ByVal astrSystemTag As String, ByVal astrVersionInformation As String)
    m_strSystemTag = astrSystemTag
    m_strVersionInformation = astrVersionInformation
  End Sub

  Public ReadOnly Property EventLog() As ICS.Libraries.EventLog.IEventLog
    Get
      ' Lazy creation: CreateEventLog runs on the first read, and again on a later read if it
      ' returned Nothing.
      If m_EventLog Is Nothing Then
        m_EventLog = CreateEventLog()
      End If
      Return m_EventLog
    End Get
  End Property

  Public Function GetKeyEntryTable(ByVal aTableName As String) As CKeyEntryTable
    ' Returns Nothing when no database provider is set; otherwise the lookup is left to the
    ' provider.
    If m_DatabaseProvider Is Nothing Then
      Return Nothing
    Else
      Return m_DatabaseProvider.GetKeyEntryTable(aTableName)
    End If
  End Function

  Public ReadOnly Property Communication() As ICommunication Implements IAppEnvironment.Communication
    Get
      Return m_ComServer
    End Get
  End Property

  Public ReadOnly Property ApplicationRemoteControl() As IApplicationRemoteControl Implements IAppEnvironment.ApplicationRemoteControl
    Get
      ' Always Nothing here, and the property is not overridable, so this environment exposes no
      ' remote control object.
      Return Nothing
    End Get
  End Property

  Public ReadOnly Property CurrentAction() As TCurrentAction Implements IAppEnvironment.CurrentAction
    Get
      Return m_CurrentAction
    End Get
  End Property

  Public ReadOnly Property Language() As String Implements IAppEnvironment.Language
    Get
      Return m_strLanguage
    End Get
  End Property

  Public ReadOnly Property OperationPhase() As TOperationPhase Implements IAppEnvironment.OperationPhase
    Get
      ' Always Nothing, which is the default value of TOperationPhase.
      Return Nothing
    End Get
  End Property

  Public ReadOnly Property UserLevel() As System.Int32 Implements IAppEnvironment.UserLevel
    Get
      Return m_nUserLevel
    End Get
  End Property

  Public ReadOnly Property SystemTag() As String Implements IAppEnvironment.SystemTag
    Get
      Return m_strSystemTag
    End Get
  End Property

  Public ReadOnly Property VersionInformationName() As String Implements IAppEnvironment.VersionInformationName
    Get
      Return m_strVersionInformation
    End Get
  End Property

  ''' <summary>
  ''' Returns a string grid with a header row: row 0 holds the column names and data row r is stored
  ''' at row r + 1. For a table of 2 rows and 3 columns, the ReDim bounds (2, 2) give a 3 by 3
  ''' array. Nothing comes back when there is no provider or no such table.
  ''' </summary>
  Public Overridable Function GetRawTable(ByVal a_strTableName As String) As String(,) Implements IAppEnvironment.GetRawTable
    Dim aRawTable(,) As String

    If m_DatabaseProvider Is Nothing Then
      Return Nothing
    End If
    Dim aDatabaseTable As ICS.Libraries.VirtDatabase.CDatabaseTable = m_DatabaseProvider.GetTable(a_strTableName)
    If aDatabaseTable Is Nothing Then
      Return Nothing
    End If

    ' ReDim takes upper bounds, so passing RowCount as the first bound adds the extra header row.
    ReDim aRawTable(aDatabaseTable.RowCount, aDatabaseTable.ColCount - 1)
    Dim nCol As Integer
    For nCol = 0 To aDatabaseTable.ColCount - 1
      aRawTable(0, nCol) = aDatabaseTable.GetColName(nCol)
    Next nCol
    Dim nRow As Integer
    For nRow = 0 To aDatabaseTable.RowCount - 1
      For nCol = 0 To aDatabaseTable.ColCount - 1
        ' Each cell is fetched as a string, so the grid carries no type information.
        aRawTable(nRow + 1, nCol) = aDatabaseTable.GetItemString(nRow, nCol)
      Next nCol
    Next nRow
    Return aRawTable
  End Function

  Public Overridable Function GetDictionaryText(ByVal a_strKey As String) As String Implements IAppEnvironment.GetDictionaryText
    ' Returns Nothing without a provider; otherwise the text comes from the provider's dictionary.
    If m_DatabaseProvider Is Nothing Then
      Return Nothing
    Else
      Return m_DatabaseProvider.GetDictionaryText(a_strKey)
    End If
  End Function

  Public Overridable Function GetObjectFromToken(ByVal a_strToken As String) As Object
    ' The base implementation resolves no token; derived classes can override it.
    Return Nothing
  End Function

  Private disposedValue As Boolean = False        ' So ermitteln Sie überflüssige Aufrufe

  ' IDisposable
  Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
    ' Only drops the references held here; the communication, database provider and event log
    ' objects themselves are not disposed. A second call does nothing.
    If Not Me.disposedValue Then
      If disposing Then
        m_ComServer = Nothing
        m_DatabaseProvider = Nothing
        m_EventLog = Nothing
      End If
    End If
    ' Set even when disposing is False, so a later Dispose(True) no longer clears the references.
    Me.disposedValue = True
  End Sub

#Region " IDisposable Support "
  ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
  Public Overloads Sub Dispose() Implements IDisposable.Dispose
    ' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(ByVal disposing As Boolean) Bereinigungscode ein.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

End Class


''' <summary>
''' A new instance is null: every flag reads False until a property or flags setter first writes,
''' which creates the bitmask. The static Is helpers treat a Nothing reference as the default
''' (visible, readable, writeable; not locked, invalid, modified or non-persistent). A non-Nothing
''' instance that is still null, however, reads as not visible, readable or writeable.
''' </summary>
Public Class CArgProperties
  Implements INullableType

  ''' <summary>
  ''' Member order gives the bit index in the mask, from 0 for apVisible up to 7 for
  ''' apNonPersistent; reordering changes which bit each flag uses.
  ''' </summary>
  Private Enum eProperty
    apVisible
    apLocked
    apWriteable
    apReadable
    apIndividual
    apInvalid
    apModified
    apNonPersistent
  End Enum

  Private m_Properties As CBitmask = Nothing

  Public Sub New()

  End Sub

  ''' <summary>
  ''' The typed constructors route through the matching flags setter, so the instance is no longer
  ''' null afterwards, even when no flag is set.
  ''' </summary>
  Public Sub New(ByVal aParameterFlags As TParameterFlags)
    ParameterFlags = aParameterFlags
  End Sub

  Public Sub New(ByVal aDirectoryFlags As TDirectoryFlags)
    DirectoryFlags = aDirectoryFlags
  End Sub

  Public Sub New(ByVal aTreeItemFlags As TTreeItemFlags)
    TreeItemFlags = aTreeItemFlags
  End Sub

  Public Sub New(ByVal aSeparatorFlags As TSeparatorFlags)
    SeparatorFlags = aSeparatorFlags
  End Sub

  Private Function GetProperty(ByVal aBit As Integer) As Boolean
    ' A null instance answers False for every bit.
    If IsNull Then Return False
    Return m_Properties.IsSet(aBit)
  End Function
  Private Sub SetProperty(ByVal aBit As Integer, ByVal abValue As Boolean)
    ' Any write, including False, creates the bitmask and so leaves the null state.
    Construct()
    m_Properties.Set(aBit, abValue)
  End Sub

  Public Shared Function IsVisible(ByVal aProperties As CArgProperties) As Boolean
    ' Nothing counts as visible; only an instance whose Visible reads False is treated as hidden.
    If aProperties IsNot Nothing AndAlso aProperties.Visible = False Then Return False
    Return True
  End Function

  Public Shared Function IsLocked(ByVal aProperties As CArgProperties) As Boolean
    If aProperties IsNot Nothing AndAlso aProperties.Locked = True Then Return True
    Return False
  End Function

  Public Shared Function IsWriteable(ByVal aProperties As CArgProperties) As Boolean
    If aProperties IsNot Nothing AndAlso aProperties.Writeable = False Then Return False
    Return True
  End Function

  Public Shared Function IsReadable(ByVal aProperties As CArgProperties) As Boolean
    If aProperties IsNot Nothing AndAlso aProperties.Readable = False Then Return False
    Return True
  End Function

  Public Shared Function IsInvalid(ByVal aProperties As CArgProperties) As Boolean
    If aProperties IsNot Nothing AndAlso aProperties.Invalid = True Then Return True
    Return False
  End Function

  Public Shared Function IsModified(ByVal aProperties As CArgProperties) As Boolean
    If aProperties IsNot Nothing AndAlso aProperties.Modified = True Then Return True
    Return False
  End Function

  Public Shared Function IsNonPersistent(ByVal aProperties As CArgProperties) As Boolean
    If aProperties IsNot Nothing AndAlso aProperties.NonPersistent = True Then Return True
    Return False
  End Function

  Public Property Visible() As Boolean
    Get
      Return GetProperty(eProperty.apVisible)
    End Get
    Set(ByVal Value As Boolean)
      SetProperty(eProperty.apVisible, Value)
    End Set
  End Property

  Public Property Locked() As Boolean
    Get
      Return GetProperty(eProperty.apLocked)
    End Get
    Set(ByVal Value As Boolean)
      SetProperty(eProperty.apLocked, Value)
    End Set
  End Property

  Public Property Writeable() As Boolean
    Get
      Return GetProperty(eProperty.apWriteable)
    End Get
    Set(ByVal Value As Boolean)
      SetProperty(eProperty.apWriteable, Value)
    End Set
  End Property

  Public Property Readable() As Boolean
    Get
      Return GetProperty(eProperty.apReadable)
    End Get
    Set(ByVal Value As Boolean)
      SetProperty(eProperty.apReadable, Value)
    End Set
  End Property

  Public Property Individual() As Boolean
    Get
      Return GetProperty(eProperty.apIndividual)
    End Get
    Set(ByVal Value As Boolean)
      SetProperty(eProperty.apIndividual, Value)
    End Set
  End Property

  Public Property Invalid() As Boolean
    Get
      Return GetProperty(eProperty.apInvalid)
    End Get
    Set(ByVal Value As Boolean)
      SetProperty(eProperty.apInvalid, Value)
    End Set
  End Property

  Public Property Modified() As Boolean
    Get
      Return GetProperty(eProperty.apModified)
    End Get
    Set(ByVal Value As Boolean)
      SetProperty(eProperty.apModified, Value)
    End Set
  End Property

  Public Property NonPersistent() As Boolean
    Get
      Return GetProperty(eProperty.apNonPersistent)
    End Get
    Set(ByVal Value As Boolean)
      SetProperty(eProperty.apNonPersistent, Value)
    End Set
  End Property

  Public Property ParameterFlags() As TParameterFlags
    Get
      ' Individual is not part of the parameter flags, so it is neither read nor written here.
      Dim aFlags As TParameterFlags = Nothing

      If Visible Then aFlags = aFlags Or TParameterFlags.vParFlag_Visible
      If Locked Then aFlags = aFlags Or TParameterFlags.vParFlag_Locked
      If Readable Then aFlags = aFlags Or TParameterFlags.vParFlag_Readable
      If Writeable Then aFlags = aFlags Or TParameterFlags.vParFlag_Writeable
      If Invalid Then aFlags = aFlags Or TParameterFlags.vParFlag_Invalid
      If Modified Then aFlags = aFlags Or TParameterFlags.vParFlag_Modified
      If NonPersistent Then aFlags = aFlags Or TParameterFlags.vParFlag_NonPersistent

      Return aFlags
    End Get
    Set(ByVal Value As TParameterFlags)
      ' Value And flag yields that flag or zero, which converts to True or False. Every mapped
      ' property is written, so a bit set earlier is cleared when its flag is absent from Value,
      ' while unmapped properties such as Individual keep their value.
      Visible = Value And TParameterFlags.vParFlag_Visible
      Locked = Value And TParameterFlags.vParFlag_Locked
      Readable = Value And TParameterFlags.vParFlag_Readable
      Writeable = Value And TParameterFlags.vParFlag_Writeable
      Invalid = Value And TParameterFlags.vParFlag_Invalid
      Modified = Value And TParameterFlags.vParFlag_Modified
      NonPersistent = Value And TParameterFlags.vParFlag_NonPersistent
    End Set
  End Property

  Public Property DirectoryFlags() As TDirectoryFlags
    Get
      Dim aFlags As TDirectoryFlags = Nothing

      If Visible Then aFlags = aFlags Or TDirectoryFlags.vDirFlag_Visible
      If Locked Then aFlags = aFlags Or TDirectoryFlags.vDirFlag_Locked
      If Readable Then aFlags = aFlags Or TDirectoryFlags.vDirFlag_Readable
      If Writeable Then aFlags = aFlags Or TDirectoryFlags.vDirFlag_Writeable
      If Individual Then aFlags = aFlags Or TDirectoryFlags.vDirFlag_Individual

      Return aFlags
    End Get
    Set(ByVal Value As TDirectoryFlags)
      ' Example: vDirFlag_Visible Or vDirFlag_Individual sets Visible and Individual and clears
      ' Locked, Readable and Writeable; Invalid, Modified and NonPersistent are left as they were.
      Visible = Value And TDirectoryFlags.vDirFlag_Visible
      Locked = Value And TDirectoryFlags.vDirFlag_Locked
      Readable = Value And TDirectoryFlags.vDirFlag_Readable
      Writeable = Value And TDirectoryFlags.vDirFlag_Writeable
      Individual = Value And TDirectoryFlags.vDirFlag_Individual
    End Set
  End Property

  Public Property TreeItemFlags() As TTreeItemFlags
    Get
      Dim aFlags As TTreeItemFlags = Nothing

      If Visible Then aFlags = aFlags Or TTreeItemFlags.vTreeItemFlag_Visible
      If Locked Then aFlags = aFlags Or TTreeItemFlags.vTreeItemFlag_Locked
      If Readable Then aFlags = aFlags Or TTreeItemFlags.vTreeItemFlag_Readable
      If Writeable Then aFlags = aFlags Or TTreeItemFlags.vTreeItemFlag_Writeable

      Return aFlags
    End Get
    Set(ByVal Value As TTreeItemFlags)
      ' Tree items map only the four access bits; Individual and the state bits stay unchanged.
      Visible = Value And TTreeItemFlags.vTreeItemFlag_Visible
      Locked = Value And TTreeItemFlags.vTreeItemFlag_Locked
      Readable = Value And TTreeItemFlags.vTreeItemFlag_Readable
      Writeable = Value And TTreeItemFlags.vTreeItemFlag_Writeable
    End Set
  End Property

  Public Property SeparatorFlags() As TSeparatorFlags
    Get
      Dim aFlags As TSeparatorFlags = Nothing

      If Visible Then aFlags = aFlags Or TSeparatorFlags.vSeparatorFlag_Visible

      Return aFlags
    End Get
    Set(ByVal Value As TSeparatorFlags)
      ' Only Visible is mapped, yet writing this property still constructs the bitmask.
      Visible = Value And TSeparatorFlags.vSeparatorFlag_Visible
    End Set
  End Property

  Public ReadOnly Property IsNull() As Boolean Implements INullableType.IsNull
    Get
      ' True until the first write, and again after Destruct.
      Return m_Properties Is Nothing
    End Get
  End Property

  Private Function Construct() As Boolean Implements INullableType.Construct
    If m_Properties Is Nothing Then m_Properties = New CBitmask
  End Function

  Private Sub Destruct() Implements INullableType.Destruct
    ' Returns the instance to the null state, so every flag reads False again.
    m_Properties = Nothing
  End Sub
End Class
