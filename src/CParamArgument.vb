' Wraps a parameter as an editable argument whose edits are staged locally and written back only
' on Detach. Value, DoubleValue and TimeStamp edits go into the inherited m_Value, while flag and
' icon edits go into m_ParameterFlags and m_IconIndex. Every getter returns the staged value first
' and falls back to the parameter, so a caller sees its own pending edits. Detach pushes each
' staged change to the parameter, reporting Class for property changes and Value when the
' parameter accepts the new value, combined with the base result. Descriptors such as Edit, Unit
' and Range pass straight through to the parameter.
Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataBinding
Imports MIDETRA.DTM.Model.PrivateFunctions
Imports MIDETRA.DTM.PrivateFunctions

' ********** CParamArgument **********
Public Class CParamArgument
    Inherits CValueArgument
    ''' <summary>
    ''' Marks that no icon change is pending; IconIndex and Detach compare against it.
    ''' </summary>
    Private Const INVALIDICON As Integer = -2

    ' ---------- internal data ----------
    Protected m_Parameter As CParameter = Nothing
    Private m_ParameterFlags As New CArgProperties
    ''' <summary>
    ''' A value of -1 marks no pending data source; DataSource then reads the parameter's own
    ''' source, and Detach leaves the parameter's source untouched.
    ''' </summary>
    Private m_DataSource As MIDETRA.DTM.PrivateFunctions.TDataSource = CType(-1, TDataSource)
    Private m_IconIndex As Integer = INVALIDICON


    ' ---------- constructor/destructor ----------

    Public Sub New(ByVal aParameter As CParameter)
        m_Parameter = aParameter
    End Sub

    ' ---------- private properties ----------

    Private Function TDataSourceToParameterSource(ByVal anDataSource As TDataSource) As ParameterSource
        Select Case anDataSource
            Case TDataSource.tsfLine
                Return ParameterSource.Line
            Case TDataSource.tsfRegister
                Return ParameterSource.Register
            Case TDataSource.tsfSchedule
                Return ParameterSource.Schedule
        End Select
    End Function

    Private Function ParameterSourceToTDataSource(ByVal anParamSource As ParameterSource) As TDataSource
        Select Case anParamSource
            Case ParameterSource.Line
                Return TDataSource.tsfLine
            Case ParameterSource.Register
                Return TDataSource.tsfRegister
            Case ParameterSource.Schedule
                Return TDataSource.tsfSchedule
        End Select
    End Function

    ''' <summary>
    ''' A staged value wins over the parameter's value, so reads made after a set see the edit
    ''' before Detach writes it back.
    ''' </summary>
    Private Function GetRecentValue() As CProcessValue
        If m_Value IsNot Nothing Then
            Return m_Value
        End If
        Return m_Parameter.Value
    End Function

    ' ---------- public properties ----------

    Public Overrides Function Detach(ByVal astrClient As String) As IFunctionNotify.ftEvent
        Dim ftResult As IFunctionNotify.ftEvent = IFunctionNotify.ftEvent.none
        ' Each pending property change is applied to the parameter only when set, and marks the
        ' result as a Class change.
        If m_DataSource <> -1 Then
            m_Parameter.ParameterSource = TDataSourceToParameterSource(m_DataSource)
            ftResult = IFunctionNotify.ftEvent.Class
        End If
        If Not m_ParameterFlags.IsNull Then
            m_Parameter.ArgProperties = m_ParameterFlags
            ftResult = IFunctionNotify.ftEvent.Class
        End If
        If m_IconIndex <> INVALIDICON Then
            m_Parameter.ValueIconIndex = m_IconIndex
            ftResult = IFunctionNotify.ftEvent.Class
        End If
        ' The staged value is offered to the parameter for this client; the Value bit is added
        ' only when SetValueModified returns True, and the base Detach result is or-ed in last.
        If (m_Value IsNot Nothing) AndAlso m_Parameter.SetValueModified(astrClient, m_Value, False) Then
            ftResult = ftResult Or IFunctionNotify.ftEvent.Value
        End If
        Return ftResult Or MyBase.Detach(astrClient)
    End Function

    Public Overrides ReadOnly Property [Class]() As TArgumentClass
        Get
            ' Maps the parameter's model class text to an argument class; any text not listed
            ' gives tacUnknownType.
            Select Case m_Parameter.ModelClass
                Case "VALUE"
                    Return TArgumentClass.tacValue
                Case "STRING"
                    Return TArgumentClass.tacString
                Case "COMBOBOX"
                    Return TArgumentClass.tacComboBox
                Case "TOGGLE"
                    Return TArgumentClass.tacToggle
                Case "ACTION"
                    Return TArgumentClass.tacAction
                Case "BITLIST"
                    Return TArgumentClass.tacBitList
                Case Else
                    Return TArgumentClass.tacUnknownType
            End Select
        End Get
    End Property

    Public Overrides ReadOnly Property Edit() As String
        Get
            Return m_Parameter.Edit
        End Get
    End Property

    Public Overrides ReadOnly Property Conversion() As String
        Get
            Return m_Parameter.Conversion
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayValue() As String
        Get
            Return m_Parameter.GetClassDisplayValue
        End Get
    End Property

    Public Overrides ReadOnly Property RawDisplayList() As String()
        Get
            Return m_Parameter.RawDisplayList
        End Get
    End Property

    Public Overrides ReadOnly Property SelectedRow() As System.Collections.IDictionary
        Get
            Return m_Parameter.SelectedRow
        End Get
    End Property

    Public Overrides ReadOnly Property Comment() As String
        Get
            Return m_Parameter.Text
        End Get
    End Property

    Public Overrides ReadOnly Property CommunicationItem() As String
        Get
            Return m_Parameter.ResolveServerKey
        End Get
    End Property

    Public Overrides ReadOnly Property DataSource() As TDataSource
        Get
            If m_DataSource <> -1 Then
                Return m_DataSource
            End If
            Return ParameterSourceToTDataSource(m_Parameter.ParameterSource)
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultValue() As String
        Get
            Dim aDefaultValue As CProcessValue = m_Parameter.GetPropertyValue("Default")
            Return aDefaultValue.ToString()
        End Get
    End Property

    Public Overrides Property DoubleValue() As Double
        Get
            Dim aCurrValue As CProcessValue = GetRecentValue()

            Dim aDValue As Double = 0
            ' aDValue starts at 0 and is filled by GetConvertValue from the current value, staged
            ' or stored.
            Call aCurrValue.GetConvertValue(aDValue)

            Return aDValue
        End Get
        Set(ByVal Value As Double)
            ' The double is wrapped in the parameter's data type. A value equal to the current one
            ' leaves staging unchanged. Otherwise the new value takes the current timestamp, so
            ' changing a value does not move its time.
            Dim aNewValue As New CProcessValue(Value, m_Parameter.DataType)
            Dim aCurrValue As CProcessValue = GetRecentValue()
            If aNewValue = aCurrValue Then
                Return
            End If

            aNewValue.TimeStamp = aCurrValue.TimeStamp
            m_Value = aNewValue
        End Set
    End Property

    Public Overrides Property ErrorMessage() As String
        Get
            Return m_Parameter.ErrorText
        End Get
        Set(ByVal Value As String)
            m_Parameter.ErrorText = Value
        End Set
    End Property

    Public Overrides Function GetObjectFromToken(ByVal a_strToken As String) As Object
        ' Tokens resolve with type key "_PARAMETER"; the shared Empty instance means no value and
        ' yields Nothing, and anything else yields its text.
        Dim aValue As CProcessValue = m_Parameter.GetValueFromTypeKey(a_strToken, "_PARAMETER")
        If aValue Is CProcessValue.Empty Then
            Return Nothing
        End If
        Return aValue.ToString()
    End Function

    Public Overrides ReadOnly Property ID() As String
        Get
            Return m_Parameter.Name
        End Get
    End Property

    Public Overrides Property IconIndex() As Integer
        Get
            ' Without a pending icon the parameter's stored index is reported.
            If m_IconIndex = INVALIDICON Then
                Return m_Parameter.ValueIconIndex
            End If
            Return m_IconIndex
        End Get
        Set(ByVal Value As Integer)
            ' Only a value that differs from the parameter's stored icon becomes pending; its own
            ' value clears a pending one.
            If m_Parameter.ValueIconIndex <> Value Then
                m_IconIndex = Value
            Else
                m_IconIndex = INVALIDICON
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return m_Parameter.Label
        End Get
    End Property

    Public Overrides Property ParameterFlags() As TParameterFlags
        Get
            If Not m_ParameterFlags.IsNull Then
                Return m_ParameterFlags.ParameterFlags
            End If
            Dim aArgProperties As CArgProperties = m_Parameter.ArgProperties
            Return aArgProperties.ParameterFlags
        End Get
        Set(ByVal Value As TParameterFlags)
            ' Same staging rule as IconIndex: flags that differ from the parameter's are staged.
            ' Setting them back to the stored flags replaces a pending change with a fresh
            ' CArgProperties, the same "nothing pending" state the field starts with, which the
            ' getter and Detach test via IsNull.
            Dim aArgProperties As CArgProperties = m_Parameter.ArgProperties
            If aArgProperties.ParameterFlags <> Value Then
                m_ParameterFlags = New CArgProperties(Value)
            ElseIf Not m_ParameterFlags.IsNull Then
                m_ParameterFlags = New CArgProperties
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property Range() As String
        Get
            Return m_Parameter.Range.ToString()
        End Get
    End Property

    Public Overrides ReadOnly Property ShortName() As String
        Get
            Return m_Parameter.GetPropertyString("ShortName")
        End Get
    End Property

    Public Overrides ReadOnly Property Unit() As String
        Get
            Return m_Parameter.Unit
        End Get
    End Property

    Public Overrides Property Value() As String
        Get
            Return GetRecentValue().ToString()
        End Get
        Set(ByVal Value As String)
            ' The text is converted to the parameter's data type, with the same equality and
            ' timestamp rules as DoubleValue.
            Dim aNewValue As New CProcessValue(Value, m_Parameter.DataType)
            Dim aCurrValue As CProcessValue = GetRecentValue()
            If aNewValue = aCurrValue Then
                Return
            End If

            aNewValue.TimeStamp = aCurrValue.TimeStamp
            m_Value = aNewValue
        End Set
    End Property

    Public Overrides Property TimeStamp() As Date
        Get
            Return GetRecentValue().TimeStamp
        End Get
        Set(ByVal Value As Date)
            ' Setting the current timestamp again does nothing. Otherwise, with nothing staged,
            ' the parameter's value is first wrapped into a new m_Value, so the time can change
            ' without altering the value.
            If Value = TimeStamp Then
                Return
            End If

            If m_Value Is Nothing Then
                m_Value = New CProcessValue(m_Parameter.Value, m_Parameter.DataType)
            End If
            m_Value.TimeStamp = Value
        End Set
    End Property

End Class
