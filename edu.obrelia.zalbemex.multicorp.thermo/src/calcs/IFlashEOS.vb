Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Namespace calcs
''' <summary>
''' Phase arguments here use AbstractPhase.PhaseTypes, not the eos PhaseTypes enum.
''' </summary>
Public Interface IFlashEOS
    ''' <summary>
    ''' Z defaults to Double.NaN, so implementations must test it with Double.IsNaN, since NaN never
    ''' equals itself.
    ''' </summary>
    Function calcFugacityCoefficents(T As Double, P As Double, species() As VolatileSpecies, x() As Double, Optional pType As AbstractPhase.PhaseTypes = AbstractPhase.PhaseTypes.NotSpecified, Optional Z As Double = Double.NaN) As Double()
    Function calcLnFugacityCoefficients(T As Double, P As Double, species() As VolatileSpecies, x() As Double, Optional pType As AbstractPhase.PhaseTypes = AbstractPhase.PhaseTypes.NotSpecified, Optional Z As Double = Double.NaN, Optional useZminG As Boolean = False) As Double()
    ''' <summary>
    ''' This returns a list, so callers must not assume it holds exactly one factor.
    ''' </summary>
    Function calcCompressibilityFactor(T As Double, P As Double, species() As VolatileSpecies, x() As Double) As List(Of Double)

    ''' <summary>
    ''' Determines the phase state given the provided T P and composition. Depending on the EOS model used
    ''' this may be Vapor, Liquid or Supercritical. For polymer phase mixtures it will handle the determination
    ''' of the solid and Vapor state as well
    ''' </summary>
    Function determinePhaseState(T As Double, P As Double, species() As VolatileSpecies, x() As Double) As Tuple(Of AbstractPhase.PhaseTypes, Double)

    Sub prepareForFlash(ByVal species() As VolatileSpecies, ByVal T As Double)

    Sub finishFlash()

    ''' <summary>
    ''' The three arrays come back as unnamed tuple items, so callers tell them apart only by
    ''' position.
    ''' </summary>
    Function calcFugCoeffsAndTPDerivatives(T As Double, P As Double, species() As VolatileSpecies, x() As Double, Optional pType As AbstractPhase.PhaseTypes = AbstractPhase.PhaseTypes.NotSpecified, Optional Z As Double = Double.NaN, Optional useZminG As Boolean = False) As (Double(), Double(), Double())
End Interface
End Namespace
