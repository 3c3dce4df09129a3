Namespace eos
''' <summary>
''' Represents the derivatives of the Helmholtz free energy function with respect to temperature and
''' density.
''' Used in order to calculate temperature- and density-dependent thermophysical properties.
''' </summary>
Public Class ReducedHelmholtzDerivatives
    ''' <summary>
    ''' Reduced total Helmholtz free energy
    ''' </summary>
    Public Property ReducedEnergy As Double

    ''' <summary>
    ''' Reduced ideal gas phase Helmholtz free energy
    ''' </summary>
    Public Property IdealReducedEnergy As Double

    ''' <summary>
    ''' Reduced residual phase Helmholtz free energy
    ''' </summary>
    Public Property ResidualReducedEnergy As Double

    ''' <summary>
    ''' Derivative of the reduced ideal gas Helmholtz energy with respect to reduced density d
    ''' </summary>
    Public Property IdealFirstDeltaDerivative As Double

    ''' <summary>
    ''' Derivative of the reduced residual Helmholtz energy with respect to reduced density d
    ''' </summary>
    Public Property ResidualFirstDeltaDerivative As Double

    ''' <summary>
    ''' Second derivative of the reduced ideal gas Helmholtz energy with respect to reduced density d
    ''' </summary>
    Public Property IdealSecondDeltaDerivative As Double

    ''' <summary>
    ''' Second derivative of the reduced residual Helmholtz energy with respect to reduced density d
    ''' </summary>
    Public Property ResidualSecondDeltaDerivative As Double

    ''' <summary>
    ''' Derivative of the reduced ideal gas Helmholtz energy with respect to reduced temperature t
    ''' </summary>
    Public Property IdealFirstTauDerivative As Double

    ''' <summary>
    ''' Derivative of the reduced residual Helmholtz energy with respect to reduced temperature t
    ''' </summary>
    Public Property ResidualFirstTauDerivative As Double

    ''' <summary>
    ''' Second derivative of the reduced ideal gas Helmholtz energy with respect to reduced temperature t
    ''' </summary>
    Public Property IdealSecondTauDerivative As Double

    ''' <summary>
    ''' Second derivative of the reduced residual Helmholtz energy with respect to reduced temperature t
    ''' </summary>
    Public Property ResidualSecondTauDerivative As Double

    ''' <summary>
    ''' Second derivative of the reduced ideal gas Helmholtz energy with respect to d and t
    ''' </summary>
    Public Property IdealDeltaTauDerivative As Double

    ''' <summary>
    ''' Second derivative of the reduced residual Helmholtz energy with respect to d and t
    ''' </summary>
    Public Property ResidualDeltaTauDerivative As Double

End Class

End Namespace
