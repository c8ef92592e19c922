Imports System.Reflection
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.PrivateFunctions

Namespace Global.MIDETRA.DTM.Model.PrivateFunctions

    ''' <summary>
    ''' One device function in a private-functions module (a .NET assembly in the application path).
    ''' <para>Calling convention. A private function is a public shared method of any public class of
    ''' the module, named as the function table's name column:</para>
    ''' <code>Public Shared Function Name(ByVal aArgs() As IFunctionArgumentEx, ByVal aEnvironment As IAppEnvironment) As T</code>
    ''' <para>aArgs holds the attached arguments in order: implicit ones first (for a conversion the
    ''' direction flag, True = raw to display, then the value), then those of the reference
    ''' "=Id(a, b)", nested function arguments flattened. It is an empty array, never Nothing, when
    ''' there are none; the function checks the count itself. Values the function sets on an
    ''' argument are written back when the arguments are detached after the call. aEnvironment has
    ''' CurrentAction set for the action (ConvertAction). T gives ReturnType (Type.GetTypeCode):
    ''' Boolean for actions (PreRead, PostWrite ...), validation and online diagnosis, String for
    ''' conversions and device diagnosis, Object (e.g. an IExternGUIControl) for external controls.
    ''' A result of Nothing or an exception gives CProcessValue.Empty.</para>
    ''' <para>PrivFuncDelegate has the same parameters with a Boolean result, so a Boolean private
    ''' function or any update routine (e.g. IExternGUIControl.UpdateData) can be run by Update.</para>
    ''' </summary>
    Public Class CPrivateFunction

        Public Delegate Function PrivFuncDelegate(ByVal aArgs() As IFunctionArgumentEx, ByVal aEnvironment As IAppEnvironment) As Boolean

        Private m_EventLog As IEventLog = Nothing
        Private m_Method As MethodInfo = Nothing
        Private m_strModule As String = String.Empty
        Private m_strName As String = String.Empty
        Private m_ReturnType As TypeCode = TypeCode.Empty

        Public Sub New()
        End Sub

        Public Sub New(ByVal aEventLog As IEventLog)
            m_EventLog = aEventLog
        End Sub

        ''' <summary>
        ''' Loads astrFuncId from the module astrModule in astrAppPath. Returns -1 when the module
        ''' cannot be loaded, -2 when it has no such function, 0 when the function exists but does
        ''' not return aReturnType (Empty accepts any), 1 when it fits.
        ''' </summary>
        Public Function Create(ByVal astrModule As String, ByVal astrFuncId As String, ByVal astrAppPath As String, ByVal aReturnType As TypeCode) As Integer
            m_Method = Nothing
            Dim strFile As String = astrModule
            If Not String.IsNullOrEmpty(astrAppPath) Then strFile = IO.Path.Combine(astrAppPath, astrModule)
            If Not IO.File.Exists(strFile) Then Return -1

            Dim aSignature() As Type = {GetType(IFunctionArgumentEx()), GetType(IAppEnvironment)}
            Try
                For Each aType As Type In Assembly.LoadFrom(strFile).GetExportedTypes()
                    Dim aMethod As MethodInfo = aType.GetMethod(astrFuncId, BindingFlags.Public Or BindingFlags.Static, Nothing, aSignature, Nothing)
                    If aMethod IsNot Nothing AndAlso aMethod.ReturnType IsNot GetType(Void) Then
                        m_Method = aMethod
                        Exit For
                    End If
                Next
            Catch ex As Exception When TypeOf ex Is BadImageFormatException OrElse TypeOf ex Is IO.FileLoadException
                CTraceLog.TraceErrorCC(m_EventLog, "private function module {0} cannot be loaded: {1}", strFile, ex.Message)
                Return -1
            End Try
            If m_Method Is Nothing Then Return -2

            m_strModule = astrModule
            m_strName = astrFuncId
            m_ReturnType = Type.GetTypeCode(m_Method.ReturnType)
            If aReturnType <> TypeCode.Empty AndAlso aReturnType <> m_ReturnType Then Return 0
            Return 1
        End Function

        Public ReadOnly Property Exists() As Boolean
            Get
                Return m_Method IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property ReturnType() As TypeCode
            Get
                Return m_ReturnType
            End Get
        End Property

        Public ReadOnly Property ModuleName() As String
            Get
                Return m_strModule
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return m_strName
            End Get
        End Property

        ''' <summary>
        ''' Calls the function. Empty when it does not exist, aArgs is Nothing (an argument could
        ''' not be attached), its return type is not in aReturnTypes (Nothing accepts any), it
        ''' throws or returns Nothing.
        ''' </summary>
        Public Function Execute(ByVal aArgs() As IFunctionArgumentEx, ByVal aEnvironment As IAppEnvironment, ByVal aReturnTypes() As TypeCode) As CProcessValue
            If m_Method Is Nothing OrElse aArgs Is Nothing Then Return CProcessValue.Empty
            If aReturnTypes IsNot Nothing AndAlso Array.IndexOf(aReturnTypes, m_ReturnType) = -1 Then Return CProcessValue.Empty

            Dim aResult As Object
            Try
                aResult = m_Method.Invoke(Nothing, New Object() {aArgs, aEnvironment})
            Catch ex As TargetInvocationException
                CTraceLog.TraceErrorCC(m_EventLog, "private function {0} failed: {1}", m_strName, ex.InnerException.Message)
                Return CProcessValue.Empty
            End Try
            If aResult Is Nothing Then Return CProcessValue.Empty
            Return New CProcessValue(aResult, m_ReturnType)
        End Function

        ''' <summary>
        ''' Runs apFunction on attached arguments; False when there is no function or the arguments
        ''' could not be attached.
        ''' </summary>
        Public Shared Function Update(ByVal apFunction As PrivFuncDelegate, ByVal aArgs() As IFunctionArgumentEx, ByVal aEnvironment As IAppEnvironment) As Boolean
            If apFunction Is Nothing OrElse aArgs Is Nothing Then Return False
            Return apFunction(aArgs, aEnvironment)
        End Function

        Public Overrides Function ToString() As String
            Return m_strName
        End Function

    End Class

End Namespace
