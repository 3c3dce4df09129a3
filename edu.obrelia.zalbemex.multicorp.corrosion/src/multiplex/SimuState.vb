Imports edu.obrelia.zalbemex.multicorp.basemodel

Namespace multiplex
    ''' <summary>
    ''' Simulation state name of another version, with the value of CorrosionModel.SIMULATION_STATE.
    ''' </summary>
    Public Enum SimuState
        STATE_STOP = CorrosionModel.SIMULATION_STATE.Stopped
    End Enum
End Namespace
