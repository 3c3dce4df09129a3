' Extends the composition model with a solubility step that runs before the base calculation and
' decides which CO2, H2S and water-vapour values the model uses. calculating calls calcSolubility.
' When the RUN_MULTIFLASH parameter is Yes, it derives N2 as the pressure remainder, builds
' component and feed strings from gas-content parameters through nameHashmap, and sets
' mUseMultiflashSolubility. The get_specs and assignH2OGasContent overrides then read that flag.
' For corrosion type 4 the class also renumbers active species and rebuilds the reaction list.
' H2OMoleFraction is a separate correlation that solves a cubic from the case temperature and
' partial pressures.
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalenum
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.globalresources.NameList
Imports Trace = System.Diagnostics.Trace
Imports edu.obrelia.zalbemex.util.units
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.multicorp.adjustment
Imports System.Collections
Imports System.Collections.Generic
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.util
Imports edu.obrelia.zalbemex.multicorp.chemistry
Imports edu.obrelia.zalbemex.multicorp.condensation
Imports edu.obrelia.zalbemex.multicorp.composition

Namespace supercorp
Public Class SupercorpChemistry
    Inherits CompositionModel
    ''' <summary>
    ''' Name of the Yes/No parameter that calcSolubility checks before it tries the flash path.
    ''' </summary>
    Public Const RUN_MULTIFLASH As String = "Run Multiflash"
    ''' <summary>
    ''' Order matters here. Index 0 must be water, which calcMultiflashSolubility forces to amount
    ''' 1. Index 1 must be N2, which calcN2ForMultiflash skips along with water when summing. Every
    ''' entry must also be a key in nameHashmap.
    ''' </summary>
    Dim multiflashNames() As String = {"water", "N2", "CO2", "H2S", "CH4", "Ethane", "Propane", "Butane", "Pentane", "Hexane", "Heptane", "Octane"}
    ''' <summary>
    ''' Maps each name in multiflashNames to the parameter name that holds its gas content;
    ''' makeNameMap fills it from the constructor.
    ''' </summary>
    Dim nameHashmap As Hashtable = New Hashtable()
    Private Shared water_content As String = "Water Content"

    Public Sub New()
        Me.mModelName = NameList.MODEL_NAME_SUPERCORPCHEMISTRY
        ' Must not run twice on one instance, because Hashtable.Add throws on a duplicate key.
        Me.makeNameMap()
    End Sub

    Public Overrides Function getCorrosionType() As Double
        Return 3
    End Function

    Private Property mMFThcond As Double
    Private Property mMFCp As Double

    ''' <summary>
    ''' Unlike MICComposition.newClone, this copy also carries over mTempSpeciesConcentration and
    ''' mState from the source.
    ''' </summary>
    Public Overrides Function newClone(ByRef corrCase As AbstractModel) As AbstractModel
        Dim c As SupercorpChemistry = New SupercorpChemistry

        If (corrCase Is Nothing) Then
            c.setCorrosionCase(getCorrosionCase)
        Else
            c.setCorrosionCase(corrCase)
        End If

        c.mTempSpeciesConcentration = Me.mTempSpeciesConcentration
        c.mState = Me.mState
        Return c
    End Function

    ''' <summary>
    ''' Water and N2 map to literal parameter names; the other gases map to NameList constants.
    ''' </summary>
    Public Sub makeNameMap()
        nameHashmap.Add("water", "Water Content")
        nameHashmap.Add("CO2", NameList.CO2_GAS_CONTENT)
        nameHashmap.Add("H2S", NameList.H2S_GAS_CONTENT)
        nameHashmap.Add("N2", "N2 Multiflash Gas Content")
        nameHashmap.Add("CH4", NameList.CH4_GAS_CONTENT)
        nameHashmap.Add("Ethane", NameList.C2H6_GAS_CONTENT)
        nameHashmap.Add("Propane", NameList.C3H8_GAS_CONTENT)
        nameHashmap.Add("Butane", NameList.C4H10_GAS_CONTENT)
        nameHashmap.Add("Pentane", NameList.C5H12_GAS_CONTENT)
        nameHashmap.Add("Hexane", NameList.C6H14_GAS_CONTENT)
        nameHashmap.Add("Heptane", NameList.C7H16_GAS_CONTENT)
        nameHashmap.Add("Octane", NameList.C8H18_GAS_CONTENT)
    End Sub

    ''' <summary>
    ''' A plain Hashtable lookup: a name that makeNameMap did not add yields Nothing rather than an
    ''' exception.
    ''' </summary>
    Public Function mapName(ByRef multiflashName As String) As String
        Return nameHashmap(multiflashName)
    End Function

    ''' <summary>
    ''' calcSolubility runs first, so mUseMultiflashSolubility is decided before MyBase.calculating
    ''' runs. The overridden get_specs_CO2l, get_specs_H2Sl and assignH2OGasContent read that flag.
    ''' </summary>
    Public Overrides Sub calculating()
        calcSolubility()
        MyBase.calculating()
    End Sub


    Public Overrides Function getDescId() As String
        Return DESC_SUPERCORPCHEMISTRY
    End Function

    Public Sub calcSolubility()
        ' The flag becomes True only if calcMultiflashSolubility returns normally. Any exception
        ' is logged and turned into the fallback, so the calculation goes on with the base
        ' solubility instead of failing.
        If Me.getParameter(RUN_MULTIFLASH).getValue() = AbstractModel.YesNo.Yes Then
            Try
                Me.calcMultiflashSolubility()
                Me.mUseMultiflashSolubility = True
            Catch ex As Exception
                Trace.WriteLine("Warning: Multiflash can not be run, using Supercorp flash calculation")
                Me.mUseMultiflashSolubility = False
            End Try
        Else
            Me.mUseMultiflashSolubility = False
        End If

    End Sub

    ''' <summary>
    ''' Makes N2 the balance gas: total pressure minus the bar partial pressures of CO2 through
    ''' Octane (indices 2 onward, skipping water and N2). Example: a total of 10 with CO2 at 2, H2S
    ''' at 0.5, CH4 at 5 and the rest at 0 gives N2 = 10 - 7.5 = 2.5.
    ''' </summary>
    Public Sub calcN2ForMultiflash()
        Dim sum As Double = 0
        Dim i As Integer
        For i = 2 To (multiflashNames.Length - 1)
            Dim currVal As Double = Me.getParameter(mapName(multiflashNames(i))).getModelValue(Unit.BAR, False)
            sum = sum + currVal
        Next
        Dim p As Double = mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE).getDoubleValue
        Dim n2 As Parameter = Me.getParameter("N2 Multiflash Gas Content")
        n2.setDependingParamName(NameList.TOTAL_PRESSURE)
        n2.setValue((p - sum), True, True, False, False)

    End Sub

    ''' <summary>
    ''' N2 is recomputed first so that the fraction read for it in the loop reflects the current
    ''' total pressure. Each component adds its name to components and its fraction to amounts;
    ''' water always gets amount 1 instead of its parameter value.
    ''' </summary>
    Public Sub calcMultiflashSolubility()
        Dim i As Integer
        Dim components As String = ""
        Dim amounts As String = ""
        Dim composition As ArrayList = New ArrayList()
        Dim numLoop As ArrayList = New ArrayList()
        Dim currloop As Integer = 0
        calcN2ForMultiflash()
        For i = 0 To (multiflashNames.Length - 1)
            Dim currVal As Double = Me.getParameter(mapName(multiflashNames(i))).getModelValue(Unit.FRACTION, False)
            If i = 0 Then currVal = 1
            components = components + " " + multiflashNames(i)
            amounts = amounts + " " + CStr(currVal)
            composition.Add((currVal))
            numLoop.Add(i + 1)
            currloop = currloop + 1
        Next

        ' Each item was added with a leading space, so both strings have a double space after the
        ' keyword. Example: components  water N2 CO2 ... ; and amount  1 followed by the N2
        ' fraction, then the CO2 fraction and so on.
        Dim compCmd As String = "components " + components + " ;"
        Dim feedCmd As String = "amount " + amounts + ";"



        Dim temper As Double = mCorrosionCase.getParameter(NameList.TEMPERATURE).getModelValue(Unit.KELVIN, False)
        Dim press As Double = mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE).getDoubleValue
        ' Temperature goes in as kelvin and pressure as TOTAL_PRESSURE's stored value, appending
        ' for example temp 323.15;press 10; to the feed string.
        feedCmd = feedCmd + " temp " + CStr(temper) + ";press " + CStr(press) + ";"

        Dim vapor As Integer() = New Integer(1) {}
        Dim aqueous As Integer() = New Integer(1) {}

        Try

        Catch ex As Exception
            ' Failures are logged with their stack trace and rethrown, so calcSolubility catches
            ' them and picks the fallback.
            Trace.WriteLine(ex.Message + vbCrLf + ex.StackTrace)
            Throw ex
        End Try

    End Sub


    ''' <summary>
    ''' Acts only for corrosion type 4. It rebuilds mNameIndex over species slots 0 to 19, giving
    ''' consecutive 1-based numbers to species with positive mTempSpeciesConcentration, plus Fe2
    ''' even at zero. The four sulfide slots always get 0. Example: positive slots 0, 3 and 5, with
    ''' Fe2 at zero in slot 7, get numbers 1, 2, 3 and 4, and mSpecSize becomes 4. Other types leave
    ''' mNameIndex and mSpecSize untouched.
    ''' </summary>
    Public Overrides Sub adjustSpecies()
        Try
            Dim index As Integer = 0
            Dim Fe2Index As Integer = System.Array.IndexOf(WATER_SPECS_LIST, WATER_SPEC_FE2)
            Dim h2sIndex As Integer = System.Array.IndexOf(WATER_SPECS_LIST, WATER_SPEC_H2S)
            Dim hsIndex As Integer = System.Array.IndexOf(WATER_SPECS_LIST, WATER_SPEC_HS)
            Dim s2Index As Integer = System.Array.IndexOf(WATER_SPECS_LIST, WATER_SPEC_S2)
            Dim h2shsSIndex As Integer = System.Array.IndexOf(WATER_SPECS_LIST, WATER_SPEC_H2S_HS_S)
            Dim CorrosionTypeIndex As Integer = Me.getCorrosionCase().getParameterByName(NameList.CORROSION_TYPE).getIntegerValue()

            If CorrosionTypeIndex = 4 Then

                For i As Integer = 0 To 19
                    ' Resetting first makes excluded species end with 0 rather than a number left
                    ' from an earlier call.
                    mNameIndex(i) = 0
                    If i = h2sIndex Or i = hsIndex Or i = s2Index Or i = h2shsSIndex Then
                        Continue For
                    End If
                    ' Negative concentrations are excluded; Fe2 gets a slot even when its
                    ' concentration is zero.
                    If mTempSpeciesConcentration(i) > 0 Or (mTempSpeciesConcentration(i) = 0 And i = Fe2Index) Then
                        index = index + 1
                        mNameIndex(i) = index
                    End If
                Next
                mSpecSize = index
                Trace.WriteLine("The species' index was adjusted successfully.")
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' For corrosion type 4 the list is emptied and refilled in a fixed order: H2ODecomposition,
    ''' H2CO3Hy, C02Ca, C02Bi, then HAC_ha only when the HAc concentration is positive. Rates are
    ''' computed for each reaction only after the list is complete. Other types leave mReactions as
    ''' it was.
    ''' </summary>
    Public Overrides Sub adjustReactions()
        Dim CorrosionTypeIndex As Integer = Me.getCorrosionCase().getParameterByName(NameList.CORROSION_TYPE).getIntegerValue()

        If CorrosionTypeIndex = 4 Then
            If mReactions Is Nothing Then
                mReactions = New List(Of Chemistry.Reaction)()
            End If

            mReactions.Clear()
            mReactions.Add(New Chemistry.H2ODecomposition(Me))
            mReactions.Add(New Chemistry.H2CO3Hy(Me))
            mReactions.Add(New Chemistry.C02Ca(Me))
            mReactions.Add(New Chemistry.C02Bi(Me))

            If mTempSpeciesConcentration(Array.IndexOf(WATER_SPECS_LIST, WATER_SPEC_HAC)) > 0 Then
                mReactions.Add(New Chemistry.HAC_ha(Me))
            End If

            For i As Integer = 0 To mReactions.Count - 1
                mReactions(i).calculateReactionRates()
            Next
        End If

    End Sub



    ''' <summary>
    ''' Builds three-component mixing terms from the case's partial pressures. yO holds pCO2/press,
    ''' pH2O/press and the remainder; for example, press 10, pCO2 1, pH2S 0.5 and pH2O 0.1 give 0.1,
    ''' 0.01 and 0.84. volumebalance is the sum of yO(i)*yO(j)*coef(i,j), y is the yO-weighted sum
    ''' of Vm, and partialP(j) is the yO-weighted column sum of coef. These feed a cubic whose root
    ''' drives two exponentiated log terms and the returned value.
    ''' </summary>
    Public Function H2OMoleFraction() As Double
        'These constant depend on the concentration of the CO2. Correlations need to 
        '     be developed in order to calculate these constants, but for now they are constants.

        Dim t As Double = mCorrosionCase.getParameter(NameList.TEMPERATURE).getModelValue(Unit.KELVIN, False)
        Dim t2 As Double = mCorrosionCase.getParameter(NameList.TEMPERATURE).getModelValue(Unit.CELSIUS, False)
        Dim press As Double = mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE).getModelValue(Unit.BAR, False)

        Dim pCO2 As Double = mCorrosionCase.getParameter(NameList.CO2_GAS_CONTENT).getModelValue(Unit.BAR, False)
        Dim pH2S As Double = mCorrosionCase.getParameter(NameList.H2S_GAS_CONTENT).getModelValue(Unit.BAR, False)
        Dim pH2O As Double = mCorrosionCase.getParameter(NameList.H2O_GAS_CONTENT).getModelValue(Unit.BAR, False)
        Dim pN2 As Double = 1


        Dim VmCO2 As Double = 18.18
        Dim VmH2S As Double = 27.8


        Dim bCO2 As Double = 7.89 * (10 ^ 7)
        Dim bH2S As Double
        bH2S = 7.54 * (10 ^ 7) - 413 * 100 * t

        Dim numGas = 3
        Dim i As Integer
        Dim j As Integer
        ' The arrays are sized 0 to 3 but used from index 1, so slot 0 stays zero.
        Dim b(3) As Double
        Dim Vm(3) As Double
        Dim yO(3) As Double
        Dim partialP(3) As Double
        Dim coef(3, 3) As Double

        ' The diagonal of coef is b. Off-diagonal entries are geometric means sqrt(b(i)*b(j)),
        ' except the (1,2) and (2,1) pair, which is set to bCO2.
        b(1) = bH2S
        b(2) = pN2
        b(3) = 3.2186791E+7
        coef(1, 2) = bCO2
        coef(2, 1) = bCO2
        coef(2, 3) = (b(2) * b(3)) ^ 0.5
        coef(3, 2) = (b(2) * b(3)) ^ 0.5
        coef(1, 3) = (b(3) * b(1)) ^ 0.5
        coef(3, 1) = (b(3) * b(1)) ^ 0.5
        coef(1, 1) = b(1)
        coef(2, 2) = b(2)
        coef(3, 3) = b(3)
        Vm(1) = VmH2S
        Vm(2) = VmCO2
        Vm(3) = 21.28
        yO(1) = pCO2 / press
        yO(2) = pH2O / press
        yO(3) = (press - pCO2 - pH2S - pH2O) / press

        ' volume balance
        Dim volumebalance As Double = 0
        ' sum
        Dim y As Double = 0

        For i = 1 To numGas
            For j = 1 To numGas
                volumebalance = volumebalance + yO(i) * yO(j) * coef(i, j)
            Next j
            y = y + (yO(i) * Vm(i))
        Next i

        For j = 1 To numGas
            partialP(j) = 0
        Next j

        For j = 1 To numGas
            For i = 1 To numGas
                partialP(j) = partialP(j) + yO(i) * coef(i, j)
            Next i
        Next j


        ' Each value is 10 raised to a polynomial in the Celsius temperature t2; at 0 °C, vH2O is
        ' 10^1.169, about 14.8.
        Dim vH2S As Double = (10 ^ (-2.209 + 3.097 * 10 ^ (-2) * t2 - 1.098 * 10 ^ (-4) * t2 ^ 2 + 2.048 * 10 ^ (-7) * t2 ^ 3))
        Dim vH2O As Double = (10 ^ (1.169 + 1.368 * 10 ^ (-2) * t2 - 5.38 * 10 ^ (-5) * t2 ^ 2))
        Dim vCO2 As Double = (10 ^ (1.189 + 1.304 * 10 ^ (-2) * t2 - 5.446 * 10 ^ (-5) * t2 ^ 2))


        Dim vCO2wL As Double

        'This is the specified volume of CO2 at infinite dilution in water, according to Duan, et al 2006, Predicting P(rho*T*x) aqueos mixtures
        vCO2wL = 18.1
        Dim vN2wL As Double = 32.6
        Dim vH2SwL As Double = 32.6

        Dim vO As Double = 32

        Dim zN2 As Double = 1

        Dim afluid As Double
        Dim bfluid As Double
        Dim cfluid As Double


        Dim Rgas As Double = 83.1447

        ' yO and these coefficients divide by press and pCO2, so both must be nonzero.
        afluid = -Rgas * t / pCO2
        bfluid = -(Rgas * t * VmH2S / pCO2 - volumebalance / (pCO2 * t ^ (1 / 2)) + y ^ 2)
        cfluid = -volumebalance * y / (pCO2 * t ^ (1 / 2))

        ' zN2 starts at 1, so the divisions leave the coefficients unchanged; the root returned by
        ' cubicV then replaces zN2.
        zN2 = flashCalculation.cubicV(afluid / zN2, bfluid / zN2, cfluid / zN2)

        Dim fCO2 As Double
        Dim fH2S As Double

        fCO2 = Math.Log(zN2 / (zN2 - y)) + VmH2S / (zN2 - y) - 2 * partialP(1) / (Rgas * t ^ (3 / 2) * y) * Math.Log((zN2 + y) / (zN2)) + ((volumebalance * VmH2S) / (Rgas * t ^ (3 / 2) * y ^ 2)) * (Math.Log((zN2 + y) / (zN2)) - (y / (zN2 + y))) - Math.Log((press * zN2) / (Rgas * t))
        fH2S = Math.Log(zN2 / (zN2 - y)) + VmCO2 / (zN2 - y) - 2 * partialP(2) / (Rgas * t ^ (3 / 2) * y) * Math.Log((zN2 + y) / (zN2)) + ((volumebalance * VmCO2) / (Rgas * t ^ (3 / 2) * y ^ 2)) * (Math.Log((zN2 + y) / (zN2)) - (y / (zN2 + y))) - Math.Log((press * zN2) / (Rgas * t))
        ' The log-form sums are exponentiated into multiplicative factors used below.
        fCO2 = Math.Exp(fCO2)
        fH2S = Math.Exp(fH2S)

        Dim zH2OG = vH2S / (fH2S * press) * Math.Exp((pCO2 - 1) * vCO2wL / (Rgas * t))

        ' This part is the modification to that solubility to see if it helps better describe the experimental solubility seen in
        ' Dubessy et al. and Song et al. 1982 (Z. Solution Chemistry, Vol 11, No. 3)
        Dim zH2OL As Double

        ' Below 31.1 °C with a root under 94, the vH2O correlation is used; otherwise vCO2 is
        ' used. For example, 25 °C with a root of 50 takes the first branch, while 40 °C takes the
        ' second whatever the root.
        If (t2 < 31.1) And (zN2 < 94) Then
            zH2OL = fCO2 * press / (55.508 * vH2O) * Math.Exp(-(pCO2 - 1) * vN2wL / (Rgas * t))
        Else
            zH2OL = fCO2 * press / (55.508 * vCO2) * Math.Exp(-(pCO2 - 1) * vN2wL / (Rgas * t))
        End If


        Dim xCO2 As Double
        xCO2 = (1 - zH2OL) / (1 / zH2OG - zH2OL)

        xCO2 = (1 - zH2OL * yO(3)) / (1 - zH2OL * zH2OG) * zH2OG

        Return xCO2

    End Function

    ''' <summary>
    ''' Divides by 0.018, so a fraction of 0.009 gives 0.5.
    ''' </summary>
    Private Function convertMolFractionToMolPerLiter(ByVal fraction As Double)
        Return fraction / 0.018000000000000002
    End Function

    ''' <summary>
    ''' Returns mCO2Concentration when the flash path succeeded, and the base value otherwise.
    ''' </summary>
    Protected Overrides Function get_specs_CO2l() As Double
        If Me.mUseMultiflashSolubility Then
            Return mCO2Concentration
        Else
            Return MyBase.get_specs_CO2l
        End If
    End Function

    ''' <summary>
    ''' Same switch as get_specs_CO2l, using mH2SConcentration.
    ''' </summary>
    Protected Overrides Function get_specs_H2Sl() As Double
        If mUseMultiflashSolubility Then
            Return mH2SConcentration
        Else
            Return MyBase.get_specs_H2Sl
        End If
    End Function

    ''' <summary>
    ''' mH2OGasContent is a fraction scaled to mol percent, so 0.02 is stored as 2; without a flash
    ''' result the base assignment runs instead.
    ''' </summary>
    Public Overrides Sub assignH2OGasContent()
        If Me.mUseMultiflashSolubility Then
            Dim p As Parameter = Me.getParameter(NameList.H2O_GAS_CONTENT)
            p.setValue(Me.mH2OGasContent * 100, Unit.MOL_PERCENTAGE, True, True)
        Else
            MyBase.assignH2OGasContent()
        End If
    End Sub
End Class
End Namespace
