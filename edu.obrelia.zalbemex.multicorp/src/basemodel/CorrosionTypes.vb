Namespace basemodel
    ''' <summary>
    ''' Corrosion types the water chemistry treats apart: PROTECT is the microbial (MIC) case,
    ''' whose engine species keep sulfate.
    ''' </summary>
    Public Enum CorrosionTypes
        PROTECT = AbstractCase.CorrosionType.MIC
    End Enum

    ''' <summary>
    ''' Factor between g and mg (ppm = mg/L) in the chemistry's unit conversions.
    ''' </summary>
    Public Module ChemistryConstants
        Public Const C_THOUSAND As Double = 1000
    End Module
End Namespace
