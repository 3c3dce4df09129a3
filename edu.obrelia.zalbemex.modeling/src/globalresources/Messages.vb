Namespace globalresources
''' <summary>
''' Format strings of the program's messages; the placeholders are filled by String.Format.
''' </summary>
Public Class Messages
    ''' <summary>
    ''' {0} is filled with the parameter's name.
    ''' </summary>
    Public Const TRACE_PARAM_CREATED As String = "Parameter '{0}' created."
    ''' <summary>
    ''' {0} is filled with the model's name; the DONE message below takes the same argument.
    ''' </summary>
    Public Const TRACE_MODEL_CALCULATION_STARTED As String = "Calculation of {0} started."
    Public Const TRACE_MODEL_CALCULATION_DONE As String = "Calculation of {0} done."
    Public Const ERR_MODEL_INVALID As String = "Error: the inputs of {0} are not valid."
    ''' <summary>
    ''' The trailing space separates this text from any detail appended after it.
    ''' </summary>
    Public Const ERR_FAILED_TO_COLLECT_DATA As String = "Error: failed to collect the simulation data. "
    Public Const ERR_FAILED_TO_CREATE_CORROSIONCASE As String = "Error: failed to create the corrosion case."
    ''' <summary>
    ''' It starts with a space and has no "Error:" prefix, so it reads as the continuation of a
    ''' preceding message.
    ''' </summary>
    Public Const ERR_CHANGE_FLOW_TYPE As String = " Failed to change the flow type to {0}."
    ''' <summary>
    ''' {0} is the section and {1} the interval as text.
    ''' </summary>
    Public Const ERR_INVALID_CALCULATION_INTERVAL As String = "Error: the calculation interval of section {0} ({1}) is not valid."
    Public Const ERR_WATER_CHEMISTRY_CAL As String = "Error in the water chemistry calculation."
    ''' <summary>
    ''' The trailing space separates this text from any detail appended after it.
    ''' </summary>
    Public Const ERR_TLC_WATER_CHEMISTRY_CAL As String = "Error in the top-of-line water chemistry calculation. "
    Public Const ERR_LESS_SPECIES As String = "Error: fewer water species than the model needs."
    Public Const ERR_SPECIE_MISSING As String = "Error: water species {0} is missing."
    ''' <summary>{0} name, {1} value, {2} lower limit, {3} unit, {4} upper limit, {5} unit.</summary>
    Public Const ERR_OUT_OF_HARD_LIMITS As String = "{0} = {1} is out of its limits [{2} {3}, {4} {5}]."
    ''' <summary>
    ''' It takes the same six placeholders as ERR_OUT_OF_HARD_LIMITS; for example, T, 200, 0, °C,
    ''' 150, °C gives "Warning: limit check suppressed: T = 200 is out of its limits [0 °C, 150
    ''' °C]."
    ''' </summary>
    Public Const LIMIT_CHECK_SUPPRESSED As String = "Warning: limit check suppressed: {0} = {1} is out of its limits [{2} {3}, {4} {5}]."
    ''' <summary>
    ''' It takes the same six placeholders as ERR_OUT_OF_HARD_LIMITS, here filled with the soft
    ''' range.
    ''' </summary>
    Public Const WARNING_OUT_OF_SOFT_LIMITS As String = "Warning: {0} = {1} is out of its usual range [{2} {3}, {4} {5}]."
    ''' <summary>{0} name, {1} value, {2} related parameter, {3} lower limit, {4} unit, {5} upper limit, {6} unit.</summary>
    Public Const WARNING_OUT_OF_SOFT_LIMITS_RELATED_PARAMS As String = "Warning: {0} = {1} is checked against {2}, which is out of its usual range [{3} {4}, {5} {6}]."
End Class
End Namespace
