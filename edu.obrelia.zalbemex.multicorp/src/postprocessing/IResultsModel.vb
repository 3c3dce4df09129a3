Namespace postprocessing
    ''' <summary>
    ''' All results hang from one root group; leaves are reached by finding a group by name and then
    ''' reading its Items.
    ''' </summary>
    Public Interface IResultsModel
        ''' <summary>
        ''' get the root ResultModelNode. through this node's getResultTreeNodeGroupByName()
        ''' method, we can obtain any result node with specified name. then through the returned node's
        ''' "items" property, we can obtain all items which this node contains.
        ''' </summary>
        Function getParamResultsTreeNode() As ResultTreeNodeGroup

        ''' <summary>
        ''' add result into output model, will not add same goldsim param more than twice.
        ''' </summary>
        ''' <param name="result">the results to be added</param>
        Sub addResultToParamResultNode(ByRef result As ResultTreeNodeGroup)

        ''' <summary>
        ''' Takes the phase results of an equilibrated fluid (compositions, fugacities) into the
        ''' model's parameters.
        ''' </summary>
        Sub updateResults(ByVal fluid As thermo.Fluid)
    End Interface
End Namespace
