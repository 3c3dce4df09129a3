' Describes a pseudo-component defined by molecular weight and specific gravity, and estimates its
' critical properties, compressibility and acentric factor from correlations. The factory builds a
' root object, clones it once and returns the clone, whose Parent is the root. The constructor
' runs calcProperties_Riazi, which derives its own boiling point from MW and specific gravity.
' calculateProperties_Whitson instead uses the stored boiling point or estimates one, rounds its
' results, and ends with a Peng-Robinson volume shift.
Imports System.Xml.Serialization
Imports Accord.Math.Optimization
Imports MathNet.Numerics.Differentiation
Imports edu.obrelia.zalbemex.multicorp.thermo.eos

Namespace chems
<Serializable()>
Public Class PseudoComponent
    Inherits VolatileSpecies
    ''' <summary>
    ''' Clone already registers the copy with the parent; the explicit link and the new Instances
    ''' list leave the root with exactly this one instance.
    ''' </summary>
    Public Shared Function createNewPseudoComponent(Name As String, DisplayName As String, MW As Double, SpecGravity As Double, Optional Tboil As Double = Double.NaN, Optional override As Boolean = False) As PseudoComponent
        'create parent
        Dim parentChem As New PseudoComponent(Name, DisplayName, MW, SpecGravity, Tboil, override)
        'create instance
        Dim inst As PseudoComponent = CType(parentChem.Clone(), PseudoComponent)
        'link
        inst.Parent = parentChem
        parentChem.Instances = New List(Of Chemical) From {inst}
        'return instance
        Return inst
    End Function
    Protected Sub New(Name As String, DisplayName As String, MW As Double, SpecGravity As Double, Optional Tboil As Double = 0, Optional override As Boolean = False)
        Me.Name = Name
        Me.DisplayName = DisplayName
        DisplayOrder = 0
        ' Tboil is stored, but calcProperties_Riazi does not read BoilingPointTemp, so it does not
        ' change the critical properties computed here.
        Type = ChemType.Pseudocomponent
        SpecificGravity = SpecGravity
        BoilingPointTemp = Tboil
        Me.MW = MW
        calcProperties_Riazi()
    End Sub
    Protected Sub New()

    End Sub

    '--------------------------------------------------
    '   Properties
    '--------------------------------------------------
    Public Property SpecificGravity As Double
    ''' <summary>
    ''' Standard API gravity: SG 1.0 gives 141.5 − 131.5 = 10, and an SG below 1 gives a higher
    ''' value.
    ''' </summary>
    Public ReadOnly Property API As Double
        Get
            Return 141.5 / SpecificGravity - 131.5
        End Get
    End Property
    Public Property BoilingPointTemp As Double '(K)
    '----------------------------------------------------------------------------
    '   Physical properties
    '----------------------------------------------------------------------------
#Region "Physical Properties"
    Public Sub calculateProperties()
        'Riazi
        calcProperties_Riazi()
    End Sub

    ''' <summary>
    ''' Two boiling-point fits, split at MW 300, feed Tc, Pc and Vc, each a function of Tb and
    ''' specific gravity. Pc is divided by 1.01325 in the acentric-factor formula, the
    ''' bar-to-atmosphere ratio.
    ''' </summary>
    Private Sub calcProperties_Riazi()
        Dim Tb As Double = 0 'K
        If MW < 300 Then
            Tb = 3.76587 * Math.Exp(0.0037741 * MW + 2.98404 * SpecificGravity - 4.25288 / 1000 * MW * SpecificGravity) * Math.Pow(MW, 4.0167 / 10) * Math.Pow(SpecificGravity, -15.8262 / 10)
        Else
            Tb = 9.3369 * Math.Exp(0.00016514 * MW + 1.4103 * SpecificGravity - 7.5152 / 10000 * MW * SpecificGravity) * Math.Pow(MW, 5.369 / 10) * Math.Pow(SpecificGravity, -7.276 / 10)
        End If
        Tc = 35.9413 * Math.Exp(-6.9 / 10000 * Tb - 1.4442 * SpecificGravity + 4.91 / 10000 * Tb * SpecificGravity) * Math.Pow(Tb, 7.293 / 10) * Math.Pow(SpecificGravity, 12.771 / 10)
        Pc = 6.9575 * Math.Exp(-0.0135 * Tb - 0.3129 * SpecificGravity + 0.009174 * Tb * SpecificGravity) * Math.Pow(Tb, 0.6791) * Math.Pow(SpecificGravity, -0.6807)
        Vc = 1.7842 / 10000 * Math.Pow(Tb, 2.3829) * Math.Pow(SpecificGravity, -1.683) / 1000 'm3/mol
        Zc = Pc * Vc / (0.0831446261815324 * Tc)
        'omega
        Dim Tbr = Tb / Tc
        Omega = (-Math.Log(Pc / 1.01325) - 5.92714 + 6.09648 / Tbr + 1.28862 * Math.Log(Tbr) - 0.169347 * Math.Pow(Tbr, 6)) / (15.2518 - 15.6875 / Tbr - 13.4721 * Math.Log(Tbr) + 0.43577 * Math.Pow(Tbr, 6))


    End Sub

    ''' <summary>
    ''' A zero specific gravity or MW sets every critical property to zero instead of dividing by
    ''' zero. Temperatures are handled as K × 1.8 internally, and a missing boiling point (0 or NaN)
    ''' is estimated and stored back in kelvin, rounded to 0.1.
    ''' </summary>
    Private Sub calculateProperties_Whitson()
        'Tc & Pc             
        If SpecificGravity = 0 Or MW = 0 Then
            Tc = 0
            Pc = 0
            Vc = 0
            Zc = 0
            Omega = 0
        Else
            Dim spGrav = SpecificGravity
            Dim tb As Double
            If BoilingPointTemp.Equals(0.0) Or Double.IsNaN(BoilingPointTemp) Then
                tb = 1928.3 - 1.695 * 10 ^ 5 * MW ^ -0.03522 * spGrav ^ 3.266 * Math.Exp(-0.004922 * MW - 4.7685 * spGrav + 0.003462 * MW * spGrav)
                BoilingPointTemp = Math.Round(tb / 1.8, 1)
            Else
                tb = BoilingPointTemp * 1.8
            End If
            Dim x = 0.533272 + 0.000191017 * tb + 0.0000000779681 * tb ^ 2 - 0.0000000000284376 * tb ^ 3 + 95.9468 / (0.01 * tb) ^ 13
            Dim tcEst = tb * x ^ -1
            Dim sr = 1 - tb / tcEst
            Dim y = (3.83354 + 1.19629 * sr ^ 0.5 + 34.8888 * sr + 36.1952 * sr ^ 2 + 104.193 * sr ^ 4) ^ 2
            Dim z = (1 - (0.419869 - 0.505839 * sr - 1.56436 * sr ^ 3 - 9481.7 * sr ^ 14)) ^ -8
            Dim srPc = 0.843593 - 0.128624 * sr - 3.36159 * sr ^ 3 - 13749.5 * sr ^ 12
            ' The a, c and e terms grow with the gap between srPc and the given specific gravity
            ' and are zero when the two match.
            Dim a As Double = Math.Exp(5 * (srPc - spGrav)) - 1
            Dim b = a * (-0.362456 / tb ^ 0.5 + (0.0398285 - 0.948125 / tb ^ 0.5) * a)
            Dim prC = tcEst * ((1 + 2 * b) / (1 - 2 * b)) ^ 2

            Dim c As Double = Math.Exp(4 * (srPc ^ 2 - spGrav ^ 2)) - 1
            Dim d = c * (0.46659 / tb ^ 0.5 + (-0.182421 + 3.01721 / tb ^ 0.5) * c)
            Dim vrC = z * ((1 + 2 * d) / (1 - 2 * d)) ^ 2

            Dim e As Double = Math.Exp(0.5 * (srPc - spGrav)) - 1
            Dim f = e * (2.53262 - 46.1955 / tb ^ 0.5 - 0.00127885 * tb + (-11.4277 + 252.14 / tb ^ 0.5 + 0.00230535 * tb) * e)
            Dim pcEst = y * (prC / tcEst) * (z / vrC) * ((1 + 2 * f) / (1 - 2 * f)) ^ 2

            ' Dividing by 1.8 returns to kelvin; 0.0689476 is the bar value of one psi.
            Tc = Math.Round(prC / 1.8, 2)
            Pc = Math.Round(pcEst * 0.0689476, 2)
            Dim tbr = tb / prC
            'omega
            If tbr < 0.8 Then
                Dim aval = {0, -5.92714, 6.09648, 1.28862, -0.169347, 15.2518, -15.6875, -13.4721, 0.43577}
                Omega = (-Math.Log(Pc / 1.01325) + aval(1) + aval(2) / tbr + aval(3) * Math.Log(tbr) + aval(4) * tbr ^ 6) / (aval(5) + aval(6) / tbr + aval(7) * Math.Log(tbr) + aval(8) * tbr ^ 6)
            Else
                Dim m = tb ^ (1 / 3) / SpecificGravity
                Omega = -7.904 + 0.1352 * m - 0.007465 * m ^ 2 + 8.359 * tbr + (1.408 - 0.01063 * m) / tbr
            End If
            'round output
            Omega = Math.Round(Omega, 4)

            'Vc            
            Vc = Math.Round(vrC * 0.062428, 4)

            'Zc            
            Zc = Math.Round(Pc * Vc / (0.0831446261815324 * Tc), 4)

            'penelous volume-shift
            Call calc_peneloux_c()

        End If

    End Sub
    ''' <summary>
    ''' Takes the smallest Peng-Robinson Z root at standard conditions and converts it to molar
    ''' volume with Z·R·T/P. The shift is that volume minus MW/(SG × water density at the same
    ''' conditions).
    ''' </summary>
    Sub calc_peneloux_c()
        Dim eos As New PengRobinsonEOS
        Dim Zs = eos.calc_Z_single_chem(ThermoModel.Tstd, ThermoModel.Pstd, Me)
        Dim zm = Zs.Min
        Dim Vm = zm * 0.0831446261815324 * ThermoModel.Tstd / ThermoModel.Pstd
        'get water density
        Dim Dens = New IAPWS95().calcDensity(ThermoModel.Tstd, ThermoModel.Pstd)

        PenelouxVolShift = Vm - MW / SpecificGravity / Dens

    End Sub

#End Region

End Class
End Namespace
