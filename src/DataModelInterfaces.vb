Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel

''' <summary>
''' What the caller of the data model shares with every parameter, group and function depend: the
''' environment, the call context and the notifiers.
''' </summary>
Public Interface IMirrorGlobalData
    ReadOnly Property Environment() As CAppEnvironment
    ReadOnly Property ParamHistory() As IProcessHistory
    ReadOnly Property CallContext() As MIDETRA.DTM.Model.PrivateFunctions.CCallContext
    ReadOnly Property FunctionNotify() As MIDETRA.DTM.Model.PrivateFunctions.IFunctionNotify
    ''' <summary>May be Nothing; a parameter value is then set directly.</summary>
    ReadOnly Property ParameterNotify() As IParameterNotify
    ReadOnly Property LabelFormatter() As ILabelFormatter
End Interface

''' <summary>Builds the label a user interface shows for a parameter.</summary>
Public Interface ILabelFormatter
    Function BuildLabel(ByVal astrLabel As String, ByVal astrShortName As String, ByVal astrTooltip As String) As String
End Interface

''' <summary>
''' Lends a parser that is ready to use (bound to the blocks and groups, sharing the caches) and
''' takes it back with Completed.
''' </summary>
Public Interface IDependParseProvider
    Function Create() As CZenvitecDependParser
    Sub Completed(ByVal aParser As CZenvitecDependParser)
End Interface

''' <summary>The source of a just-in-time depend: Create parses the relation when it is first resolved.</summary>
Public Interface IJitDependSource
    Inherits IProcessDependSource
End Interface

Public Interface IJitDependCreator
    Function CreateJitDepend(ByVal astrName As String, ByVal astrProperty As String, ByVal astrRelation As String) As CProcessJitDepend
    ReadOnly Property Dependences() As Dictionary(Of String, CProcessJitDepend)
End Interface

''' <summary>A depend computed from parameters; Parameters may be Nothing.</summary>
Public Interface IControlingDepend
    ReadOnly Property Parameters() As CParameter()
End Interface

Public Interface IParamRangeDepend
    ReadOnly Property Range() As CProcessRange
    ReadOnly Property Name() As String
    Function SelfClone(ByVal aProvider As ICloneProvider) As IParamRangeDepend
End Interface

''' <summary>The semantic of a parameter; Domains and DomainValues are paired by index and never Nothing.</summary>
Public Interface IParamSemanticDesc
    ReadOnly Property Type() As String
    ReadOnly Property Kind() As String
    ReadOnly Property Domains() As String()
    ReadOnly Property DomainValues() As String()
End Interface

''' <summary>What a group item (parameter or separator) shows; Name comes from IProcessObject.</summary>
Public Interface IGroupItemProperties
    Inherits IProcessObject
    ReadOnly Property Label() As String
    Property ArgProperties() As CArgProperties
    Function GetValueFromTypeKey(ByVal astrKey As String, ByVal astrType As String) As CProcessValue
    ReadOnly Property IsVisible() As Boolean
    ReadOnly Property IsLocked() As Boolean
    ReadOnly Property IsReadable() As Boolean
    ReadOnly Property IsWriteable() As Boolean
End Interface

''' <summary>The view a group gives its items: their parameter, separator and properties by item key.</summary>
Public Interface IGroupItemAccessor
    Function GetValueFromTypeKey(ByVal astrKey As String, ByVal astrType As String) As CProcessValue
    Function GetParameter(ByVal astrKey As String) As CParameter
    Function GetSeparator(ByVal astrKey As String) As CSeparator
    Function GetViewProperties(ByVal astrKey As String) As IGroupItemProperties
    Function GetPropertyString(ByVal astrKey As String, ByVal astrPropName As String) As String
    ReadOnly Property UserLevel() As Integer
    ReadOnly Property ParamHistory() As IProcessHistory
    ReadOnly Property Environment() As MIDETRA.DTM.PrivateFunctions.IAppEnvironment
    Function Clone(ByVal aProvider As ICloneProvider) As IGroupItemAccessor
End Interface
