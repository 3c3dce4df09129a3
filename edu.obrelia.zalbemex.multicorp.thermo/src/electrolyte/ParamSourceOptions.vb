Namespace electrolyte

    ''' <summary>
    ''' Where Pitzer takes its interaction parameters from (Pitzer.ParamSource).
    ''' </summary>
    Public Enum ParamSourceOptions
        ''' <summary>
        ''' The built-in temperature and pressure correlations, then the manual parameters, which
        ''' win for a pair or triplet that both give.
        ''' </summary>
        BuiltInCorrelations
        ''' <summary>
        ''' Only the parameters added through addCustomPitzerParam.
        ''' </summary>
        ManualParamsOnly
    End Enum

End Namespace
