' Redirects the Corrsim wrapper to a second native library, mc-corrsim_legacy.dll, named through a
' .\ relative path. Each Overrides method forwards to this class's own private declarations, so an
' instance reached through a Corrsim reference still calls the legacy library. String arguments
' are declared VBByRefStr rather than LPStr, and setCompositionData takes nine arguments without
' actCoefs. A separate shared instance, returned by the shadowing getInstance, is the one bound to
' this library.
Imports System.Runtime.InteropServices
Imports edu.obrelia.zalbemex.modeling
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.util

Namespace basemodel.fortran

    ''' <summary>
    ''' Inherits Corrsim to reuse its public surface; each private declaration repeats a base entry
    ''' name but binds it to the legacy library.
    ''' </summary>
    Public Class LegacyCorrsim

        Inherits Corrsim
        'interface to dll version

        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="initData_F")>
        Private Shared Sub initData_F()
        End Sub

        ''' <summary>
        ''' Each class owns its private declarations, so the two libraries with identical entry
        ''' names can be loaded side by side in one process.
        ''' </summary>
        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="getCorrSimMajorRelease_F")>
        Private Shared Function getCorrSimMajorRelease_F() As Integer
        End Function

        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="getCorrSimMinorRelease_F")>
        Private Shared Function getCorrSimMinorRelease_F() As Integer
        End Function

        ''' <summary>
        ''' VBByRefStr passes the String by reference as an ANSI buffer and copies its contents back
        ''' into the passed variable on return. The explicit length still travels as a separate
        ''' ByVal Integer.
        ''' </summary>
        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, EntryPoint:="setCaseDirAndName_F")>
        Private Shared Sub setCaseDirAndName_F(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef casDirAndName As String, ByVal casDirAndNameLen As Integer)
        End Sub

        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, EntryPoint:="setOutputFileName_F")>
        Private Shared Sub setOutputFileName_F(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef name As String, ByVal nameLen As Integer)
        End Sub

        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, EntryPoint:="setListSeparator_F")>
        Private Shared Sub setListSeparator_F(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef sep As String, ByVal sepLen As Integer)
        End Sub

        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, EntryPoint:="setIntervalOfOutput_F")>
        Private Shared Sub setIntervalOfOutput_F(ByRef outputInterval As Integer)
        End Sub

        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="setCorrosionCaseData_F")>
        Private Shared Sub setCorrosionCaseData_F(ByRef corrosionType As Integer, ByRef temperature As Double, ByRef pressure As Double, ByRef ph As Double, ByRef nSteel As Integer)
        End Sub

        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="setTLCData_F")>
        Private Shared Sub setTLCData_F(ByRef waterCondRate As Double, ByRef condRegime As Integer, ByRef mazDropletRadius As Double)
        End Sub

        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="setFlowModelData_F")>
        Private Shared Sub setFlowModelData_F(ByRef diam As Double, ByRef co2Pressure As Double, ByRef h2sPressure As Double, ByRef hacPressure As Double, ByRef waterDen As Double, ByRef waterVisc As Double, ByRef liquidMeanVel As Double, ByRef waterFilmHeight As Double, ByRef wallShearStress As Double, ByRef flowType As Integer)
        End Sub

        ''' <summary>
        ''' Unlike the Corrsim declaration there is no actCoefs between reactionRates and
        ''' aggressionlevel. The argument position of aggressionlevel therefore differs between the
        ''' two libraries.
        ''' </summary>
        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="setCompositionData_F")>
        Private Shared Sub setCompositionData_F(ByRef numOfSpecies As Integer, ByRef specNameIndx As Integer, ByRef concentrations As Double, ByRef numOfRx As Integer, ByRef charges As Integer, ByRef diffCoef As Double, ByRef stoi As Integer, ByRef reactionRates As Double, ByRef aggressionlevel As Integer)
        End Sub

        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="setO2TransportProps_F")>
        Private Shared Sub setO2TransportProps_F(ByRef Re As Double, ByRef Sh As Double, ByRef Sc As Double)
        End Sub

        ''' <summary>
        ''' isSteadyState uses the same four-byte BOOL marshalling as in the base declaration.
        ''' </summary>
        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="setSimulationData_F")>
        Private Shared Sub setSimulationData_F(ByRef duration As Double, ByRef isSteadyState As Boolean)
        End Sub

        ''' <summary>
        ''' Only speciesOptions differs from the base form, now VBByRefStr; numofOutput stays a
        ''' ByRef Integer and the length a ByVal Integer.
        ''' </summary>
        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, EntryPoint:="setOutputOptions_F")>
        Private Shared Sub setOutputOptions_F(ByRef numofOutput As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef speciesOptions As String, ByVal speciesOptions_len As Integer)
        End Sub

        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="setOutputMode_F")>
        Private Shared Sub setOutputMode_F(ByRef outputMode As Integer)
        End Sub

        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="getSimulationTime_F")>
        Private Shared Sub getSimulationTime_F(ByRef simuTime As Double)
        End Sub

        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="getCorrosionRate_F")>
        Private Shared Sub getCorrosionRate_F(ByRef corrRate As Double)
        End Sub

        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="getSurfacePh_F")>
        Private Shared Sub getSurfacePh_F(ByRef surfacePh As Double)
        End Sub

        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="getPorosityFeCO3_F")>
        Private Shared Sub getPorosityFeCO3_F(ByRef porosityFeCO3 As Double)
        End Sub

        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="getPorosityFeS_F")>
        Private Shared Sub getPorosityFeS_F(ByRef porosityFeS As Double)
        End Sub

        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="getPorosity_F")>
        Private Shared Sub getPorosity_F(ByRef porositySurface As Double)
        End Sub

        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="getPrecipitationRateFeCO3_F")>
        Private Shared Sub getPrecipitationRateFeCO3_F(ByRef prFeCO3 As Double)
        End Sub

        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="getPrecipitationRateFeS_F")>
        Private Shared Sub getPrecipitationRateFeS_F(ByRef prFeS As Double)
        End Sub

        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="getSurfaceDistance_F")>
        Private Shared Sub getSurfaceDistance_F(ByRef distance As Double)
        End Sub

        ''' <summary>
        ''' As in the base, only the address of por is handed over, with no count.
        ''' </summary>
        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="getPorosityArray_F")>
        Private Shared Sub getPorosityArray_F(ByRef por As Double)
        End Sub

        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="runSimulation_F")>
        Private Shared Sub runSimulation_F()
        End Sub

        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="pauseSimu_F")>
        Private Shared Sub pauseSimu_F()
        End Sub

        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="continueSimu_F")>
        Private Shared Sub continueSimu_F()
        End Sub

        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="stopSimu_F")>
        Private Shared Sub stopSimu_F()
        End Sub

        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="setTraceLevel_F")>
        Private Shared Sub setTraceLevel_F(ByRef level As Integer)
        End Sub

        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="setTraceUnit_F")>
        Private Shared Sub setTraceUnit_F(ByRef unit As Integer)
        End Sub

        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="isGenOutputFile_F")>
        Private Shared Sub isGenOutputFile_F(ByRef isGenOutputFile As Integer)
        End Sub

        <DllImport(".\mc-corrsim_legacy.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="setCorrosionType_F")>
        Private Shared Sub setCorrosionType_F(ByRef t As Integer)
        End Sub

        ''' <summary>
        ''' Distinct from the instance Corrsim.getInstance returns, so code must ask this class for
        ''' it to reach the legacy library.
        ''' </summary>
        Private Shared _instance As LegacyCorrsim = New LegacyCorrsim()
        ''' <summary>
        ''' Shared functions cannot be overridden, so this hides Corrsim.getInstance; which
        ''' singleton a caller gets depends on the class named in the call.
        ''' </summary>
        Public Shared Function getInstance() As LegacyCorrsim
            Return _instance
        End Function


        ''' <summary>
        ''' Protected like the base constructor, so instances come from this class's own field
        ''' initialiser or from a subclass; it adds nothing to Corrsim's constructor.
        ''' </summary>
        Protected Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Overrides, so initData on this object reaches the legacy library whether the reference
        ''' is typed LegacyCorrsim or Corrsim; every Overrides wrapper below behaves the same way.
        ''' </summary>
        Public Overrides Sub initData()
            initData_F()
        End Sub

        ''' <summary>
        ''' Declared without As like the base, so it returns the Integer boxed in an Object. It
        ''' hides the base getter, and Corrsim.getCorrSimMajorRelease still queries mc-corrsim.dll.
        ''' </summary>
        Public Shared Function getCorrSimMajorRelease()
            Return getCorrSimMajorRelease_F()
        End Function

        Public Shared Function getCorrSimMinorRelease() As Integer
            Return getCorrSimMinorRelease_F()
        End Function

        ''' <summary>
        ''' casDirAndName is a ByVal parameter, so whatever VBByRefStr copies back lands in this
        ''' local copy and the caller's string stays as it was.
        ''' </summary>
        Public Overrides Sub setCaseDirAndName(ByVal casDirAndName As String, ByVal casDirAndNameLen As Integer)
            setCaseDirAndName_F(casDirAndName, casDirAndNameLen)
        End Sub

        ''' <summary>
        ''' Same hand-off as setCaseDirAndName: text written back by the library does not reach the
        ''' caller's name.
        ''' </summary>
        Public Overrides Sub setOutputFileName(ByVal name As String, ByVal nameLen As Integer)
            setOutputFileName_F(name, nameLen)
        End Sub

        Public Overrides Sub setListSeparator(ByVal sep As String, ByVal sepLen As Integer)
            setListSeparator_F(sep, sepLen)
        End Sub

        Public Overrides Sub setIntervalOfOutput(ByRef outputInterval As Integer)
            setIntervalOfOutput_F(outputInterval)
        End Sub

        Public Overrides Sub setCorrosionCaseData(ByRef corrosionType As Integer, ByRef temperature As Double, ByRef pressure As Double, ByRef ph As Double, ByRef nSteel As Integer)
            setCorrosionCaseData_F(corrosionType, temperature, pressure, ph, nSteel)
        End Sub

        Public Overrides Sub setTLCData(ByRef waterCondRate As Double, ByRef condRegime As Integer, ByRef mazDropletRadius As Double)
            setTLCData_F(waterCondRate, condRegime, mazDropletRadius)
        End Sub

        Public Overrides Sub setFlowModelData(ByRef diam As Double, ByRef co2Pressure As Double, ByRef h2sPressure As Double, ByRef hacPressure As Double, ByRef waterDen As Double, ByRef waterVisc As Double, ByRef liquidMeanVel As Double, ByRef waterFilmHeight As Double, ByRef wallShearStress As Double, ByRef flowType As Integer)
            setFlowModelData_F(diam, co2Pressure, h2sPressure, hacPressure, waterDen, waterVisc, liquidMeanVel, waterFilmHeight, wallShearStress, flowType)
        End Sub

        ''' <summary>
        ''' Overloads with a nine-argument signature, so it sits beside the inherited ten-argument
        ''' version instead of replacing it. A call with actCoefs resolves to the base method and
        ''' mc-corrsim.dll, and a call without it resolves here and to the legacy library.
        ''' </summary>
        Public Overloads Sub setCompositionData(ByRef numOfSpecies As Integer, ByRef specNameIndx As Integer, ByRef concentrations As Double, ByRef numOfRx As Integer, ByRef charges As Integer, ByRef diffCoef As Double, ByRef stoi As Integer, ByRef reactionRates As Double, ByRef aggressionlevel As Integer)
            setCompositionData_F(numOfSpecies, specNameIndx, concentrations, numOfRx, charges, diffCoef, stoi, reactionRates, aggressionlevel)
        End Sub

        ''' <summary>
        ''' Overloads with the same signature as the non-overridable base method, so it hides rather
        ''' than overrides it. Only a LegacyCorrsim-typed reference reaches the legacy library;
        ''' through a Corrsim reference the base version and mc-corrsim.dll run.
        ''' </summary>
        Public Overloads Sub setO2TransportProps(ByRef Re As Double, ByRef Sh As Double, ByRef Sc As Double)
            setO2TransportProps_F(Re, Sh, Sc)
        End Sub

        Public Overrides Sub setSimulationData(ByRef duration As Double, ByRef isSteadyState As Boolean)
            setSimulationData_F(duration, isSteadyState)
        End Sub

        ''' <summary>
        ''' The ByVal speciesOptions is handed to the VBByRefStr declaration, so any copied-back
        ''' text stays in this wrapper's parameter.
        ''' </summary>
        Public Overrides Sub setOutputOptions(ByRef numofOutput As Integer, ByVal speciesOptions As String, ByVal speciesOptions_len As Integer)
            setOutputOptions_F(numofOutput, speciesOptions, speciesOptions_len)
        End Sub

        Public Overrides Sub setOutputMode(ByRef outputMode As Integer)
            setOutputMode_F(outputMode)
        End Sub

        ''' <summary>
        ''' The getters from here on mirror the base ones and differ only in library: each passes
        ''' the caller's variable by address to the legacy entry point.
        ''' </summary>
        Public Overrides Sub getSimulationTime(ByRef simuTime As Double)
            getSimulationTime_F(simuTime)
        End Sub

        Public Overrides Sub getCorrosionRate(ByRef corrRate As Double)
            getCorrosionRate_F(corrRate)
        End Sub

        Public Overrides Sub getSurfacePh(ByRef surfacePh As Double)
            getSurfacePh_F(surfacePh)
        End Sub

        Public Overrides Sub getPorosityFeCO3(ByRef porosityFeCO3 As Double)
            getPorosityFeCO3_F(porosityFeCO3)
        End Sub

        Public Overrides Sub getPorosityFeS(ByRef porosityFeS As Double)
            getPorosityFeS_F(porosityFeS)
        End Sub

        Public Overrides Sub getPorosity(ByRef porositySurface As Double)
            getPorosity_F(porositySurface)
        End Sub

        Public Overrides Sub getPrecipitationRateFeCO3(ByRef prFeCO3 As Double)
            getPrecipitationRateFeCO3_F(prFeCO3)
        End Sub

        Public Overrides Sub getPrecipitationRateFeS(ByRef prFeS As Double)
            getPrecipitationRateFeS_F(prFeS)
        End Sub

        Public Overrides Sub getSurfaceDistance(ByRef distance As Double)
            getSurfaceDistance_F(distance)
        End Sub

        Public Overrides Sub getPorosityArray(ByRef por As Double)
            getPorosityArray_F(por)
        End Sub

        ''' <summary>
        ''' Blocks for as long as the legacy runSimulation_F does; pauseSimu, continueSimu and
        ''' stopSimu likewise forward with no arguments.
        ''' </summary>
        Public Overrides Sub runSimulation()
            runSimulation_F()
        End Sub

        Public Overrides Sub pauseSimu()
            pauseSimu_F()
        End Sub

        Public Overrides Sub continueSimu()
            continueSimu_F()
        End Sub

        Public Overrides Sub stopSimu()
            stopSimu_F()
        End Sub

        Public Overrides Sub setTraceLevel(ByRef level As Integer)
            setTraceLevel_F(level)
        End Sub

        Public Overrides Sub setTraceUnit(ByRef unit As Integer)
            setTraceUnit_F(unit)
        End Sub

        ''' <summary>
        ''' The flag is passed by address, as in the base class.
        ''' </summary>
        Public Overrides Sub isGenOutputFile(ByRef isGenOutputFile As Integer)
            isGenOutputFile_F(isGenOutputFile)
        End Sub

        ''' <summary>
        ''' Together with setCorrosionCaseData this gives two routes for setting the corrosion type,
        ''' both going to the legacy library.
        ''' </summary>
        Public Overrides Sub setCorrosionType(ByRef t As Integer)
            setCorrosionType_F(t)
        End Sub

    End Class
End Namespace
