''' <summary>
''' The keys of the parser's creator tables (CZenvitecDependParser, Shared Sub New) that no class
''' declares. Basic table (prefixes): CONSTVALUE, JITDEPEND, LANGUAGEREF, SELECT_PARAMS. Property
''' table ("&amp;id.property", exact): PARAMVALUE, PARAMCLASS, PARAMLISTCLASS, COMMPARAM. Class table
''' (parameter class, exact): CVALUE, CSTRING, CLIST. Variant table (list class, exact): CPARAMLIST,
''' BITLIST. CLASSREF replaces "&amp;D_PARAMETERS".
''' </summary>
Friend Module CDependParserConstants

    ''' <summary>A quoted constant, e.g. "250" (CreateConstant trims the quotes).</summary>
    Friend Const CONSTVALUE As String = """"
    ''' <summary>A relation parsed only when first resolved; shares no prefix with the others.</summary>
    Friend Const JITDEPEND As String = "$JIT:"
    ''' <summary>A text reference "{KEY}" of the language table.</summary>
    Friend Const LANGUAGEREF As String = CZenvitecLanguageTable.TEXTREF_BEGIN
    Friend Const SELECT_PARAMS As String = CSelectParamsDepend.WHERECLAUSE

    ''' <summary>"&amp;id" without a property: the parameter's value.</summary>
    Friend Const PARAMVALUE As String = ""
    Friend Const PARAMCLASS As String = "PARAMCLASS"
    Friend Const PARAMLISTCLASS As String = "PARAMLISTCLASS"
    Friend Const COMMPARAM As String = "COMMPARAM"

    Friend Const CVALUE As String = CZenvitecTable.CVALUE
    Friend Const CSTRING As String = CZenvitecTable.CSTRING
    ''' <summary>
    ''' The list class. ParseListClass looks the class name up in the Variant table again, so it
    ''' equals CPARAMLIST.
    ''' </summary>
    Friend Const CLIST As String = "COMBOBOX"
    Friend Const CPARAMLIST As String = CLIST
    Friend Const BITLIST As String = "BITLIST"

    ''' <summary>"&amp;D_PARAMETERS": the parameters of the current block that have a class.</summary>
    Friend Const CLASSREF As String = SELECT_PARAMS & " Class=.+"

End Module
