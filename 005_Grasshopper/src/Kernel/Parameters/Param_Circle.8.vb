' Holds parametric circles that the user draws in Rhino, and previews them through a cached
' GH_CircleBucket. GetCircle is the shared prompt: it runs Rhino's circle getter and reduces the
' outcome to either success or nothing. Prompt_Singular wraps one GetCircle call. Prompt_Plural
' calls it repeatedly, drawing each accepted circle as a temporary arc curve, until a result other
' than success ends the loop. BakePreview builds m_CircleBucket on demand, and ClearData or empty
' volatile data drops it, so the next preview rebuilds it from current data.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports RMA.Rhino
Imports RMA.OpenNURBS
Imports GH_Types = Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters

    Public Class Param_Circle
        Inherits Grasshopper.Kernel.GH_PersistentParam(Of GH_Types.GH_Circle)

        ''' <summary>
        ''' Cached preview bucket; Nothing means it is rebuilt from the volatile data on the next
        ''' BakePreview.
        ''' </summary>
        Protected m_CircleBucket As Display.GH_CircleBucket

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Circle", "Circle", "Represents a list of 3D Circles", "Params", "Geometry"), False)
        End Sub

        Protected Overrides Function InstantiateT() As GH_Types.GH_Circle
            Return New GH_Types.GH_Circle
        End Function

        Protected Overrides Function Prompt_Singular(ByRef value As Grasshopper.Kernel.Types.GH_Circle) As IRhinoCommand.result
            Dim circle As OnCircle = Nothing
            Select Case Param_Circle.GetCircle(circle)
                Case IRhinoCommand.result.success
                    ' An existing goo instance is updated in place with Set; only a Nothing value
                    ' gets a new GH_Circle.
                    If value Is Nothing Then
                        value = New GH_Types.GH_Circle(circle)
                    Else
                        value.Set(circle)
                    End If
                    Return IRhinoCommand.result.success
                Case IRhinoCommand.result.nothing
                    Return IRhinoCommand.result.nothing
                Case Else
                    Return IRhinoCommand.result.cancel
            End Select
        End Function

        Protected Overrides Function Prompt_Plural(ByVal values As System.Collections.Generic.List(Of GH_Types.GH_Circle)) As IRhinoCommand.result
            Dim conduit As Grasshopper.Display.GH_Conduit = GH_InstanceServer.ActiveConduit
            ' Circles are collected locally and appended to values only after the loop, so values
            ' is untouched when no circle was drawn.
            Dim args As New List(Of GH_Types.GH_Circle)

            While True
                Dim curve As OnCircle = Nothing
                ' Because GetCircle reduces every result other than success to nothing, any end of
                ' the Rhino prompt leaves the loop through the nothing branch and keeps the
                ' circles drawn so far.
                Select Case Param_Circle.GetCircle(curve)
                    Case IRhinoCommand.result.success
                        args.Add(New GH_Types.GH_Circle(curve))

                        ' The active conduit can be Nothing; the circle is still collected, and
                        ' only its temporary preview and the redraw are skipped.
                        If Not conduit Is Nothing Then
                            conduit.AddTempCurve(New OnArcCurve(curve))
                            RhUtil.RhinoApp.ActiveDoc.Regen()
                        End If
                    Case IRhinoCommand.result.nothing
                        Exit While
                    Case IRhinoCommand.result.cancel
                        Return IRhinoCommand.result.cancel
                End Select
            End While

            ' If the loop ends before any circle was drawn, the result is cancel.
            If args.Count = 0 Then Return IRhinoCommand.result.cancel

            values.AddRange(args)
            Return IRhinoCommand.result.success
        End Function

        Public Shared Function GetCircle(ByRef iPickSegment As OnCircle) As RMA.Rhino.IRhinoCommand.result
            Dim go As New MArgsRhinoGetCircle
            ' Deformable circles are switched off in the getter.
            go.SetAllowDeformable(False)

            ' The ByRef argument gets an OnCircle instance before RhinoGetCircle fills it, so
            ' callers may pass Nothing.
            If iPickSegment Is Nothing Then iPickSegment = New OnCircle
            Dim rc As IRhinoCommand.result = RhUtil.RhinoGetCircle(go, iPickSegment)

            ' Success passes through; every other result, including cancel and failure, is
            ' returned as nothing.
            Select Case rc
                Case IRhinoCommand.result.success
                    Return IRhinoCommand.result.success

                Case Else
                    Return IRhinoCommand.result.nothing
            End Select
        End Function

        Public Overrides Sub ClearData()
            MyBase.ClearData()
            ' Dropping the bucket after the base clear means the next BakePreview cannot draw
            ' circles from the discarded data.
            m_CircleBucket = Nothing
        End Sub

        Public Overrides Sub BakePreview(ByVal iConduit As Display.GH_Conduit)
            If iConduit Is Nothing Then Return

            ' With no data, the cached bucket is discarded and nothing is added to the conduit.
            If Me.VolatileData.IsEmpty() Then
                Me.m_CircleBucket = Nothing
                Return
            End If

            ' The bucket is built from the flattened volatile data only when none is cached, so
            ' repeated preview calls reuse it until ClearData or empty data resets it.
            If Me.m_CircleBucket Is Nothing Then Me.m_CircleBucket = New Grasshopper.Display.GH_CircleBucket(Me, m_VolatileData.FlattenData())
            If Me.m_CircleBucket Is Nothing Then Return

            iConduit.AddBucket(Me.m_CircleBucket)
        End Sub

        Public Overrides ReadOnly Property Exposure() As Kernel.GH_Exposure
            Get
                Return GH_Exposure.secondary
            End Get
        End Property

        Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_CircleParameter
            End Get
        End Property

        ''' <summary>
        ''' Reports bake support whether or not any circles are held.
        ''' </summary>
        Public Overrides ReadOnly Property IsBakeCapable() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property IsPreviewCapable() As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim html As New GUI.HTML.GH_HtmlFormatter(Me)
            html.Title = "Circle parameter"
            html.Description = "Represents a list of Circle primitives. Circles are stored as parametric (non-nurbs) curves internally and can thus not be linked to circular curve objects in the Rhino model since circles in Rhino are not guaranteed to remain circles; both linear transforms and morphs might turn them into ellipses or nurbs curves. <BR> <BR> " & lf & "Circle parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
            html.ContactURI = "support@plugin.example"

            html.AddRemark("Circles always have a domain from zero to two times pi (0.0 ~ 2.0*Pi).", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            html.AddRemark("Circles can instantiate themselves from other parametric circles and from circular curves. Although Circle parameters do not accept Rhino object references, they are able to recognize circular nurbs curves when they are offered as input. This means you can sometimes feed circles through components that accept and output curve geometry and still end up with valid circles on the other end.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)

            Return html.HtmlFormat
        End Function

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{D1028C72-FF86-4057-9EB0-36C687A4D98C}")
            End Get
        End Property
    End Class

End Namespace
