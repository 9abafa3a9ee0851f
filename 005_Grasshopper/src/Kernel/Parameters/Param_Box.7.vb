' Lets the user draw oriented boxes in Rhino and stores each one as a GH_Box defined by a plane
' and three intervals. Prompt_Singular runs Rhino's box getter and converts its corner points into
' that plane-plus-intervals form. Prompt_Plural repeats the singular prompt and draws the edges of
' each accepted box as temporary curves on the active conduit until the user finishes, then clears
' them. Preview uses a GH_BoxBucket over the flattened volatile data, and the remaining members
' are fixed metadata.
Imports Grasshopper.Kernel
Imports RMA.Rhino
Imports RMA.OpenNURBS
Imports GH_Types = Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters

    Public Class Param_Box
        Inherits GH_PersistentGeometryParam(Of GH_Types.GH_Box)

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Box", "Box", "Represents a list of oriented Boxes", "Params", "Geometry"), False)
        End Sub

        Protected Overrides Function InstantiateT() As GH_Types.GH_Box
            Return New GH_Types.GH_Box
        End Function

        ''' <summary>
        ''' Every result other than success and nothing is returned as cancel. A cancelled draw therefore
        ''' cancels the plural loop below instead of ending it.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As GH_Types.GH_Box) As IRhinoCommand.result
            ' The getter accepts an empty answer and allows 3-point, center, corners and vertical
            ' input; accepting nothing is what lets the plural loop end when the user confirms
            ' without drawing.
            Dim go As New MArgsRhinoGetBox
            go.AcceptNothing(True)
            go.SetAllow3Point(True)
            go.SetAllowCenter(True)
            go.SetAllowCorners(True)
            go.SetAllowVertical(True)
            go.AcceptNothing(True)

            Dim corners() As On3dPoint = Nothing
            ' Success falls through to the conversion below; nothing is passed on unchanged so the
            ' caller can tell a finished prompt from a cancelled one.
            Select Case RhUtil.RhinoGetBox(go, corners)
                Case IRhinoCommand.result.success
                Case IRhinoCommand.result.nothing
                    Return IRhinoCommand.result.nothing
                Case Else
                    Return IRhinoCommand.result.cancel
            End Select

            value = New GH_Types.GH_Box
            ' The box plane goes through corners 0, 1 and 3, so corner 0 becomes its origin and
            ' the direction towards corner 1 its X axis.
            value.Plane = New OnPlane(corners(0), corners(1), corners(3))

            Dim dx As Double, dy As Double
            ' The extents come from corner 6: its plane coordinates give dx and dy, and its
            ' distance from the plane gives dz. For corners (0,0,0), (2,0,0), (0,3,0) and corner 6
            ' at (2,3,4), the intervals become 0 to 2, 0 to 3 and 0 to 4.
            value.Plane.ClosestPointTo(corners(6), dx, dy)
            Dim dz As Double = value.Plane.DistanceTo(corners(6))

            value.X = New OnInterval(0, dx)
            value.Y = New OnInterval(0, dy)
            value.Z = New OnInterval(0, dz)

            Return IRhinoCommand.result.success
        End Function

        Protected Overrides Function Prompt_Plural(ByVal value As System.Collections.Generic.List(Of GH_Types.GH_Box)) As IRhinoCommand.result
            ' Boxes are gathered in a local list and copied into value only at the end, so a
            ' cancel leaves the caller's list as it was.
            Dim args As New List(Of GH_Types.GH_Box)

            While True
                Dim item As GH_Types.GH_Box = Nothing
                Select Case Me.Prompt_Singular(item)
                    Case IRhinoCommand.result.success
                        args.Add(item)
                        ' Each accepted box is shown by adding its BRep edges as temporary curves
                        ' and regenerating the document, so earlier boxes stay visible while the
                        ' next one is drawn.
                        Dim brp = item.BRep
                        For i = 0 To brp.m_E.Count - 1
                            GH_InstanceServer.ActiveConduit.AddTempCurve(brp.m_E(i))
                        Next
                        RhUtil.RhinoApp.ActiveDoc.Regen()
                    Case IRhinoCommand.result.nothing
                        Exit While
                    Case IRhinoCommand.result.cancel
                        ' On cancel the edge previews are removed and every box drawn so far is
                        ' discarded.
                        GH_InstanceServer.ActiveConduit.ClearTemporaryGeometry()
                        Return IRhinoCommand.result.cancel
                End Select
            End While

            GH_InstanceServer.ActiveConduit.ClearTemporaryGeometry()
            ' Finishing without any box counts as cancel, after the temporary curves have already
            ' been cleared.
            If args.Count = 0 Then Return IRhinoCommand.result.cancel

            value.AddRange(args)
            Return IRhinoCommand.result.success
        End Function

        Public Overrides ReadOnly Property IsPreviewCapable() As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Function CreatePreviewBucket() As Grasshopper.Display.IGH_ConduitBucket
            ' The bucket receives the boxes from all branches as one flat list.
            Return New Grasshopper.Display.GH_BoxBucket(Me, m_VolatileData.FlattenData())
        End Function

        Public Overrides ReadOnly Property Exposure() As Kernel.GH_Exposure
            Get
                Return GH_Exposure.tertiary
            End Get
        End Property

        Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_BoxParameter
            End Get
        End Property

        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim html As New GUI.HTML.GH_HtmlFormatter(Me)
            html.Title = "Box parameter"
            html.Description = "Represents a list of oriented Box geometry. Box parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
            html.ContactURI = "support@plugin.example"

            html.AddRemark("Box geometry is a primitive 3D data type. Unlike the ON_BoundingBox class in OpenNurbs, box primitives can have any orientation in world space. A Box is defined by a Plane and three numeric intervals.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            html.AddRemark("Box parameters accept data in multiple formats. When confronted with any kind of non-box geometry, the world boundingbox of that geometry will be used to instantiate a new Box", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)

            Return html.HtmlFormat
        End Function

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{C9482DB6-BEA9-448d-98FF-FED6D69A8EFC}")
            End Get
        End Property
    End Class

End Namespace
