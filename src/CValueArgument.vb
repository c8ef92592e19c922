Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.PrivateFunctions
Imports MIDETRA.DTM.PrivateFunctions

' ********** CValueArgument **********
Public Class CValueArgument
    Implements IFunctionArgumentEx

    ' ---------- internal data ----------
    Protected m_nUserLevel As Integer = 0
    ''' <summary>
    ''' Base argument that wraps an optional value; most members return a neutral default and ignore
    ''' writes until a subclass overrides them. Nothing means no value.
    ''' </summary>
    Protected m_Value As CProcessValue = Nothing


    ' ---------- constructor/destructor ----------

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Stores the given value as is. Passing Nothing is allowed and makes DoubleValue, IntValue,
    ''' Value and TimeStamp fall back to 0, an empty string and Date.MinValue. The parameterless
    ''' constructor is protected, so only subclasses can start with no value at all.
    ''' </summary>
    Public Sub New(ByVal aValue As CProcessValue)
        m_Value = aValue
    End Sub

    ' --------- public methods ----------

    Public Overridable Sub Attach(ByVal anUserLevel As Integer) Implements IFunctionArgumentEx.Attach
        ' Attach only records the user level.
        m_nUserLevel = anUserLevel
    End Sub

    ''' <summary>
    ''' An empty body returns 0, meaning no events, so subclasses can safely OR this into their
    ''' results.
    ''' </summary>
    Public Overridable Function Detach(ByVal astrClient As String) As IFunctionNotify.ftEvent Implements IFunctionArgumentEx.Detach
    End Function

    ''' <summary>
    ''' Reports tacUndefined here, so a subclass that stands for a concrete kind of argument has to
    ''' override this.
    ''' </summary>
    Public Overridable ReadOnly Property [Class]() As TArgumentClass Implements IFunctionArgument.Class
        Get
            Return TArgumentClass.tacUndefined
        End Get
    End Property

    ''' <summary>
    ''' Edit and the other text properties of the base return String.Empty rather than Nothing, so
    ''' callers can use the result without a null check.
    ''' </summary>
    Public Overridable ReadOnly Property Edit() As String Implements IFunctionArgument.Edit
        Get
            Return String.Empty
        End Get
    End Property

    Public Overridable ReadOnly Property Conversion() As String Implements IFunctionArgument.Conversion
        Get
            Return String.Empty
        End Get
    End Property

    Public Overridable ReadOnly Property DisplayValue() As String Implements IFunctionArgument.DisplayValue
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Unlike the text properties, this returns Nothing rather than an empty array, so a caller
    ''' must check for Nothing before iterating or reading Length.
    ''' </summary>
    Public Overridable ReadOnly Property RawDisplayList() As String() Implements IFunctionArgument.RawDisplayList
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' This is also Nothing, not an empty dictionary, so callers must test it before indexing.
    ''' </summary>
    Public Overridable ReadOnly Property SelectedRow() As System.Collections.IDictionary Implements IFunctionArgument.SelectedRow
        Get
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property HelpID() As String Implements IFunctionArgument.HelpID
        Get
            Return String.Empty
        End Get
    End Property

    Public Overridable ReadOnly Property Comment() As String Implements IFunctionArgument.Comment
        Get
            Return String.Empty
        End Get
    End Property

    Public Overridable ReadOnly Property CommunicationItem() As String Implements IFunctionArgument.CommunicationItem
        Get
            Return String.Empty
        End Get
    End Property

    Public Overridable ReadOnly Property DataSource() As TDataSource Implements IFunctionArgument.DataSource
        Get
            ' CType(0, ...) yields the enum's zero value whether or not the enum declares a member
            ' for it. The same pattern is used for every flags property below.
            Return CType(0, TDataSource)
        End Get
    End Property

    Public Overridable ReadOnly Property DefaultValue() As String Implements IFunctionArgument.DefaultValue
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Reads always give 0 and writes are dropped, so a value set here cannot be read back from the
    ''' base class.
    ''' </summary>
    Public Overridable Property DirectoryFlags() As TDirectoryFlags Implements IFunctionArgument.DirectoryFlags
        Get
            Return CType(0, TDirectoryFlags)
        End Get
        Set(ByVal Value As TDirectoryFlags)
        End Set
    End Property

    ''' <summary>
    ''' The setter is empty, so assigning DoubleValue or IntValue on the base changes nothing. Only
    ''' the getter reads the wrapped value.
    ''' </summary>
    Public Overridable Property DoubleValue() As Double Implements IFunctionArgument.DoubleValue
        Get
            ' No value reads as 0.
            If m_Value Is Nothing Then
                Return 0
            End If
            ' Because the variable starts at 0, the getter still returns 0 if GetConvertValue
            ' leaves it untouched.
            Dim aDValue As Double = 0
            Call m_Value.GetConvertValue(aDValue)
            Return aDValue
        End Get
        Set(ByVal Value As Double)
        End Set
    End Property

    Public Overridable Property ErrorMessage() As String Implements IFunctionArgumentEx.ErrorMessage
        Get
            Return String.Empty
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing for every token, including an empty one. Subclasses that resolve tokens
    ''' override this.
    ''' </summary>
    Public Overridable Function GetObjectFromToken(ByVal a_strToken As String) As Object Implements IFunctionArgumentEx.GetObjectFromToken
        Return Nothing
    End Function

    Public Overridable ReadOnly Property ID() As String Implements IFunctionArgument.ID
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' IconIndex reads 0 and ignores writes, like the other settable properties apart from
    ''' TimeStamp.
    ''' </summary>
    Public Overridable Property IconIndex() As Integer Implements IFunctionArgument.IconIndex
        Get
            Return 0
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property

    Public Overridable Property IntValue() As Integer Implements IFunctionArgument.IntValue
        Get
            ' Clamps to the Integer range: NaN and infinities give 0, 3e9 gives 2147483647, and
            ' -3e9 gives -2147483648.
            Dim aDoubleValue As Double = DoubleValue()
            ' These checks must come before the conversion, because CInt raises an
            ' OverflowException for NaN, infinities and values outside the Integer range. NaN
            ' needs its own test because every comparison with NaN is False, so it would otherwise
            ' slip past both range checks.
            If Double.IsNaN(aDoubleValue) OrElse Double.IsInfinity(aDoubleValue) Then
                Return 0
            End If
            If aDoubleValue > Integer.MaxValue Then
                Return Integer.MaxValue
            End If
            If aDoubleValue < Integer.MinValue Then
                Return Integer.MinValue
            End If
            ' CInt rounds half to even, so 2.5 gives 2 and 3.5 gives 4.
            Return CInt(DoubleValue)
        End Get
        Set(ByVal Value As Integer)
            ' Goes through DoubleValue, so here the write is discarded and only a subclass setter
            ' stores it.
            DoubleValue = CDbl(Value)
        End Set
    End Property

    Public Overridable ReadOnly Property Name() As String Implements IFunctionArgument.Name
        Get
            Return String.Empty
        End Get
    End Property

    Public Overridable Property ParameterFlags() As TParameterFlags Implements IFunctionArgument.ParameterFlags
        Get
            Return CType(0, TParameterFlags)
        End Get
        Set(ByVal Value As TParameterFlags)
        End Set
    End Property

    Public Overridable ReadOnly Property Range() As String Implements IFunctionArgument.Range
        Get
            Return String.Empty
        End Get
    End Property

    Public Overridable Property SeparatorFlags() As TSeparatorFlags Implements IFunctionArgument.SeparatorFlags
        Get
            Return CType(0, TSeparatorFlags)
        End Get
        Set(ByVal Value As TSeparatorFlags)
        End Set
    End Property

    Public Overridable ReadOnly Property ShortName() As String Implements IFunctionArgument.ShortName
        Get
            Return String.Empty
        End Get
    End Property

    Public Overridable Property TreeItemFlags() As TTreeItemFlags Implements IFunctionArgument.TreeItemFlags
        Get
            Return CType(0, TTreeItemFlags)
        End Get
        Set(ByVal Value As TTreeItemFlags)
        End Set
    End Property

    Public Overridable ReadOnly Property Unit() As String Implements IFunctionArgument.Unit
        Get
            Return String.Empty
        End Get
    End Property

    Public Overridable Property Value() As String Implements IFunctionArgument.Value
        Get
            ' With a value present, the text is whatever the wrapped value's ToString produces.
            ' The setter is empty, so the text cannot be changed through this property.
            If m_Value Is Nothing Then
                Return String.Empty
            End If
            Return m_Value.ToString()
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    Public Overridable Property TimeStamp() As Date Implements IFunctionArgument.TimeStamp
        Get
            ' TimeStamp reads from and writes to the wrapped value itself, which makes its setter
            ' the only property setter in this class that stores anything.
            If m_Value IsNot Nothing Then
                Return m_Value.TimeStamp
            End If
            ' Nothing as a Date is Date.MinValue.
            Return Nothing
        End Get
        Set(ByVal value As Date)
            ' Without a value, the new timestamp is discarded.
            If m_Value IsNot Nothing Then
                ' CProcessValue is a reference type here, so this write changes the object passed
                ' to the constructor and is seen by every holder of that reference.
                m_Value.TimeStamp = value
            End If
        End Set
    End Property

End Class
