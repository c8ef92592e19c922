' Holds the semantic description of a parameter: its type and kind strings plus a table of domain
' names paired by index with domain values. Init copies these from an IParamSemanticDesc and drops
' every pair whose value is empty; the Domains and default DomainValue properties then read the
' result. SemanticTypeToTypeCode is a standalone mapping from the SemanticType enumeration to a
' .NET TypeCode and does not touch instance state.
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.PrivateFunctions


Public Class CParameterSemantic
  Public Enum SemanticKind
    alarm
    analogInput
    analogOutput
    computation
    contained
    correction
    device
    diagnostic
    digitalInput
    digitalOutput
    discrete
    discreteInput
    discreteOutput
    dynamic
    frequency
    frequencyInput
    frequencyOutput
    hart
    [input]
    [local]
    localDisplay
    operate
    [output]
    sensorCorrection
    service
    tune
    others
  End Enum

  Public Enum SemanticType
    [byte]
    [float]
    [double]
    [int]
    unsigned
    enumerator
    bitEnumerator
    index
    ascii
    packedAscii
    password
    bitString
    hexString
    [date]
    time
    dateAndTime
    duration
    binary
    structured
    dtmSpecific
  End Enum

  '******************************************************************************************************************
  '* Member
  '******************************************************************************************************************
  Private m_strType As String = String.Empty
  Private m_strKind As String = String.Empty
  ''' <summary>
  ''' Parallel arrays: m_strDomains(i) names the domain whose value is m_strDomainValues(i). Both
  ''' stay Nothing until Init succeeds.
  ''' </summary>
  Private m_strDomains() As String = Nothing
  Private m_strDomainValues() As String = Nothing

  '******************************************************************************************************************
  '* Constructors
  '******************************************************************************************************************
  Public Sub New()
  End Sub

  '******************************************************************************************************************
  '* Functions
  '******************************************************************************************************************
  Public Function Init(ByVal aParamSemanticDesc As IParamSemanticDesc) As Boolean
    Dim nI As Integer

    ' Returns False and leaves the previous state untouched when no description is given;
    ' otherwise it always returns True.
    If aParamSemanticDesc Is Nothing Then Return False

    m_strType = aParamSemanticDesc.Type
    m_strKind = aParamSemanticDesc.Kind
    Dim astrDomains() As String = aParamSemanticDesc.Domains
    Dim astrDomainValues() As String = aParamSemanticDesc.DomainValues
    'Set references without copying.
    'VDM Interface doesn't contain empty strings
    Dim nCnt As Integer = 0
    ' The first pass counts non-empty values. If none is empty, the source arrays are stored as
    ' they are, shared rather than copied.
    For nI = 0 To astrDomainValues.Length - 1
      If astrDomainValues(nI).Length > 0 Then nCnt += 1
    Next nI

    If nCnt = astrDomainValues.Length Then
      m_strDomains = astrDomains
      m_strDomainValues = astrDomainValues
    Else
      'Not all entries are correct.
      ReDim m_strDomains(nCnt - 1)
      ReDim m_strDomainValues(nCnt - 1)
      nCnt = 0
      For nI = 0 To astrDomainValues.Length - 1
        If astrDomainValues(nI).Length > 0 Then
          m_strDomains(nCnt) = astrDomains(nI)
          m_strDomainValues(nCnt) = astrDomainValues(nI)
          nCnt += 1
          ' Stops once the compacted arrays are full and skips the rest of the source.
          If nCnt = m_strDomains.Length Then Exit For
        End If
      Next nI
    End If

    Return True
  End Function

  ''' <summary>
  ''' Groups the enumeration into numeric, string, date/time and opaque Object codes. Every
  ''' SemanticType member has a case, so Empty comes back only for integer values outside the
  ''' enumeration.
  ''' </summary>
  Public Shared Function SemanticTypeToTypeCode(ByVal aSemType As SemanticType) As System.TypeCode
    Select Case aSemType
      Case SemanticType.byte : Return System.TypeCode.Byte
      Case SemanticType.float : Return System.TypeCode.Single
      Case SemanticType.double : Return System.TypeCode.Double
        'the following semantic types are not covered yet,
        'however it may be useful to assign them a System.TypeCode
      Case SemanticType.unsigned : Return System.TypeCode.UInt32
      Case SemanticType.int : Return System.TypeCode.Int32

      Case SemanticType.enumerator : Return System.TypeCode.Int32
      Case SemanticType.bitEnumerator : Return System.TypeCode.Int64
      Case SemanticType.index : Return System.TypeCode.Int32

      Case SemanticType.ascii, SemanticType.packedAscii, SemanticType.password : Return System.TypeCode.String
      Case SemanticType.bitString : Return System.TypeCode.String
      Case SemanticType.hexString : Return System.TypeCode.String

      Case SemanticType.date, SemanticType.time, SemanticType.dateAndTime : Return System.TypeCode.DateTime

      ' Duration is mapped to DateTime like the date kinds, not to a numeric type.
      Case SemanticType.duration : Return System.TypeCode.DateTime 'VT_DATE

      Case SemanticType.binary : Return System.TypeCode.Object ' JUST ONE WAY TO REPRESENT a binary object
      Case SemanticType.structured : Return System.TypeCode.Object
      Case SemanticType.dtmSpecific : Return System.TypeCode.Object
      Case Else : Return System.TypeCode.Empty
    End Select
  End Function

  '******************************************************************************************************************
  '* Properties
  '******************************************************************************************************************
  Public ReadOnly Property Type() As String
    Get
      Return m_strType
    End Get
  End Property

  Public ReadOnly Property Kind() As String
    Get
      Return m_strKind
    End Get
  End Property

  Public ReadOnly Property Domains() As String()
    Get
      ' Before Init an empty array is returned instead of Nothing. Afterwards the stored array
      ' itself is handed out, so changes made by callers affect this object.
      If m_strDomains Is Nothing Then Return New String() {}
      Return m_strDomains
    End Get
  End Property

  ''' <summary>
  ''' Default property: finds the domain by exact, case-sensitive string equality and returns its
  ''' paired value, or String.Empty when there are no domains or no match. For example, after the
  ''' Init example above, semantic("Z") gives "c" and semantic("Y") gives String.Empty.
  ''' </summary>
  Default Public ReadOnly Property DomainValue(ByVal astrDomain As String) As String
    Get
      If m_strDomains Is Nothing Then Return String.Empty
      Dim nPos As Integer = Array.IndexOf(Of String)(m_strDomains, astrDomain)
      If nPos = -1 OrElse nPos >= m_strDomainValues.Length Then Return String.Empty
      Return m_strDomainValues(nPos)
    End Get
  End Property

End Class
