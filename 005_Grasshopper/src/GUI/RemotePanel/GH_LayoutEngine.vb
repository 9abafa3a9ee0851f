' Sets each node's height or width to the value the node reports as desired, either for one node
' or for a collection. The collection overloads only call the single-node methods in turn. No
' state is kept between calls.
Namespace Grasshopper.GUI.RemotePanel
    Public NotInheritable Class GH_LayoutEngine

#Region " Private constructor "
        ''' <summary>
        ''' Only shared members are offered, so no instance is ever created.
        ''' </summary>
        Private Sub New()
        End Sub
#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Non-generic overload for any collection; each element is cast to GH_Node as the loop
        ''' reads it.
        ''' </summary>
        Public Shared Sub EnsureDesiredHeights(ByVal nodes As IEnumerable)

            For Each node As GH_Node In nodes
                GH_LayoutEngine.EnsureDesiredHeight(node)
            Next
        End Sub

        Public Shared Sub EnsureDesiredHeights(ByVal nodes As List(Of GH_Node))

            For Each node As GH_Node In nodes
                GH_LayoutEngine.EnsureDesiredHeight(node)
            Next
        End Sub

        Public Shared Sub EnsureDesiredWidths(ByVal nodes As IEnumerable)

            For Each node As GH_Node In nodes
                GH_LayoutEngine.EnsureDesiredWidth(node)
            Next
        End Sub

        Public Shared Sub EnsureDesiredWidths(ByVal nodes As List(Of GH_Node))

            For Each node As GH_Node In nodes
                GH_LayoutEngine.EnsureDesiredWidth(node)
            Next
        End Sub

        Public Shared Sub EnsureDesiredHeight(ByVal node As GH_Element)

            Dim desired_size As Integer = node.DesiredHeight
            ' The setter runs only when the sizes differ: desired 40 with current 40 leaves Height
            ' untouched.
            If (desired_size = node.Height) Then Exit Sub

            node.Height = desired_size
        End Sub

        Public Shared Sub EnsureDesiredWidth(ByVal node As GH_Element)

            Dim min_size As Integer = node.DesiredWidth
            If (min_size = node.Width) Then Exit Sub

            node.Width = min_size
        End Sub
#End Region

    End Class
End Namespace
