' Holds the shared constants, index enumerations and two shared arrays used across the corrosion
' model code. Each count constant matches the member count of its enumeration: Nspec with species
' (21), Nnode with node (3), Nchem with Chem (9), NEchem with Echem (6) and Nopv with Opv (10).
' That lets an enumeration value index an array sized from its count. The shared arrays belong to
' the class, not an instance, so every caller reads and writes the same contents.
Imports System
Imports VB = Microsoft.VisualBasic
Imports System.Math

Public Class GlobalData

    Public Const MHCO3 As Integer = 61
    Public Const MH2S As Integer = 34
    Public Const MCO2 As Integer = 44
    Public Const MFe As Double = 55.845
    Public Const MFeS As Double = 87.911
    Public Const MHAc As Double = 60

    Public Const densityFe As Integer = 7874
    Public Const densityFeS As Integer = 4200

    ''' <summary>
    ''' Upper bound 20 gives 21 slots, one per species member from NCO2 (0) to NSO4 (20); nothing
    ''' here assigns values, so every entry starts at zero.
    ''' </summary>
    Public Shared Zcharge(20) As Double
    Public Const Nspec As Integer = 21
    Public Const Nnode As Integer = 3
    Public Const Nchem As Integer = 9 'Solved fluid chemistry equations including CO2 system, H2S system, and HAc system
    Public Const NEchem As Integer = 6 'Fluid electroneutrality, diffusion potentials at bulk, surface, and scale nodes
    Public Const Nopv As Integer = 10 'Calculated output variables
    Public Enum species
        NCO2
        NH2CO3
        NHCO3
        NCO3
        NH2S
        NHS
        NS
        NHAc
        NAc
        NOH
        NHPlus
        NFe
        NNa
        NCl
        NX
        NCa
        NBa
        NK
        NMg
        NSr
        NSO4
    End Enum

    Public Enum node
        bulk
        scale
        surface
    End Enum

    Public Enum Echem
        HPlusRe
        H2CO3Re
        H2SRe
        HAcRe
        H2ORe
        FeOx
    End Enum

    Public Enum Chem
        CO2sol
        CO2hy
        H2CO3dis
        HCO3dis
        H2Ssol
        H2Sdis
        HSdis
        HAcsol
        HAcdis
    End Enum

    Public Enum equipmentType
        RCE
        pipeline
        stirBar
    End Enum

    Public Enum Opv
        time
        CR
        Ecorr
        pH
        porosity
        delta
        ssFeCO3
        ssFeS
        prFeCO3
        prFeS
    End Enum

    Public Const gasConstant As Double = 8.3143
    Public Const faradayConstant As Integer = 96485

    Public Const MFeCO3 As Integer = 116
    ''' <summary>
    ''' MNa + MCl equals this value: 23 + 35.5 = 58.5.
    ''' </summary>
    Public Const MNaCl As Double = 58.5
    Public Const MNa As Integer = 23
    Public Const MCl As Double = 35.5
    Public Const densityFeCO3 As Integer = 3900 'kg/m3
    Public Const MTOV_FeCO3 As Double = 4.143
    Public Const MTOV_FeS As Double = 2.918
    Public Const Khyd As Double = 0.00258

    Public Const ionic As Double = 0.1 ' Ionic strength, testing value
    ''' <summary>
    ''' r and f carry the same values as gasConstant and faradayConstant.
    ''' </summary>
    Public Const r As Double = 8.3143

    Public Const f As Integer = 96485

    ''' <summary>
    ''' Upper bound Nnode - 1 gives three slots, indexed by node: bulk 0, scale 1, surface 2.
    ''' </summary>
    Public Shared potentialGradient(Nnode - 1) As Double
End Class
