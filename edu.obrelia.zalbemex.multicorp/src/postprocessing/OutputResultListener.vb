Imports edu.obrelia.zalbemex.modeling.observer

Namespace postprocessing
    ''' <summary>
    ''' a listener have to implement this interface if it needs the notification when goldsim finishes
    ''' simulation and output results are loaded. use the OutputResultObsevable's addListener method to add a listener
    ''' </summary>
    Public Interface OutputResultListener
        Inherits IListener
        ''' <summary>
        ''' this method will be invoked when the output data are loaded.
        ''' </summary>
        Sub onOutputDataLoaded()
    End Interface
End Namespace
