' Describes the language dictionary tables for CLanguageDesc. It keeps one or two table file base
' names, a default language id and a current three-letter language id, and combines them into
' per-language table ids of the form file_language. Open sets the current language and Close
' clears it, so GetTableId gives a full id only between those calls. The shared helpers convert
' between Windows LCIDs and three-letter ISO names, and list the language files that exist beside
' a data model file.
Imports System.Globalization
Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog

Public Class CDictionaryDesc
    Inherits CLanguageDesc


  Private Const LANGUAGE_SEPARATOR As String = "_"
  Private Const DEFAULTLANGUAGE As String = "deu"

  Dim m_strDefaulLanguageId As String = DEFAULTLANGUAGE
  ''' <summary>
  ''' Holds the current language. It is empty until Open and again after Close; while empty,
  ''' GetTableId returns ids that end in the bare separator.
  ''' </summary>
  Dim m_strLanguageId As String = String.Empty
  Dim m_Database As CZenvitecDatabase = Nothing
  Dim m_strTableFiles As String()

  Public Sub New(ByVal astrDeviceFile As String, ByVal astrAppFile As String, ByVal anLCID As Integer)
    MyBase.New()
    ' Index 0 is the device file and index 1 the application file, and GetTableId uses these
    ' positions.
    m_strTableFiles = New String() {astrDeviceFile, astrAppFile}
    m_strDefaulLanguageId = LCIDToThreeLetterISO(anLCID)
  End Sub

    Public Sub New(ByVal astrLangFile As String, ByVal astrLanguageId As String)
        MyBase.New()
        m_strTableFiles = New String() {astrLangFile}
        m_strDefaulLanguageId = astrLanguageId
    End Sub


  Public Sub New(ByVal aOther As CDictionaryDesc)
    MyBase.New()
    ' Only the file list and the default language are copied, so the copy starts closed, with no
    ' current language and no Database.
    m_strTableFiles = DirectCast(aOther.m_strTableFiles.Clone(), String())
    m_strDefaulLanguageId = aOther.m_strDefaulLanguageId
  End Sub

    Public Shared Function LCIDToThreeLetterISO(ByVal anLCID As Integer) As String
        ' A negative LCID skips the CultureInfo lookup. Any exception from the CultureInfo
        ' constructor is traced as a warning, and both cases return the default.
        If anLCID < 0 Then
            Return DEFAULTLANGUAGE
        End If
        Dim strISO As String
        Try
            Dim ci As New System.Globalization.CultureInfo(anLCID)
            strISO = ci.ThreeLetterISOLanguageName
        Catch ex As Exception
            Dim strError As String = String.Format("ThreeLetterISO for LCID {0} not found, using '{1}' instead", _
                                  anLCID, DEFAULTLANGUAGE)
            CTraceLog.TraceWarning(strError)
            strISO = DEFAULTLANGUAGE
        End Try
        Return strISO
    End Function

    Public Shared Function ThreeLetterISOToLCID(ByVal aThreeLetterISO As String) As Integer
        ' This static local means the ISO-to-LCID map is built on the first call and reused by
        ' every later call.
        Static tLCDs As System.Collections.Hashtable = Nothing
        Dim nLCID As Integer = CultureInfo.InvariantCulture.LCID
        aThreeLetterISO = aThreeLetterISO.ToLower(CultureInfo.InvariantCulture)
        If tLCDs Is Nothing Then
            tLCDs = New Hashtable
            ' Create a list of ThreeLetterISO names
            Dim aCultures As CultureInfo() = CultureInfo.GetCultures(System.Globalization.CultureTypes.NeutralCultures)
            For i As Integer = 0 To aCultures.Length - 1
                ' Keeps the low 10 bits and adds &H800 when the result is 4, or &H400 otherwise;
                ' for example, &H7 becomes &H407. A later culture with the same ISO name
                ' overwrites an earlier one.
                Dim nLCD As Integer = aCultures(i).LCID And &H3FF
                If nLCD = 4 Then
                    nLCD = nLCD Or &H800
                Else
                    nLCD = nLCD Or &H400
                End If
                tLCDs(aCultures(i).ThreeLetterISOLanguageName) = nLCD
            Next
        End If
        If tLCDs.ContainsKey(aThreeLetterISO) Then
            nLCID = CInt(tLCDs(aThreeLetterISO))
        Else
            ' An unknown name falls back to the default language's LCID, or to the invariant
            ' culture's LCID if that is missing too, and a warning is traced either way.
            If tLCDs.ContainsKey(DEFAULTLANGUAGE) Then
                nLCID = CInt(tLCDs(DEFAULTLANGUAGE))
            End If

            Dim strError As String = String.Format("LCID for ThreeLetterISO '{0}' not found, using {1} instead", _
                                  aThreeLetterISO, nLCID)
            CTraceLog.TraceWarning(strError)
        End If
        Return nLCID
    End Function


  Public Shared Function GetAvailableLanguages(ByVal aFullDataModelPath As String) As String()
    Dim strBaseDir As String = IO.Path.GetDirectoryName(aFullDataModelPath) ' path of aFullDataModelPath without filename at the end
    ' For Models\Plant.dat this searches Models for Plant_???.xml.
    Dim strBaseFile As String = IO.Path.GetFileNameWithoutExtension(aFullDataModelPath) & "_???" ' filename of aFullDataModelPath without extension, followed by the language pattern
    Dim straFiles As String() = IO.Directory.GetFiles(strBaseDir, strBaseFile & ".xml")
    strBaseFile = strBaseFile.ToLower(System.Globalization.CultureInfo.InvariantCulture)
    Dim arList As New ArrayList
    Dim i As Integer
    For i = 0 To straFiles.Length - 1
      Dim strCurrentFilename As String = IO.Path.GetFileNameWithoutExtension(straFiles(i)).ToLower(System.Globalization.CultureInfo.InvariantCulture)
      ' Directory.GetFiles also lets ? match no character, so Like rechecks for exactly three;
      ' both sides are lowercase, so case is ignored. Plant_eng.xml yields eng, while Plant_en.xml
      ' is dropped.
      If strCurrentFilename Like strBaseFile Then
        ' extract langId from filename
        strCurrentFilename = strCurrentFilename.Substring(strCurrentFilename.Length - 3, 3)
        arList.Add(strCurrentFilename)
      End If
    Next i
    Return CType(arList.ToArray(GetType(String)), String())
  End Function

  Public Property Database() As CZenvitecDatabase
    Get
      Return m_Database
    End Get
    Set(ByVal aDatabase As CZenvitecDatabase)
      m_Database = aDatabase
    End Set
  End Property

#Region " CLanguageDesc methods "

  Public Overrides Sub Close()
    m_strLanguageId = String.Empty
  End Sub

  Public Overrides Function Open(ByVal astrLanguageId As String) As Boolean
    m_strLanguageId = astrLanguageId
    ' Succeeds for any non-empty id without checking that matching files exist, and an empty id
    ' clears the current language and returns False.
    Return (astrLanguageId <> String.Empty)
  End Function

  Public Overrides ReadOnly Property DefaultLanguageId() As String
    Get
      Return m_strDefaulLanguageId
    End Get
  End Property

  Public Overrides ReadOnly Property LanguageId() As String
    Get
      Return m_strLanguageId
    End Get
  End Property

  Public Overrides ReadOnly Property TableCount() As Integer
    Get
      Return m_strTableFiles.Length
    End Get
  End Property

  ''' <summary>
  ''' With files {dev, app} opened as eng, index 0 gives dev_eng and index 1 gives app_eng, while an
  ''' index at or past the count gives an empty string.
  ''' </summary>
  Public Overrides Function GetTableId(ByVal anIndex As Integer) As String
    If anIndex >= m_strTableFiles.Length Then
      Return String.Empty
    End If
    Return m_strTableFiles(anIndex) & LANGUAGE_SEPARATOR & m_strLanguageId
  End Function

  ''' <summary>Returns the localized table name, currently a constant string.</summary>
  Public Overrides Function GetTableName(ByVal anIndex As Integer) As String
    If anIndex >= m_strTableFiles.Length Then
      Return String.Empty
    End If
    Return "_LANGUAGE"
  End Function

#End Region

End Class
