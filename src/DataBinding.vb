' How a parameter is bound to the view and where its value came from.
Namespace Global.MIDETRA.DTM.Model.DataBinding

    ''' <summary>
    ''' Where the current value of a parameter comes from.
    ''' </summary>
    Public Enum ParameterSource
        _undefined = 0
        Device
        Line
        Register
        Schedule
    End Enum

    ''' <summary>
    ''' How a parameter is edited in the view; 0 means no style.
    ''' </summary>
    Public Enum ParameterStyle
        StringParam = 1
        ListParam
        BitListParam
        ControlParam
    End Enum

End Namespace
