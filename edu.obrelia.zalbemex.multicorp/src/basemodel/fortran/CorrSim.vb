' Wraps the native corrosion simulator in mc-corrsim.dll behind one shared instance: each public
' method forwards its arguments unchanged to a matching private P/Invoke declaration. Results come
' back through ByRef parameters that the native routine writes into. The wrapper keeps no
' simulation state of its own, so whatever the set calls establish is held on the native side
' between calls. Instance methods are Overridable so a subclass can point them at another library;
' the Shared release getters and setO2TransportProps are not, and they stay bound to this DLL.
Imports System.Runtime.InteropServices
Imports edu.obrelia.zalbemex.modeling
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.util

Namespace basemodel.fortran
''' <summary>
''' The private declarations share their entry names with LegacyCorrsim's, so the library file named
''' in each DllImport is all that decides which DLL a call reaches.
''' </summary>
Public Class Corrsim
    'interface to dll version

    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="initData_F")>
    Private Shared Sub initData_F()
    End Sub

    ''' <summary>
    ''' Without ExactSpelling, a CharSet.Auto declaration lets the runtime probe a W- or A-suffixed
    ''' entry name before the exact one. SetLastError keeps the native error code readable through
    ''' Marshal.GetLastWin32Error afterwards.
    ''' </summary>
    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="getCorrSimMajorRelease_F")>
    Private Shared Function getCorrSimMajorRelease_F() As Integer
    End Function

    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="getCorrSimMinorRelease_F")>
    Private Shared Function getCorrSimMinorRelease_F() As Integer
    End Function

    ''' <summary>
    ''' LPStr hands the native side a temporary null-terminated ANSI copy, so nothing written there
    ''' reaches the .NET string. The length is a separate ByVal Integer that is never derived from
    ''' the string here, so the caller must pass a matching value.
    ''' </summary>
    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, EntryPoint:="setCaseDirAndName_F")>
    Private Shared Sub setCaseDirAndName_F(<MarshalAs(UnmanagedType.LPStr)> ByVal casDirAndName As String, ByVal casDirAndNameLen As Integer)
    End Sub

    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, EntryPoint:="setOutputFileName_F")>
    Private Shared Sub setOutputFileName_F(<MarshalAs(UnmanagedType.LPStr)> ByVal name As String, ByVal nameLen As Integer)
    End Sub

    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, EntryPoint:="setListSeparator_F")>
    Private Shared Sub setListSeparator_F(<MarshalAs(UnmanagedType.LPStr)> ByVal sep As String, ByVal sepLen As Integer)
    End Sub

    ''' <summary>
    ''' ByRef gives the native routine the address of the value. The same holds for every numeric
    ''' argument in this class except the ByVal string lengths.
    ''' </summary>
    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, EntryPoint:="setIntervalOfOutput_F")>
    Private Shared Sub setIntervalOfOutput_F(ByRef outputInterval As Integer)
    End Sub

    ''' <summary>
    ''' The native side sees these five scalars only by position, so reordering parameters here
    ''' without a matching library change mixes them up.
    ''' </summary>
    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="setCorrosionCaseData_F")>
    Private Shared Sub setCorrosionCaseData_F(ByRef corrosionType As Integer, ByRef temperature As Double, ByRef pressure As Double, ByRef ph As Double, ByRef nSteel As Integer)
    End Sub

    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="setTLCData_F")>
    Private Shared Sub setTLCData_F(ByRef waterCondRate As Double, ByRef condRegime As Integer, ByRef mazDropletRadius As Double)
    End Sub

    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="setFlowModelData_F")>
    Private Shared Sub setFlowModelData_F(ByRef diam As Double, ByRef co2Pressure As Double, ByRef h2sPressure As Double, ByRef hacPressure As Double, ByRef waterDen As Double, ByRef waterVisc As Double, ByRef liquidMeanVel As Double, ByRef waterFilmHeight As Double, ByRef wallShearStress As Double, ByRef flowType As Integer)
    End Sub

    ''' <summary>
    ''' The library gets one address per argument, with counts such as numOfSpecies and numOfRx
    ''' passed beside the value addresses. This form has ten parameters including actCoefs, one more
    ''' than LegacyCorrsim's declaration.
    ''' </summary>
    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="setCompositionData_F")>
    Private Shared Sub setCompositionData_F(ByRef numOfSpecies As Integer, ByRef specNameIndx As Integer, ByRef concentrations As Double, ByRef numOfRx As Integer, ByRef charges As Integer, ByRef diffCoef As Double, ByRef stoi As Integer, ByRef reactionRates As Double, ByRef actCoefs As Double, ByRef aggressionlevel As Integer)
    End Sub

    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="setO2TransportProps_F")>
    Private Shared Sub setO2TransportProps_F(ByRef Re As Double, ByRef Sh As Double, ByRef Sc As Double)
    End Sub

    ''' <summary>
    ''' By default a ByRef Boolean is marshalled as a pointer to a four-byte Win32 BOOL, where zero
    ''' means False.
    ''' </summary>
    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="setSimulationData_F")>
    Private Shared Sub setSimulationData_F(ByRef duration As Double, ByRef isSteadyState As Boolean)
    End Sub

    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, EntryPoint:="setOutputOptions_F")>
    Private Shared Sub setOutputOptions_F(ByRef numofOutput As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal speciesOptions As String, ByVal speciesOptions_len As Integer)
    End Sub

    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="setOutputMode_F")>
    Private Shared Sub setOutputMode_F(ByRef outputMode As Integer)
    End Sub

    ''' <summary>
    ''' Result getters are Subs: the native routine writes through the ByRef address, and the
    ''' caller's variable holds the value once the call returns.
    ''' </summary>
    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="getSimulationTime_F")>
    Private Shared Sub getSimulationTime_F(ByRef simuTime As Double)
    End Sub

    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="getCorrosionRate_F")>
    Private Shared Sub getCorrosionRate_F(ByRef corrRate As Double)
    End Sub

    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="getSurfacePh_F")>
    Private Shared Sub getSurfacePh_F(ByRef surfacePh As Double)
    End Sub

    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="getPorosityFeCO3_F")>
    Private Shared Sub getPorosityFeCO3_F(ByRef porosityFeCO3 As Double)
    End Sub

    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="getPorosityFeS_F")>
    Private Shared Sub getPorosityFeS_F(ByRef porosityFeS As Double)
    End Sub

    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="getPorosity_F")>
    Private Shared Sub getPorosity_F(ByRef porositySurface As Double)
    End Sub

    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="getPrecipitationRateFeCO3_F")>
    Private Shared Sub getPrecipitationRateFeCO3_F(ByRef prFeCO3 As Double)
    End Sub

    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="getPrecipitationRateFeS_F")>
    Private Shared Sub getPrecipitationRateFeS_F(ByRef prFeS As Double)
    End Sub

    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="getSurfaceDistance_F")>
    Private Shared Sub getSurfaceDistance_F(ByRef distance As Double)
    End Sub

    ''' <summary>
    ''' Only the address of por is passed and no element count goes with it, so the library alone
    ''' decides how many values follow that address.
    ''' </summary>
    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="getPorosityArray_F")>
    Private Shared Sub getPorosityArray_F(ByRef por As Double)
    End Sub

    ''' <summary>
    ''' The four run control entry points take no arguments and return nothing, so no success or
    ''' failure comes back through them.
    ''' </summary>
    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="runSimulation_F")>
    Private Shared Sub runSimulation_F()
    End Sub

    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="pauseSimu_F")>
    Private Shared Sub pauseSimu_F()
    End Sub

    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="continueSimu_F")>
    Private Shared Sub continueSimu_F()
    End Sub

    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="stopSimu_F")>
    Private Shared Sub stopSimu_F()
    End Sub

    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="setTraceLevel_F")>
    Private Shared Sub setTraceLevel_F(ByRef level As Integer)
    End Sub

    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="setTraceUnit_F")>
    Private Shared Sub setTraceUnit_F(ByRef unit As Integer)
    End Sub

    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="isGenOutputFile_F")>
    Private Shared Sub isGenOutputFile_F(ByRef isGenOutputFile As Integer)
    End Sub

    <DllImport("mc-corrsim.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="setCorrosionType_F")>
    Private Shared Sub setCorrosionType_F(ByRef t As Integer)
    End Sub


    ''' <summary>
    ''' Created once during type initialisation and returned by every getInstance call;
    ''' LegacyCorrsim keeps its own instance in a separate field.
    ''' </summary>
    Private Shared _instance As Corrsim = New Corrsim()
    ''' <summary>
    ''' Shared and therefore not overridable: Corrsim.getInstance yields the object bound to
    ''' mc-corrsim.dll even when LegacyCorrsim is also in use.
    ''' </summary>
    Public Shared Function getInstance() As Corrsim
        Return _instance
    End Function


    ''' <summary>
    ''' Protected blocks construction from outside while still serving as LegacyCorrsim's base
    ''' constructor.
    ''' </summary>
    Protected Sub New()
        ' Empty constructor for singletone class
    End Sub

    ''' <summary>
    ''' Overridable, so a LegacyCorrsim held through a Corrsim reference still forwards to its own
    ''' library; every Overridable wrapper here follows the same pattern.
    ''' </summary>
    Public Overridable Sub initData()
        initData_F()
    End Sub

    ''' <summary>
    ''' Without an As clause the function returns Object, so the Integer comes back boxed. Being
    ''' Shared, it queries mc-corrsim.dll whichever instance is in use.
    ''' </summary>
    Public Shared Function getCorrSimMajorRelease()
        Return getCorrSimMajorRelease_F()
    End Function


    Public Shared Function getCorrSimMinorRelease() As Integer
        Return getCorrSimMinorRelease_F()
    End Function

    ''' <summary>
    ''' Both arguments pass straight through, and the length is never checked against
    ''' casDirAndName.Length.
    ''' </summary>
    Public Overridable Sub setCaseDirAndName(ByVal casDirAndName As String, ByVal casDirAndNameLen As Integer)
        setCaseDirAndName_F(casDirAndName, casDirAndNameLen)
    End Sub

    Public Overridable Sub setOutputFileName(ByVal name As String, ByVal nameLen As Integer)
        setOutputFileName_F(name, nameLen)
    End Sub

    Public Overridable Sub setListSeparator(ByVal sep As String, ByVal sepLen As Integer)
        setListSeparator_F(sep, sepLen)
    End Sub

    ''' <summary>
    ''' ByRef on both the wrapper and the declaration means the caller's own variable is what the
    ''' native routine reads and may write.
    ''' </summary>
    Public Overridable Sub setIntervalOfOutput(ByRef outputInterval As Integer)
        setIntervalOfOutput_F(outputInterval)
    End Sub

    Public Overridable Sub setCorrosionCaseData(ByRef corrosionType As Integer, ByRef temperature As Double, ByRef pressure As Double, ByRef ph As Double, ByRef nSteel As Integer)
        setCorrosionCaseData_F(corrosionType, temperature, pressure, ph, nSteel)
    End Sub

    Public Overridable Sub setTLCData(ByRef waterCondRate As Double, ByRef condRegime As Integer, ByRef mazDropletRadius As Double)
        setTLCData_F(waterCondRate, condRegime, mazDropletRadius)
    End Sub

    Public Overridable Sub setFlowModelData(ByRef diam As Double, ByRef co2Pressure As Double, ByRef h2sPressure As Double, ByRef hacPressure As Double, ByRef waterDen As Double, ByRef waterVisc As Double, ByRef liquidMeanVel As Double, ByRef waterFilmHeight As Double, ByRef wallShearStress As Double, ByRef flowType As Integer)
        setFlowModelData_F(diam, co2Pressure, h2sPressure, hacPressure, waterDen, waterVisc, liquidMeanVel, waterFilmHeight, wallShearStress, flowType)
    End Sub

    ''' <summary>
    ''' LegacyCorrsim adds a nine-argument overload instead of overriding this, so calling the
    ''' ten-argument form on a LegacyCorrsim still reaches mc-corrsim.dll.
    ''' </summary>
    Public Overridable Sub setCompositionData(ByRef numOfSpecies As Integer, ByRef specNameIndx As Integer, ByRef concentrations As Double, ByRef numOfRx As Integer, ByRef charges As Integer, ByRef diffCoef As Double, ByRef stoi As Integer, ByRef reactionRates As Double, ByRef actCoefs As Double, ByRef aggressionlevel As Integer)
        setCompositionData_F(numOfSpecies, specNameIndx, concentrations, numOfRx, charges, diffCoef, stoi, reactionRates, actCoefs, aggressionlevel)
    End Sub

    ''' <summary>
    ''' Not Overridable: a LegacyCorrsim used through a Corrsim reference runs this method and
    ''' reaches mc-corrsim.dll. Only a LegacyCorrsim-typed reference picks up its hiding method.
    ''' </summary>
    Public Sub setO2TransportProps(ByRef Re As Double, ByRef Sh As Double, ByRef Sc As Double)
        setO2TransportProps_F(Re, Sh, Sc)
    End Sub

    Public Overridable Sub setSimulationData(ByRef duration As Double, ByRef isSteadyState As Boolean)
        setSimulationData_F(duration, isSteadyState)
    End Sub

    ''' <summary>
    ''' numofOutput goes by address, while speciesOptions and its length go by value.
    ''' </summary>
    Public Overridable Sub setOutputOptions(ByRef numofOutput As Integer, ByVal speciesOptions As String, ByVal speciesOptions_len As Integer)
        setOutputOptions_F(numofOutput, speciesOptions, speciesOptions_len)
    End Sub

    Public Overridable Sub setOutputMode(ByRef outputMode As Integer)
        setOutputMode_F(outputMode)
    End Sub

    ''' <summary>
    ''' The caller's variable is passed by address, so the value the library writes lands directly
    ''' in it; the same holds for each get wrapper below.
    ''' </summary>
    Public Overridable Sub getSimulationTime(ByRef simuTime As Double)
        getSimulationTime_F(simuTime)
    End Sub

    Public Overridable Sub getCorrosionRate(ByRef corrRate As Double)
        getCorrosionRate_F(corrRate)
    End Sub

    Public Overridable Sub getSurfacePh(ByRef surfacePh As Double)
        getSurfacePh_F(surfacePh)
    End Sub

    Public Overridable Sub getPorosityFeCO3(ByRef porosityFeCO3 As Double)
        getPorosityFeCO3_F(porosityFeCO3)
    End Sub

    Public Overridable Sub getPorosityFeS(ByRef porosityFeS As Double)
        getPorosityFeS_F(porosityFeS)
    End Sub

    Public Overridable Sub getPorosity(ByRef porositySurface As Double)
        getPorosity_F(porositySurface)
    End Sub

    Public Overridable Sub getPrecipitationRateFeCO3(ByRef prFeCO3 As Double)
        getPrecipitationRateFeCO3_F(prFeCO3)
    End Sub

    Public Overridable Sub getPrecipitationRateFeS(ByRef prFeS As Double)
        getPrecipitationRateFeS_F(prFeS)
    End Sub

    Public Overridable Sub getSurfaceDistance(ByRef distance As Double)
        getSurfaceDistance_F(distance)
    End Sub

    ''' <summary>
    ''' Only the address of por is passed; this wrapper carries no element count.
    ''' </summary>
    Public Overridable Sub getPorosityArray(ByRef por As Double)
        getPorosityArray_F(por)
    End Sub

    ''' <summary>
    ''' No threading is added here: the call blocks for exactly as long as runSimulation_F does.
    ''' </summary>
    Public Overridable Sub runSimulation()
        runSimulation_F()
    End Sub

    Public Overridable Sub pauseSimu()
        pauseSimu_F()
    End Sub

    Public Overridable Sub continueSimu()
        continueSimu_F()
    End Sub

    Public Overridable Sub stopSimu()
        stopSimu_F()
    End Sub

    Public Overridable Sub setTraceLevel(ByRef level As Integer)
        setTraceLevel_F(level)
    End Sub

    Public Overridable Sub setTraceUnit(ByRef unit As Integer)
        setTraceUnit_F(unit)
    End Sub

    ''' <summary>
    ''' Despite the question-like name this is a Sub taking an Integer ByRef, so the native routine
    ''' can read or write the flag through the caller's variable.
    ''' </summary>
    Public Overridable Sub isGenOutputFile(ByRef isGenOutputFile As Integer)
        isGenOutputFile_F(isGenOutputFile)
    End Sub

    ''' <summary>
    ''' Sets the corrosion type on its own, apart from the corrosionType argument of
    ''' setCorrosionCaseData.
    ''' </summary>
    Public Overridable Sub setCorrosionType(ByRef t As Integer)
        setCorrosionType_F(t)
    End Sub

End Class
End Namespace
