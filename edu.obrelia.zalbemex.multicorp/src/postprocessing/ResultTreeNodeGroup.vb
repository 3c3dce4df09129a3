Imports System.ComponentModel
Imports edu.obrelia.zalbemex.modeling

Namespace postprocessing
    ''' <summary>
    ''' This is the node for output results for a tree, different from the AbstractResultTreeNode, 
    ''' This node looks like a group containing other AbstractResultTreeNode. This node is used
    ''' for obout tree structure layout for output data, this node will be treated as a branch
    ''' node in the whole result tree. And AbstractResultTreeNode will be treated as leaf node.
    ''' Different branch node represents different goldsim/gems module/submodule configurations.
    ''' </summary>
    <Serializable()> Public Class ResultTreeNodeGroup
        Inherits AbstractResultTreeNode

        Private _name As String = ""
        Private _dispName As String = ""

        Public Sub New(name As String, Optional displayName As String = "")
            _name = name
            _dispName = displayName
            ' _items is the backing field of Items, so addItem and the searches see whatever list
            ' is set through Items.
            _items = New List(Of AbstractResultTreeNode)
        End Sub
        ''' <summary>
        ''' Kept for XML loading; Items must be assigned before addItem or any search is used.
        ''' </summary>
        Public Sub New()
        End Sub
        ' the name for each branch node, use to create hashcode.
        <System.Xml.Serialization.XmlAttribute()>
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
            End Set
        End Property
        <System.Xml.Serialization.XmlAttribute()>
        Public Property DisplayName As String
            Get
                ' An empty display name falls back to Name, so setting it to "" restores the
                ' default.
                If _dispName <> "" Then
                    Return _dispName
                Else
                    Return _name
                End If
            End Get
            Set(ByVal value As String)
                _dispName = value
            End Set
        End Property

        ''' <summary>
        ''' all child nodes, one branch node can contains several
        ''' other branch nodes or result nodes for goldsim/gems params
        ''' </summary>
        Public Property Items As List(Of AbstractResultTreeNode)

        ''' <summary>
        ''' add one result node or branch node into this branch node
        ''' </summary>
        Public Sub addItem(nodes As AbstractResultTreeNode)
            _items.Add(nodes)
        End Sub
        ''' <summary>
        ''' use the Name as the result of this function
        ''' </summary>
        Public Overrides Function toString() As String
            Return "ResultTreeNode: " + Me.Name
        End Function

        ''' <summary>
        ''' get parameter result node whose parameter name is specified from all child nodes
        ''' of this node.
        ''' </summary>
        ''' <param name="name">the name of goldsim/gems parameter</param>
        ''' <returns>the searched result or nothing if not search</returns>
        Public Function getParamResultNodeByParamName(name As String) As AbstractParamResultNode
            ' Depth-first in item order; the first match wins, so a later node with the same
            ' parameter name is never returned.
            For Each node In _items
                Dim pNode = TryCast(node, AbstractParamResultNode)
                If (pNode IsNot Nothing) Then
                    If pNode.ParamName = name Then
                        Return pNode
                    End If
                Else
                    ' Every child that is not a parameter node must be a group; CType throws for
                    ' any other node type.
                    Dim retNode = (CType(node, ResultTreeNodeGroup)).getParamResultNodeByParamName(name)
                    If (retNode IsNot Nothing) Then
                        Return retNode
                    End If
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' get result tree sub node based on the name, this will search through the
        ''' nodes of this result.
        ''' </summary>
        ''' <param name="name">the name of the node</param>
        Public Function getResultTreeNodeGroupByName(name As String) As ResultTreeNodeGroup
            ' Checks each group and then its subtree before the next sibling; only descendants can
            ' match, never this node itself, and parameter nodes are skipped.
            For Each node In _items
                Dim pNode = TryCast(node, ResultTreeNodeGroup)
                If pNode IsNot Nothing Then
                    If pNode.Name = name Then
                        Return pNode
                    Else
                        Dim retNode = pNode.getResultTreeNodeGroupByName(name)
                        If retNode IsNot Nothing Then
                            Return retNode
                        End If
                    End If
                Else

                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' get all goldsim parameter result from this node and all sub child nodes. 
        ''' </summary>
        Public Function getAllParamResults() As List(Of AbstractParamResultNode)
            ' Direct parameter children come first, then each subgroup's results: items [P1,
            ' G(P2), P3] give P1, P3, P2.
            Dim ret As New List(Of AbstractParamResultNode)
            Dim tree As New List(Of ResultTreeNodeGroup)
            For Each n In Items
                Dim nP As AbstractParamResultNode = TryCast(n, AbstractParamResultNode)
                Dim nT As ResultTreeNodeGroup = TryCast(n, ResultTreeNodeGroup)
                ' Children of neither kind are skipped here, unlike in the parameter-name search.
                If nP IsNot Nothing Then
                    ret.Add(nP)
                ElseIf nT IsNot Nothing Then
                    tree.Add(nT)
                Else

                End If
            Next
            For Each n In tree
                ret.AddRange(n.getAllParamResults)
            Next
            Return ret
        End Function
    End Class
End Namespace
