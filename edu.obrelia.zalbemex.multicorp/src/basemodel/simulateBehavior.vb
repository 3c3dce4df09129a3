Namespace basemodel
    ''' <summary>
    ''' Simulation process for basemodel initialization, it is guarantee that any children class
    ''' of the BaseModel (no matter what type) must implement the following methods.
    ''' </summary>
    Public Interface simulateBehavior
        ''' <summary>
        ''' Only this step reports back, so a caller can learn whether preparation succeeded before
        ''' starting; the other steps return nothing.
        ''' </summary>
        Function prepareSimulation() As Boolean
        Sub starSimulation()
        Sub pauseSimulation()
        Sub continueSimulation()
        Sub stopSimulation()
        Sub abortSimulation()
        Sub simulationFihished()
        Sub updateStatesWhenSimulation()
    End Interface
End Namespace
