' Implements the Peng–Robinson cubic equation of state on top of CubicEOS. It supplies per-species
' a and b with a selectable alpha function, their temperature slope, pressure, a pure-component
' enthalpy departure and a volume shift. Binary interaction parameters come from getBIP_k and
' calc_dkijdT, which check, in order, a custom value, the UseZeroBIPs switch, equal names, and
' phase-specific water/CO2 and water/H2S correlations. If none of these applies, they fall back to
' a group-contribution estimate built from two 21×21 tables and a species-to-group map. That
' estimate calls get_ab_params and get_dadT, so its result follows AlphaFunction on the same
' object.
Option Strict Off

Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports MathNet.Numerics.Random
Imports System.Collections.Generic
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports Accord.Math
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports MathNet.Numerics.Optimization.TrustRegion

Namespace eos
''' <summary>
''' getInstance hands out one shared object, so AlphaFunction changed on it applies to every later
''' call made through that object.
''' </summary>
Public Class PengRobinsonEOS
    Inherits CubicEOS
    ''' <summary>
    ''' Created by getInstance on its first call; nothing in this class resets it.
    ''' </summary>
    Private Shared _instance As PengRobinsonEOS
    ''' <summary>
    ''' Closed-form real root of a cubic, written with cube roots; numerically 6√2+8 ≈ 16.485 and
    ''' 6√2−8 ≈ 0.485 give (−1 + 2.54504 − 0.78583)/3 ≈ 0.25307.
    ''' </summary>
    Private _prx As Double = (-1.0 + ((6.0 * Math.Sqrt(2.0) + 8.0) ^ (1.0 / 3.0)) - ((6.0 * Math.Sqrt(2.0) - 8.0) ^ (1.0 / 3.0))) / 3.0
    ''' <summary>
    ''' With _prx ≈ 0.25307 this is 8·2.26535/39.6364 ≈ 0.45723, the Peng–Robinson attraction
    ''' coefficient that multiplies Tc²/Pc in get_ab_params.
    ''' </summary>
    Private _pra As Double = 8 * (5 * _prx + 1) / (49 - 37 * _prx)
    ''' <summary>
    ''' 0.25307/3.25307 ≈ 0.07780, the co-volume coefficient. Both this and _pra read _prx, which
    ''' works because instance field initializers run in declaration order.
    ''' </summary>
    Private _prb As Double = _prx / (_prx + 3)

    ''' <summary>
    ''' The type of Alpha definition to use.  Default is PR78
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Enum PengRobinsonAlphaFunc
        ''' <summary>
        ''' Members start at 1, so an enum value of 0 would match none of the alpha branches in
        ''' get_ab_params or get_dadT.
        ''' </summary>
        PR76 = 1
        PR78 = 2
        Twu = 3
        LiYang = 4
    End Enum
    ''' <summary>
    ''' Read on each get_ab_params and get_dadT call for non-water species; water keeps its own
    ''' alpha form whatever this is set to.
    ''' </summary>
    Public Property AlphaFunction As PengRobinsonAlphaFunc = PengRobinsonAlphaFunc.PR78

    ''' <summary>
    ''' Symmetric 21×21 table with a zero diagonal, indexed by the group numbers used in
    ''' _species_groups. calcPredictivePengRobinsonEOSBIP scales each entry by 1000² and skips any
    ''' pair whose entry is zero.
    ''' </summary>
    Private _PPR_params_A As Double(,) = {
        {0, 74.81, 261.5, 396.7, 32.94, 8.579, 90.25, 62.8, 62.8, 40.38, 98.48, 164, 52.74, 158.4, 799.9, 202.8, 7.206, 54.22, 115.6, 177.1, 3557},
        {74.81, 0, 51.47, 88.53, 36.72, 31.23, 29.78, 3.775, 3.775, 12.78, -54.9, 136.9, 82.28, 134.6, 459.5, 132.5, 59.71, 11.67, 60.39, 0, 4324},
        {261.5, 51.47, 0, -305.7, 145.2, 174.3, 103.3, 6.177, 6.177, 101.9, -226.5, 184.3, 365.4, 193.9, 425.5, 415.2, 176.7, 118.4, 103.6, 39.12, 971.4},
        {396.7, 88.53, -305.7, 0, 263.9, 333.2, 158.9, 79.61, 79.61, 177.1, 17.84, 287.9, 263.9, 305.1, 682.9, 226.5, 319.5, 50.79, 0, 0, 0},
        {32.94, 36.72, 145.2, 263.9, 0, 13.04, 67.26, 139.3, 139.3, 36.37, 40.15, 137.3, 37.9, 181.2, 704.2, 156.1, 14.69, 52.84, 0, 0, 2265},
        {8.579, 31.23, 174.3, 333.2, 13.04, 0, 41.18, -3.088, -3.088, 8.579, 10.29, 135.5, 61.59, 157.2, 0, 137.6, 7.549, 26.42, 0, 0, 2333},
        {90.25, 29.78, 103.3, 158.9, 67.26, 41.18, 0, -13.38, -13.38, 29.17, -26.42, 102.6, 185.2, 21.96, 285.5, 284.8, 20.25, 8.579, 1.029, 6.177, 2268},
        {62.8, 3.775, 6.177, 79.61, 139.3, -3.088, -13.38, 0, 0, 34.31, -105.7, 110.1, 284, 1.029, 1072, 377.5, 65.2, -70.69, 217.5, 3.431, 543.5},
        {62.8, 3.775, 6.177, 79.61, 139.3, -3.088, -13.38, 0, 0, 34.31, -105.7, 267.3, 718.1, 1.029, 1072, 549, 199, 0, 0, 0, 1340},
        {40.38, 12.78, 101.9, 177.1, 36.37, 8.579, 29.17, 34.31, 34.31, 0, -50.1, 130.1, 179.5, 120.8, 446.1, 232, 35.34, 27.11, -29.85, 51.47, 4211},
        {98.48, -54.9, -226.5, 17.84, 40.15, 10.29, -26.42, -105.7, -105.7, -50.1, 0, 91.28, 100.9, -16.13, 411.8, -314, -38.43, 0, 0, -29.17, 244},
        {164, 136.9, 184.3, 287.9, 137.3, 135.5, 102.6, 110.1, 267.3, 130.1, 91.28, 0, 98.42, 134.9, 469.6, 265.9, 73.09, 59.71, 23.68, 87.85, 559.3},
        {52.74, 82.28, 365.4, 263.9, 37.9, 61.59, 185.2, 284, 718.1, 179.5, 100.9, 98.42, 0, 319.5, 1044, 65.2, 88.53, 125.2, 455.7, 0, 2574},
        {158.4, 134.6, 193.9, 305.1, 181.2, 157.2, 21.96, 1.029, 1.029, 120.8, -16.13, 134.9, 319.5, 0, -77.21, 145.8, 0, 0, 0, 0, 603.9},
        {799.9, 459.5, 425.5, 682.9, 704.2, 0, 285.5, 1072, 1072, 446.1, 411.8, 469.6, 1044, -77.21, 0, 0, 0, 0, 0, 0, 30.88},
        {202.8, 132.5, 415.2, 226.5, 156.1, 137.6, 284.8, 377.5, 549, 232, -314, 265.9, 65.2, 145.8, 0, 0, 151.3, 163, 630, 483.1, 830.8},
        {7.206, 59.71, 176.7, 319.5, 14.69, 7.549, 20.25, 65.2, 199, 35.34, -38.43, 73.09, 88.53, 0, 0, 151.3, 0, 17.16, -13.04, -44.95, 1632},
        {54.22, 11.67, 118.4, 50.79, 52.84, 26.42, 8.579, -70.69, 0, 27.11, 0, 59.71, 125.2, 0, 0, 163, 17.16, 0, 21.62, 119.8, 2243},
        {115.6, 60.39, 103.6, 0, 0, 0, 1.029, 217.5, 0, -29.85, 0, 23.68, 455.7, 0, 0, 630, -13.04, 21.62, 0, -392.9, 0},
        {177.1, 0, 39.12, 0, 0, 0, 6.177, 3.431, 0, 51.47, -29.17, 87.85, 0, 0, 0, 483.1, -44.95, 119.8, -392.9, 0, 0},
        {3557, 4324, 971.4, 0, 2265, 2333, 2268, 543.5, 1340, 4211, 244, 559.3, 2574, 603.9, 30.88, 830.8, 1632, 2243, 0, 0, 0}
        }

    ''' <summary>
    ''' Same shape and indexing as the A table. For each group pair the exponent on 298.15/T is B/A
    ''' − 1; for groups 0 and 1 that is 165.7/74.81 − 1 ≈ 1.215.
    ''' </summary>
    Private _PPR_params_B As Double(,) = {
        {0, 165.7, 388.8, 804.3, -35, -29.51, 146.1, 41.86, 41.86, 95.9, 231.6, 269, 87.19, 241.2, 2109, 317.4, 39.12, 142.4, 118.4, 358.9, 11195},
        {165.7, 0, 79.61, 315, 108.4, 84.76, 58.17, 144.8, 144.8, 28.37, -319.5, 254.6, 202.8, 138.3, 627.3, 147.2, 78.58, 29.51, 272.8, -7.206, 12126},
        {388.8, 79.61, 0, -250.8, 301.6, 352.1, 191.8, -33.97, -33.97, -90.93, -51.47, 762.1, 521.9, 307.8, 514.7, 726.4, 118, 158.9, 430.6, 1038, 567.6},
        {804.3, 315, -250.8, 0, 531.5, 203.8, 613.2, -326, -326, 601.9, -109.5, 346.2, 772.6, -143.1, 1544, 1812, -248.1, -284.5, 0, 0, 0},
        {-35, 108.4, 301.6, 531.5, 0, 6.863, 167.5, 464.3, 464.3, 26.42, 255.3, 194.2, 37.2, 288.9, 1496, 92.99, 30.2, 110.5, 0, 0, 4722},
        {-29.51, 84.76, 352.1, 203.8, 6.863, 0, 50.79, 13.04, 13.04, 76.86, -52.84, 239.5, 84.92, 217.1, 0, 150, 19.22, 50.44, 0, 0, 5147},
        {146.1, 58.17, 191.8, 613.2, 167.5, 50.79, 0, 20.25, 20.25, 69.32, -789.2, 161.3, 490.6, 13.04, 392, 175, 94.02, -7.549, -16.81, 5.49, 6218},
        {41.86, 144.8, -33.97, -326, 464.3, 13.04, 20.25, 0, 0, 95.39, -286.5, 637.6, 1892, -8.579, 1094, 1201, 125.2, 36.72, -170.2, -37.75, 411.8},
        {41.86, 144.8, -33.97, -326, 464.3, 13.04, 20.25, 0, 0, 95.39, -286.5, 444.4, 1892, -8.579, 1094, 1476, 3820, 0, 0, 0, -65.88},
        {95.9, 28.37, -90.93, 601.9, 26.42, 76.86, 69.32, 95.39, 95.39, 0, -891.1, 225.8, 546.6, 163, 519, 167.5, 52.5, 454.7, -149.3, 254.6, 13031},
        {231.6, -319.5, -51.47, -109.5, 255.3, -52.84, -789.2, -286.5, -286.5, -891.1, 0, 82.01, 249.8, -147.6, -308.8, -225.8, -688.4, 0, 0, -145.8, -60.39},
        {269, 254.6, 762.1, 346.2, 194.2, 239.5, 161.3, 637.6, 444.4, 225.8, 82.01, 0, 221.4, 201.4, 899.6, 268.3, 115.3, 210.3, -186, 94.37, 277.9},
        {87.19, 202.8, 521.9, 772.6, 37.2, 84.92, 490.6, 1892, 1892, 546.6, 249.8, 221.4, 0, 550.1, 1872, 70.1, 109.1, 285.5, 30.54, 0, 5490},
        {241.2, 138.3, 307.8, -143.1, 288.9, 217.1, 13.04, -8.579, -8.579, 163, -147.6, 201.4, 550.1, 0, 156.1, 823.5, 0, 0, 0, 0, 599.1},
        {2109, 627.3, 514.7, 1544, 1496, 0, 392, 1094, 1094, 519, -308.8, 899.6, 1872, 156.1, 0, 0, 0, 0, 0, 0, -113.6},
        {317.4, 147.2, 726.4, 1812, 92.99, 150, 175, 1201, 1476, 167.5, -225.8, 268.3, 70.1, 823.5, 0, 0, 165.1, 322.2, 573.1, 2417, -137.9},
        {39.12, 78.58, 118, -248.1, 30.2, 19.22, 94.02, 125.2, 3820, 52.5, -688.4, 115.3, 109.1, 0, 0, 165.1, 0, 36.72, 65.2, 224.8, 1612},
        {142.4, 29.51, 158.9, -284.5, 110.5, 50.44, -7.549, 36.72, 0, 454.7, 0, 210.3, 285.5, 0, 0, 322.2, 36.72, 0, 134.9, -72.06, 5199},
        {118.4, 272.8, 430.6, 0, 0, 0, -16.81, -170.2, 0, -149.3, 0, -186, 30.54, 0, 0, 573.1, 65.2, 134.9, 0, -197.3, 0},
        {358.9, -7.206, 1038, 0, 0, 0, 5.49, -37.75, 0, 254.6, -145.8, 94.37, 0, 0, 0, 2417, 224.8, -72.06, -197.3, 0, 0},
        {11195, 12126, 567.6, 0, 4722, 5147, 6218, 411.8, -65.88, 13031, -60.39, 277.9, 5490, 599.1, -113.6, -137.9, 1612, 5199, 0, 0, 0}
        }

    ''' <summary>
    ''' Maps a species name to group index → count, the indices being row/column numbers of both
    ''' tables. Propane {0:2, 1:1} becomes group fractions 2/3 and 1/3. Names absent here get (0, 0)
    ''' from the group-contribution estimate.
    ''' </summary>
    Private _species_groups As New Dictionary(Of String, Dictionary(Of Integer, Integer)) From {
        {ThermoNameList.CHEM_METHANE, New Dictionary(Of Integer, Integer) From {{4, 1}}},
        {ThermoNameList.CHEM_ETHANE, New Dictionary(Of Integer, Integer) From {{5, 1}}},
        {ThermoNameList.CHEM_PROPANE, New Dictionary(Of Integer, Integer) From {{0, 2}, {1, 1}}},
        {ThermoNameList.CHEM_ISOBUTANE, New Dictionary(Of Integer, Integer) From {{0, 3}, {2, 1}}},
        {ThermoNameList.CHEM_BUTANE, New Dictionary(Of Integer, Integer) From {{0, 2}, {1, 2}}},
        {ThermoNameList.CHEM_ISOPENTANE, New Dictionary(Of Integer, Integer) From {{0, 3}, {1, 1}, {2, 1}}},
        {ThermoNameList.CHEM_PENTANE, New Dictionary(Of Integer, Integer) From {{0, 2}, {1, 3}}},
        {ThermoNameList.CHEM_HEXANE, New Dictionary(Of Integer, Integer) From {{0, 2}, {1, 4}}},
        {ThermoNameList.CHEM_HEPTANE, New Dictionary(Of Integer, Integer) From {{0, 2}, {1, 5}}},
        {ThermoNameList.CHEM_OCTANE, New Dictionary(Of Integer, Integer) From {{0, 2}, {1, 6}}},
        {ThermoNameList.CHEM_NONANE, New Dictionary(Of Integer, Integer) From {{0, 2}, {1, 7}}},
        {ThermoNameList.CHEM_DECANE, New Dictionary(Of Integer, Integer) From {{0, 2}, {1, 8}}},
        {ThermoNameList.CHEM_HEXADECANE, New Dictionary(Of Integer, Integer) From {{0, 2}, {1, 14}}},
        {ThermoNameList.CHEM_CO2, New Dictionary(Of Integer, Integer) From {{11, 1}}},
        {ThermoNameList.CHEM_H2S, New Dictionary(Of Integer, Integer) From {{13, 1}}},
        {ThermoNameList.CHEM_N2, New Dictionary(Of Integer, Integer) From {{12, 1}}},
        {ThermoNameList.CHEM_WATER, New Dictionary(Of Integer, Integer) From {{20, 1}}},
        {ThermoNameList.CHEM_H2, New Dictionary(Of Integer, Integer) From {{15, 1}}}
    }

    Public Sub New()
        ' Construction goes through ThermoModel.checkAccess with the Full and Limited modes;
        ' getInstance also runs this on its first call.
        ThermoModel.checkAccess(ThermoModel.Modes.Full, ThermoModel.Modes.Limited)
    End Sub


    Public Shared Function getInstance() As PengRobinsonEOS
        ' The first call builds the object and later calls return the same one, so settings made
        ' on it persist between callers.
        If _instance Is Nothing Then _instance = New PengRobinsonEOS()
        Return _instance
    End Function

    ''' <summary>
    ''' Returns (a, b) for one species at T. The locals are reused under other meanings: d is T/Tc,
    ''' b holds the alpha factor, c the final a and e the final b.
    ''' </summary>
    Public Overrides Function get_ab_params(T As Double, chem As VolatileSpecies, Optional salinity_molal As Double = 0) As Tuple(Of Double, Double)
        Dim a, b, c, d, e As Double
        d = T / chem.Tc
        If chem.Name = ThermoNameList.CHEM_WATER Then
            ' Water ignores AlphaFunction and uses terms in 1−Tr, 1−1/Tr and 1−Tr⁻². At Tr = 1 all
            ' three vanish and alpha = 1.00095² ≈ 1.0019.
            b = (1.00095 + 0.39222 * (1 - d) - 0.07294 * (1 - 1 / d) + 0.00706 * (1 - d ^ -2)) ^ 2
        Else
            If AlphaFunction = PengRobinsonAlphaFunc.PR76 Then
                ' Kappa from the acentric factor. With Omega = 0 and T/Tc = 0.81, √0.81 = 0.9
                ' gives alpha = (1 + 0.37464·0.1)² ≈ 1.0763.
                a = 0.37464 + 1.54226 * chem.Omega - 0.26992 * chem.Omega ^ 2
                b = (1 + a * (1 - Math.Sqrt(T / chem.Tc))) ^ 2
            ElseIf AlphaFunction = PengRobinsonAlphaFunc.PR78 Then
                ' The cubic kappa correlation applies only above Omega 0.491; at or below that,
                ' PR78 gives exactly the PR76 kappa.
                If chem.Omega > 0.491 Then
                    a = 0.379642 + 1.48503 * chem.Omega - 0.164423 * chem.Omega ^ 2 + 0.016667 * chem.Omega ^ 3
                Else
                    a = 0.37464 + 1.54226 * chem.Omega - 0.26992 * chem.Omega ^ 2
                End If
                b = (1 + a * (1 - Math.Sqrt(T / chem.Tc))) ^ 2
            ElseIf AlphaFunction = PengRobinsonAlphaFunc.LiYang Then
                ' Alpha is exp(f0·(1−Tr) + 0.81769·ln((1 + f1·(1−√Tr))²)). At Tr = 1 both exponent
                ' terms are zero, so alpha = 1.
                b = Math.Exp((0.1328 - 0.05052 * chem.Omega + 0.25948 * chem.Omega ^ 2) * (1 - d) + 0.81769 * Math.Log((1 + (0.31355 + 1.86745 * chem.Omega - 0.52604 * chem.Omega ^ 2) * (1 - Math.Sqrt(d))) ^ 2))
            ElseIf AlphaFunction = PengRobinsonAlphaFunc.Twu Then

            End If
        End If

        ' b = _prb·R·Tc/Pc and does not depend on T; R comes from the base class and sets the
        ' units.
        e = _prb * R * chem.Tc / chem.Pc

        ' a = _pra times a fixed factor times Tc²/Pc times alpha. get_dadT applies its own fixed
        ' factor and Tc²/Pc to the slope of alpha, so a scaling change here has to be matched
        ' there.
        c = _pra * 0.006913028862866763 * chem.Tc ^ 2 / chem.Pc * b

        Return New Tuple(Of Double, Double)(c, e)
    End Function

    ''' <summary>
    ''' Group-contribution k_ij with its temperature slope. It gets each species' a, b and da/dT at
    ''' T from this class and builds group fractions from _species_groups. It then forms a double
    ''' sum over group pairs from the two tables and combines that with the pure-component √a/b
    ''' terms.
    ''' </summary>
    Public Function calcPredictivePengRobinsonEOSBIP(spec1 As VolatileSpecies, spec2 As VolatileSpecies, T As Double) As (Double, Double)
        Dim group_list_names() As String = _species_groups.Keys.ToArray

        ' check if the group keys have the component of interest
        If Not group_list_names.Contains(spec1.Name) Or Not group_list_names.Contains(spec2.Name) Then Return (0, 0)

        Dim ab_ki = Me.get_ab_params(T, spec1)
        ' The slope below gets the same 1/10 as a so that it remains the derivative of the
        ' rescaled a.
        Dim a_ki As Double = ab_ki.Item1 / 10 ' -> kPa-m3-kg-2
        Dim b_ki = ab_ki.Item2 / 1000 ' -> m3-kg-mol-1

        ' derivatives
        Dim da_ki_dt = Me.get_dadT(T, spec1) / 10

        ab_ki = Me.get_ab_params(T, spec2)
        Dim a_kj As Double = ab_ki.Item1 / 10 ' -> kPa-m3-kg-2
        Dim b_kj = ab_ki.Item2 / 1000 ' -> m3-kg-mol-1
        Dim da_kj_dt = Me.get_dadT(T, spec2) / 10

        Dim ppr_a = _PPR_params_A
        Dim ppr_b = _PPR_params_B

        ' cases in pseudo-comp method
        Dim n_groups = ppr_a.GetLength(0)
        ' Row 0 holds spec1's group fractions and row 1 holds spec2's; groups a species lacks stay
        ' 0. Methane {4:1} puts 1.0 in column 4 only.
        Dim x_bar_groups(1, n_groups - 1) As Double
        Dim x_bar_tot_i = _species_groups(spec1.Name).Values.Sum
        For Each g_ In _species_groups(spec1.Name)
            x_bar_groups(0, g_.Key) = g_.Value / x_bar_tot_i
        Next

        Dim x_bar_tot_j = _species_groups(spec2.Name).Values.Sum
        For Each g_ In _species_groups(spec2.Name)
            x_bar_groups(1, g_.Key) = g_.Value / x_bar_tot_j
        Next

        'method in Twu & Bulls
        Dim d_ki_kj As Double = 0
        Dim dd_ki_kj_dt As Double = 0
        ' Accumulates ΣΣ (x1_k − x2_k)(x1_l − x2_l)·A_kl·(298.15/T)^(B_kl/A_kl − 1) over group
        ' pairs k, l. A group that both species hold in equal fraction contributes nothing,
        ' because its difference factor is zero.
        For i = 0 To n_groups - 1
            Dim x_bar_n_prime = x_bar_groups(0, i)
            Dim x_bar_m_prime = x_bar_groups(1, i)
            'sum over the groups in the component ki
            For j = 0 To n_groups - 1
                Dim x_bar_n = x_bar_groups(0, j)
                Dim x_bar_m = x_bar_groups(1, j)

                Dim ppr_a_ij = (ppr_a(i, j) * 1000 ^ 2)
                ' If the parameters in the sum does not exist, then skip it
                If ppr_a_ij = 0 Then Continue For
                Dim ppr_b_ij = ppr_b(i, j) * 1000 ^ 2
                d_ki_kj += (x_bar_n_prime - x_bar_m_prime) * (x_bar_n - x_bar_m) * ppr_a_ij * (298.15 / T) ^ (ppr_b_ij / ppr_a_ij - 1)
                ' Derivative of the same term in T, using d/dT (298.15/T)^m =
                ' m·(298.15/T)^(m−1)·(−298.15/T²).
                dd_ki_kj_dt += (x_bar_n_prime - x_bar_m_prime) * (x_bar_n - x_bar_m) * ppr_a_ij * (ppr_b_ij / ppr_a_ij - 1) * (298.15 / T) ^ (ppr_b_ij / ppr_a_ij - 2) * (-1 * 298.15 / T ^ 2)
            Next
        Next
        ' The −½ factor is applied once after both sums, to the value and its slope alike.
        d_ki_kj *= -0.5
        dd_ki_kj_dt *= -0.5

        ' Pure-component mismatch (√a_i/b_i − √a_j/b_j)²; zero when both species have the same
        ' √a/b.
        Dim first_term = ((Math.Sqrt(a_ki) / b_ki) - (Math.Sqrt(a_kj) / b_kj)) ^ 2
        Dim d_ki_kj_denom = 2 * Math.Sqrt(a_ki * a_kj) / (b_ki * b_kj)

        ' kij = (group sum − mismatch)/(2√(a_i·a_j)/(b_i·b_j)). For a species paired with itself,
        ' both numerator parts are 0 and kij = 0.
        Dim kij = (d_ki_kj - first_term) / d_ki_kj_denom

        ' derivatives
        Dim x1_prime = -2 * (Math.Sqrt(a_ki) / b_ki - Math.Sqrt(a_kj) / b_kj) * (da_ki_dt / (2 * b_ki * Math.Sqrt(a_ki)) - da_kj_dt / (2 * b_kj * Math.Sqrt(a_kj)))
        Dim x2_prime = -(da_ki_dt * a_kj + a_ki * da_kj_dt) / (b_ki * b_kj * Math.Sqrt(a_ki * a_kj))
        ' Combines the pieces as (D·(dE/dT − x1_prime) − N·x2_prime)/D², with D = d_ki_kj_denom
        ' and N = d_ki_kj − first_term.
        Dim kij_prime = (d_ki_kj_denom * (dd_ki_kj_dt - x1_prime) - (d_ki_kj - first_term) * x2_prime) / d_ki_kj_denom ^ 2

        Return (kij, kij_prime)
    End Function

    ''' <summary>
    ''' True only when both names appear in chem_names; And evaluates both Contains calls.
    ''' </summary>
    Private Function checkChemNames(chem1 As VolatileSpecies, chem2 As VolatileSpecies, chem_names() As String) As Boolean
        Dim name1 = chem1.Name
        Dim name2 = chem2.Name

        If chem_names.Contains(name1) And chem_names.Contains(name2) Then Return True

        Return False
    End Function

    Private Function getAqCO2WaterBip(chem1 As VolatileSpecies, chem2 As VolatileSpecies, T As Double, salinity As Double) As (Double, Double)
        Dim bip As Double = 0
        Dim c_ As VolatileSpecies
        ' If chem1 is not named CO2, chem2 supplies Tc whatever its name.
        If chem1.Name = ThermoNameList.CHEM_CO2 Then
            c_ = chem1
        Else
            c_ = chem2
        End If

        Dim t_r = T / c_.Tc
        ' Cubic in reduced temperature; at Tr = 1 it gives −1.104324 + 2.040527 − 1.417707 +
        ' 0.379003 ≈ −0.1025.
        bip = -1.104324 + 2.040527 * t_r - 1.417707 * t_r ^ 2 + 0.379003 * t_r ^ 3
        Dim dbeta_dT = 2.040527 - 2.835414 * t_r + 1.137009 * t_r ^ 2
        ' Chain rule: dβ/dTr = 2.040527 − 2.835414·Tr + 1.137009·Tr², and dividing by Tc gives the
        ' slope per kelvin.
        Dim dbip_dT = dbeta_dT / c_.Tc
        Return (bip, dbip_dT)
    End Function

    Private Function getAqH2SWaterBIP(spec1 As VolatileSpecies, spec2 As VolatileSpecies, T As Double) As (Double, Double)
        Dim bip As Double = 0
        Dim c_, w_ As VolatileSpecies
        If spec1.Name = ThermoNameList.CHEM_H2S Then
            c_ = spec1
            w_ = spec2
        Else
            c_ = spec2
            w_ = spec1
        End If

        Dim t_r = T / c_.Tc
        ' Linear in Tr, giving 0.02985 at Tr = 1, with a constant slope of 0.23426/Tc per kelvin.
        bip = -0.20441 + 0.23426 * t_r
        Dim dbeta_dT = 0.23426
        Dim dbip_dT = dbeta_dT / c_.Tc
        Return (bip, dbip_dT)
    End Function

    Private Function getNonAqH2SWaterBIP(spec1 As VolatileSpecies, spec2 As VolatileSpecies, T As Double) As (Double, Double)
        Dim bip As Double = 0
        Dim c_, w_ As VolatileSpecies
        If spec1.Name = ThermoNameList.CHEM_H2S Then
            c_ = spec1
            w_ = spec2
        Else
            c_ = spec2
            w_ = spec1
        End If

        Dim t_r = T / c_.Tc
        ' Linear in Tr, giving 0.13066 at Tr = 1, with a constant slope of −0.05965/Tc per kelvin.
        bip = 0.19031 - 0.05965 * t_r
        Dim dbeta_dT = -0.05965
        Dim dbip_dT = dbeta_dT / c_.Tc
        Return (bip, dbip_dT)
    End Function

    ''' <summary>
    ''' Name-keyed k_ij correlations that mostly compare literal names such as "Water" and "Carbon
    ''' Dioxide". The aqueous phase gives nonzero values only for water pairs. Other phase types run
    ''' an ordered chain of pair rules, then a water override.
    ''' </summary>
    Public Function getBIP(chem1 As edu.obrelia.zalbemex.multicorp.thermo.chems.VolatileSpecies, chem2 As edu.obrelia.zalbemex.multicorp.thermo.chems.VolatileSpecies, T As Double, phaseTypes As edu.obrelia.zalbemex.multicorp.thermo.phase.AbstractPhase.PhaseTypes, Optional salinity As Double = 0) As Double
        ' Compares object references: the same object gives 0, while two distinct objects with the
        ' same name continue into the rules below.
        If chem1 Is chem2 Then
            Return 0
        End If

        Dim salin As Double = salinity
        Dim bip As Double = 0

        'For single species
        If phaseTypes = edu.obrelia.zalbemex.multicorp.thermo.phase.AbstractPhase.PhaseTypes.Aqueous Then
            If chem1.Name = "Water" Or chem2.Name = "Water" Then 'if water is present
                Dim c_ As edu.obrelia.zalbemex.multicorp.thermo.chems.VolatileSpecies
                If chem1.Name = "Water" And chem2.Name = "Water" Then
                    bip = 0
                    c_ = chem1
                ElseIf chem1.Name = "Water" And chem2.Name <> "Water" Then
                    ' The water partner's C_sw replaces the salinity argument. That argument
                    ' remains only when both species are water, and that case ends at Case Else
                    ' with 0.
                    c_ = chem2
                    salin = chem1.C_sw
                Else
                    c_ = chem1
                    salin = chem2.C_sw
                End If

                ' Reduced temperature of the non-water partner.
                Dim t_r = T / c_.Tc

                Select Case c_.Name
                    Case "Nitrogen"
                        ' At zero salinity this is −1.70235 + 0.44338·Tr; for example, Tr = 3
                        ' gives −0.37221.
                        bip = -1.70235 * (1 + 0.25587 * salin ^ 0.75) + 0.44338 * (1 + 0.08126 * salin ^ 0.75) * t_r
                    Case "Carbon Dioxide"
                        ' Positive salinity selects the form with an exponential term; zero
                        ' salinity uses the same cubic as getAqCO2WaterBip.
                        If salin > 0 Then
                            bip = -0.31092 * (1 + 0.15587 * salin ^ 0.7505) + 0.2358 * (1 + 0.17837 * salin ^ 0.979) * t_r - 21.2566 * Math.Exp(-6.7222 * t_r - salin)
                        Else
                            bip = -1.104324 + 2.040527 * t_r - 1.417707 * t_r ^ 2 + 0.379003 * t_r ^ 3
                        End If
                    Case "Hydrogen Sulfide"
                        bip = -0.20441 + 0.23426 * t_r
                    Case "Methane", "Ethane", "Propane", "n-Butane"
                        ' Omega must be positive here, because Omega^(−0.1) is taken.
                        Dim p1 = 1.112 - 1.7369 * c_.Omega ^ (-0.1)
                        Dim p2 = 1.1001 + 0.836 * c_.Omega
                        Dim p3 = -0.15742 - 1.0988 * c_.Omega
                        Dim p4 = 4.7863E-13 * c_.Omega ^ 4
                        Dim p5 = 0.01438
                        Dim p6 = 0.0021547
                        bip = p1 * (1 + p4 * salin) + p2 * t_r * (1 + p5 * salin) + p3 * t_r ^ 2 * (1 + p6 * salin)
                    Case Else
                        bip = 0
                End Select
            Else
                bip = 0 'default
            End If

        Else
            ' This branch is tested first, so any pair containing CO2 never reaches the n-alkane,
            ' light-HC or pseudocomponent rules.
            If chem1.Name = "Carbon Dioxide" Or chem2.Name = "Carbon Dioxide" Then
                Dim c_ As edu.obrelia.zalbemex.multicorp.thermo.chems.VolatileSpecies
                If chem1.Name = "Carbon Dioxide" Then
                    c_ = chem2
                Else
                    c_ = chem1
                End If

                If c_.Name = "Methane" Then
                    ' Above 300 K CO2/methane uses the fixed value 0.1; at or below it, a
                    ' polynomial in methane's reduced temperature.
                    If T > 300 Then
                        bip = 0.1
                    Else
                        Dim t_r = T / c_.Tc
                        bip = 0.5219 - 0.8254 * t_r + 0.4494 * t_r ^ 3
                    End If
                ElseIf c_.Name = ThermoNameList.CHEM_N2 Then
                    bip = 0.017
                Else
                    'see Nasrifar et al 1994
                    Dim omega = c_.Omega
                    If c_.Type = VolatileSpecies.ChemType.Pseudocomponent Then
                        'use the specific gravity to calc omega per nasrifar
                        Dim c_pseudo = CType(c_, PseudoComponent)
                        ' Replaces Omega with 0.658 − exp(−MW·SG/46.027); MW 200 and SG 0.8 give
                        ' 0.658 − exp(−3.476) ≈ 0.627.
                        omega = 0.658 - Math.Exp(-1 * c_pseudo.MW * c_pseudo.SpecificGravity / 46.027)
                    End If

                    Dim t_r = T / c_.Tc
                    Dim beta_0 = 0.091 + 0.36755 * omega - 0.16122 * omega ^ 2
                    Dim beta_1 = -0.02417 - 0.35714 * omega + 0.13302 * omega ^ 2
                    ' beta_2 divides by omega, so a zero acentric factor here divides by zero.
                    Dim beta_2 = 0.00651 + 0.01032 * omega + 0.01002 / omega
                    bip = beta_0 + beta_1 * t_r + beta_2 * t_r ^ 3
                End If
            ElseIf (chem1.Name = "Methane" And chem2.Type = VolatileSpecies.ChemType.NormalAlkane) Or (chem1.Type = VolatileSpecies.ChemType.NormalAlkane And chem2.Name = "Methane") Then
                Dim c_ As edu.obrelia.zalbemex.multicorp.thermo.chems.VolatileSpecies
                If chem1.Name = "Methane" Then
                    c_ = chem2
                Else
                    c_ = chem1
                End If
                ' Above MW 282.62 a log-of-Omega form is used, which needs Omega > 0.
                If c_.MW > 282.62 Then
                    bip = -0.04633 - 0.04367 * Math.Log(c_.Omega)
                Else
                    ' Polynomial in Omega with no constant term, so Omega = 0 gives 0.
                    Dim coeffs As Double() = {-0.13409, 2.28543, -7.61455, 10.46565, -5.2351}
                    bip = 0
                    For i = 0 To 4
                        bip += coeffs(i) * c_.Omega ^ (i + 1)
                    Next i
                End If
            ElseIf (chem1.Name = "Hydrogen Sulfide" And chem2.Type = VolatileSpecies.ChemType.NormalAlkane) Or (chem1.Type = VolatileSpecies.ChemType.NormalAlkane And chem2.Name = "Hydrogen Sulfide") Then
                Dim c_ As edu.obrelia.zalbemex.multicorp.thermo.chems.VolatileSpecies
                If chem1.Name = "Hydrogen Sulfide" Then
                    c_ = chem2
                Else
                    c_ = chem1
                End If
                bip = 0.1029 - 0.1498 * c_.Omega
            ElseIf chem1.Type = VolatileSpecies.ChemType.LightHC And chem2.Type = VolatileSpecies.ChemType.LightHC Then
                ' Ethane/hexane gets a fixed value. Other light-HC pairs use 1 −
                ' (2√(Tc1·Tc2)/(Tc1+Tc2))^v; Tc 300 and 500 with v = 0.28 give about 0.0090, and
                ' equal Tc gives 0.
                If checkChemNames(chem1, chem2, {"Ethane", "Hexane"}) Then
                    bip = -0.0089
                Else
                    Dim v As Double = (chem1.Zc + chem2.Zc) / 2
                    bip = 1 - (2 * Math.Sqrt(chem1.Tc * chem2.Tc) / (chem1.Tc + chem2.Tc)) ^ v 'HaNaSoGeSeCh 3rd Ed Chapter 9 Equation 9.13
                End If
            ElseIf chem1.Type = VolatileSpecies.ChemType.Pseudocomponent Or chem2.Type = VolatileSpecies.ChemType.Pseudocomponent Then 'pseudocomp
                Dim c_ As edu.obrelia.zalbemex.multicorp.thermo.chems.VolatileSpecies = Nothing
                ' c_ stays Nothing when both species are pseudocomponents, which leaves bip at 0.
                ' Otherwise the other partner's name picks the fixed value.
                If chem1.Type = VolatileSpecies.ChemType.Pseudocomponent And chem2.Type <> VolatileSpecies.ChemType.Pseudocomponent Then
                    c_ = chem2
                ElseIf chem1.Type <> VolatileSpecies.ChemType.Pseudocomponent And chem2.Type = VolatileSpecies.ChemType.Pseudocomponent Then
                    c_ = chem1
                End If

                If c_ IsNot Nothing Then
                    Select Case c_.Name
                        Case "Nitrogen"
                            bip = 0.08
                        Case "Carbon Dioxide"
                            bip = 0.01
                        Case "Water"
                            bip = 0.5
                        Case Else
                            bip = 0
                    End Select
                End If
            Else
                bip = 0
            End If

            'Adjust values for Water in case water is present
            If chem1.Name = "Water" Or chem2.Name = "Water" Then
                Dim c_ As edu.obrelia.zalbemex.multicorp.thermo.chems.VolatileSpecies
                If chem1.Name = "Water" And chem2.Name = "Water" Then
                    bip = 0
                    c_ = chem1
                ElseIf chem1.Name = "Water" And chem2.Name <> "Water" Then
                    c_ = chem2
                Else
                    c_ = chem1
                End If

                Select Case c_.Name
                    Case "Nitrogen"
                        bip = 0.4778
                    Case "Carbon Dioxide"
                        bip = 0.1896
                    Case "Methane"
                        bip = 0.485
                    Case "Ethane"
                        bip = 0.492
                    Case "Propane"
                        bip = 0.5525
                    Case "n-Butane"
                        bip = 0.5091
                    Case "Hydrogen Sulfide"
                        Dim t_r = T / c_.Tc
                        bip = 0.19031 - 0.05965 * t_r
                End Select
            End If
        End If
        Return bip
    End Function

    Protected Overrides Sub getDeltaVals()
        ' The Peng–Robinson denominator V² + 2bV − b² factors as (V + δ1·b)(V + δ2·b) with δ = 1 ±
        ' √2.
        delta1 = 1 + Math.Sqrt(2)
        delta2 = 1 - Math.Sqrt(2)
    End Sub

    ''' <summary>
    ''' Order of precedence: custom BIP, then the UseZeroBIPs switch, equal names, phase-specific
    ''' water correlations, and finally the group-contribution estimate.
    ''' </summary>
    Public Overrides Function getBIP_k(chem1 As VolatileSpecies, chem2 As VolatileSpecies, T As Double, ptype As AbstractPhase.PhaseTypes, Optional Salinity As Double = 0) As Double
        'Use custom BIP if specified
        Dim customBIP = testForCustomBIP(chem1, chem2)
        ' Shared by the aqueous and the gas/oil branches.
        Dim h2s_names() = {ThermoNameList.CHEM_WATER, ThermoNameList.CHEM_H2S}

        If customBIP.Item1 = True Then
            Return customBIP.Item2
        ElseIf UseZeroBIPs Then
            Return 0
        ElseIf chem1.Name = chem2.Name Then
            Return 0
        Else
            ' Aqueous water/CO2 and water/H2S use the aqueous correlations, while Gas and Oil use
            ' only the non-aqueous water/H2S line. Any other pair or phase type falls through to
            ' the group-contribution estimate.
            If ptype = AbstractPhase.PhaseTypes.Aqueous Then
                Dim aq_names() = {ThermoNameList.CHEM_WATER, ThermoNameList.CHEM_CO2}

                ' Equal names have already returned 0, so passing both checks means one species is
                ' water and the other CO2.
                If aq_names.Contains(chem1.Name) AndAlso aq_names.Contains(chem2.Name) Then
                    ' aqueous phase co2 / water BIP model
                    Dim bip As Double = getAqCO2WaterBip(chem1, chem2, T, Salinity).Item1
                    Return bip

                ElseIf h2s_names.Contains(chem1.Name) AndAlso h2s_names.Contains(chem2.Name) Then
                    'Aqueoous Phase H2S/ Water BIP Model
                    Dim bip As Double = getAqH2SWaterBIP(chem1, chem2, T).Item1
                    Return bip
                End If

            ElseIf ptype = AbstractPhase.PhaseTypes.Gas OrElse ptype = AbstractPhase.PhaseTypes.Oil Then
                ' vapor phase h2s /water BIP model
                If h2s_names.Contains(chem1.Name) AndAlso h2s_names.Contains(chem2.Name) Then
                    Dim bip As Double = getNonAqH2SWaterBIP(chem1, chem2, T).Item1
                    Return bip
                End If

            End If

            'If code reaches this point, then no other special conditions/BIP models were satisfied
            'Predict BIP using the group contribution model
            Dim bip_pred = calcPredictivePengRobinsonEOSBIP(chem1, chem2, T).Item1
            ' This is 0 for any name missing from _species_groups.
            Return bip_pred
        End If
    End Function


    ''' <summary>
    ''' Returns (k_ij, dk_ij/dT) using the same decision order as getBIP_k, so the two must be
    ''' changed together. A custom BIP gets a slope of 0.
    ''' </summary>
    Public Overrides Function calc_dkijdT(chem1 As VolatileSpecies, chem2 As VolatileSpecies, T As Double, ptype As AbstractPhase.PhaseTypes) As (Double, Double)
        Dim customBIP = testForCustomBIP(chem1, chem2)
        Dim h2s_names() = {ThermoNameList.CHEM_WATER, ThermoNameList.CHEM_H2S}

        If customBIP.Item1 = True Then
            Return (customBIP.Item2, 0)
        ElseIf UseZeroBIPs Then
            Return (0, 0)
        ElseIf chem1.Name = chem2.Name Then
            Return (0, 0)
        Else
            If ptype = AbstractPhase.PhaseTypes.Aqueous Then
                Dim aq_names() = {ThermoNameList.CHEM_WATER, ThermoNameList.CHEM_CO2}

                If aq_names.Contains(chem1.Name) AndAlso aq_names.Contains(chem2.Name) Then
                    ' aqueous phase co2 / water BIP model
                    Return getAqCO2WaterBip(chem1, chem2, T, salinity)

                ElseIf h2s_names.Contains(chem1.Name) AndAlso h2s_names.Contains(chem2.Name) Then
                    'Aqueoous Phase H2S/ Water BIP Model
                    Return getAqH2SWaterBIP(chem1, chem2, T)
                End If

            ElseIf ptype = AbstractPhase.PhaseTypes.Gas OrElse ptype = AbstractPhase.PhaseTypes.Oil Then
                ' vapor phase h2s /water BIP model
                If h2s_names.Contains(chem1.Name) AndAlso h2s_names.Contains(chem2.Name) Then
                    Return getNonAqH2SWaterBIP(chem1, chem2, T)
                End If

            End If

            'If code reaches this point, then no other special conditions/BIP models were satisfied
            'Predict BIP using the group contribution model
            Return calcPredictivePengRobinsonEOSBIP(chem1, chem2, T)
        End If

    End Function

    Public Overrides Function getBIP_l(chem1 As VolatileSpecies, chem2 As VolatileSpecies) As Double
        ' The l_ij term is always 0, whatever pair is given.
        Return 0
    End Function


    Public Overrides Function get_P(T As Double, V As Double, chem As VolatileSpecies) As Double
        Dim params As Tuple(Of Double, Double) = Me.get_ab_params(T, chem)
        Dim a_ = params.Item1
        Dim b_ = params.Item2
        ' RT/(V − b) − a/(V² + 2bV − b²), where V(V+b) + b(V−b) expands to that denominator; V has
        ' to exceed b.
        Dim P_ As Double = (R * T / (V - b_)) - (a_ / ((V * (V + b_)) + (b_ * (V - b_))))
        Return P_
    End Function

    ''' <summary>
    ''' Residual enthalpy of one species at T and P. It picks a compressibility root, then evaluates
    ''' RT(Z−1) plus the logarithmic Peng–Robinson term built from a, da/dT and B = bP/(RT).
    ''' </summary>
    Public Function getEnthalpyDeparturePureComponent(T As Double, P As Double, chem As VolatileSpecies, Phase As String) As Double
        Dim z As Double
        Dim Zs_ As List(Of Double) = Me.calc_Z_single_chem(T, P, chem)
        ' With several roots, "Vapor" takes the largest Z and any other phase string takes the
        ' smallest.
        If Zs_.Count > 1 Then
            If Phase = "Vapor" Then
                z = Zs_.Max
            Else
                z = Zs_.Min
            End If
        Else
            ' Needs calc_Z_single_chem to return at least one root; an empty list fails here.
            z = Zs_(0)
        End If

        'relative moles, n_total = 1 , mol_i = 1
        'sum_ndadT = sum( n_i * n_j *(1-k_ij)sqr(a_i*a_j))
        'U_R_reduced = (T*d(a_m)/dT-a_m)/(sqrt(8)*b_m)ln(1+/-(sqrt(2)+1)B_m) 'both terms using (+) or both using (-) crossover operator
        'BM = (B*P/(R*T) for normal BMs
        Dim dadT As Double
        Dim a_ As Double, b_ As Double
        dadT = Me.get_dadT(T, chem)

        Dim params As Tuple(Of Double, Double) = Me.get_ab_params(T, chem)
        a_ = params.Item1
        b_ = params.Item2
        Dim BM_ As Double = b_ * P / (R * T)
        ' The log ratio uses the same 1 ± √2 factors as getDeltaVals.
        Dim H_R_red As Double = R * T * (z - 1) + (T * dadT - a_) / (2 * Math.Sqrt(2) * b_) * Math.Log((z + (1 + Math.Sqrt(2)) * BM_) / (z + (1 - Math.Sqrt(2)) * BM_))

        Return H_R_red

    End Function

    ''' <summary>
    ''' Returns da/dT for one species. For non-water species it differentiates the alpha chosen by
    ''' AlphaFunction, and every branch scales the slope of alpha per kelvin by the same fixed
    ''' factor and Tc²/Pc.
    ''' </summary>
    Public Overrides Function get_dadT(T As Double, chem As VolatileSpecies) As Double
        Dim alpha_ As Double, a_ As Double, omegaru As Double
        Dim t1 As Double = T / chem.Tc
        Dim Tr_ As Double = Math.Sqrt(t1)
        Dim d As Double = 1 - Tr_

        If chem.Name = ThermoNameList.CHEM_WATER Then
            a_ = (1.00095 + 0.39222 * (1 - t1) - 0.07294 * (1 - 1 / t1) + 0.00706 * (1 - t1 ^ -2)) ^ 2
            ' Derivative of f² with f as in get_ab_params; df/dTr = −0.39222 − 0.07294/Tr² +
            ' 0.01412/Tr³, and dividing by Tc converts it to per kelvin.
            alpha_ = 2 * Math.Sqrt(a_) * (-0.39222 - 0.07294 / t1 ^ 2 + 0.01412 / t1 ^ 3) / chem.Tc
        Else
            If AlphaFunction = PengRobinsonAlphaFunc.PR76 Then
                omegaru = 0.37464 + 1.54226 * chem.Omega - 0.26992 * chem.Omega ^ 2
                a_ = (1 + omegaru * (1 - Math.Sqrt(T / chem.Tc))) ^ 2
                ' For alpha = (1 + κ(1 − √Tr))², dα/dT = −κ·√alpha/√(Tc·T), which is what this
                ' square root gives.
                alpha_ = (-omegaru * Math.Sqrt(a_ / (chem.Tc * T)))

            ElseIf AlphaFunction = PengRobinsonAlphaFunc.PR78 Then
                If chem.Omega > 0.491 Then
                    omegaru = 0.379642 + 1.48503 * chem.Omega - 0.164423 * chem.Omega ^ 2 + 0.016667 * chem.Omega ^ 3
                Else
                    omegaru = 0.37464 + 1.54226 * chem.Omega - 0.26992 * chem.Omega ^ 2
                End If
                a_ = (1 + omegaru * (1 - Math.Sqrt(T / chem.Tc))) ^ 2
                alpha_ = (-omegaru * Math.Sqrt(a_ / (chem.Tc * T)))
            ElseIf AlphaFunction = PengRobinsonAlphaFunc.LiYang Then
                Dim f0, f1, n, nd As Double
                f0 = 0.1328 - 0.05052 * chem.Omega + 0.25948 * chem.Omega ^ 2
                f1 = 0.31355 + 1.86745 * chem.Omega - 0.52604 * chem.Omega ^ 2
                n = 0.81769
                nd = 1 + f1 * (1 - Math.Sqrt(t1))
                a_ = Math.Exp(f0 * (1 - t1) + n * Math.Log((nd) ^ 2))
                ' dα/dTr = α·(−f0 + n·2·nd·(−f1/(2√Tr))/nd²); the next line divides by Tc.
                alpha_ = a_ * (-f0 + n * 2 * nd * (-f1 / (2 * Math.Sqrt(t1))) / ((nd) ^ 2))
                alpha_ = alpha_ * (1 / chem.Tc)
            ElseIf AlphaFunction = PengRobinsonAlphaFunc.Twu Then
                ' Selecting Twu makes every get_dadT call for non-water species throw, including
                ' those made inside the group-contribution estimate.
                Throw New NotImplementedException
            End If
        End If

        Return 0.003160913317257199 * chem.Tc ^ 2 / chem.Pc * alpha_
    End Function


    ''' <summary>
    ''' Volume shift for a species. Non-pseudocomponents use a fixed factor times Tc/Pc·(0.25969 −
    ''' (0.29056 − 0.08775·Omega)); Omega = 0 gives a factor of −0.03087, so c is negative.
    ''' </summary>
    Public Overrides Function calc_c(spec As VolatileSpecies, temp_K As Double) As Double
        If Not TypeOf spec Is PseudoComponent Then
            Dim omega_c As Double = 0.29056 - 0.08775 * spec.Omega
            Dim c_ As Double = 0.04159975081740611 * spec.Tc / spec.Pc * (0.25969 - omega_c)
            Return c_
        Else
            ' Pseudocomponents return their stored PenelouxVolShift instead of the correlation.
            Return CType(spec, PseudoComponent).PenelouxVolShift
        End If
    End Function

End Class
End Namespace
