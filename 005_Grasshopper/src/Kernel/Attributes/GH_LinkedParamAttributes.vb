' Attributes for a parameter attached to a parent object. It draws only the parameter's incoming
' wires and answers tooltips, using its tag list first when one is set. Layout is empty here, and
' grips follow the parameter's kind.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports GH_Kernel = Grasshopper.Kernel

Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Grasshopper.Kernel

Namespace Grasshopper.Kernel.Attributes
    Public Class GH_LinkedParamAttributes
        Inherits GH_Attributes(Of IGH_Param)

        ''' <summary>
        ''' When not Nothing, its tags answer tooltips before the base class does.
        ''' </summary>
        Friend m_renderTags As GH_StateTagList

        Public Sub New(ByVal param As IGH_Param, ByVal parent As IGH_Attributes)
            MyBase.New(param)
            ' A null parent only raises a trace assertion; the constructor still carries on and
            ' stores it.
            If (parent Is Nothing) Then Tracing.Assert(New Guid("{6EBA3B79-48DA-4f2f-B295-2EA744B91BCA}"), "Constructor called with a Null parent reference")
            Me.Parent = parent
        End Sub

        Public Overrides ReadOnly Property HasInputGrip() As Boolean
            Get
                ' Only input parameters get an input grip; a parameter of any other kind gets
                ' none.
                Return Owner.Kind = GH_ParamKind.input
            End Get
        End Property
        Public Overrides ReadOnly Property HasOutputGrip() As Boolean
            Get
                ' Only output parameters get an output grip.
                Return Owner.Kind = GH_ParamKind.output
            End Get
        End Property

        Public Overrides Sub SetupTooltip(ByVal point As PointF, ByVal e As GH_TooltipDisplayEventArgs)
            If (Me.m_renderTags IsNot Nothing) Then
                Me.m_renderTags.SetupTooltip(point, e)
                If (e.Valid) Then Exit Sub
            End If

            MyBase.SetupTooltip(point, e)
        End Sub

        Protected Overrides Sub Layout()
            'Layout is managed from the owner component
        End Sub
        Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
            Select Case channel
                Case GH_CanvasChannel.Wires
                    ' Only the Wires channel draws anything; the base class is not called for any
                    ' channel, so other channels draw nothing here.
                    If (Owner.SourceCount > 0) Then
                        RenderIncomingWires(canvas.Painter, Owner.Sources, Owner.WireDisplay)
                    End If

            End Select
        End Sub
    End Class
End Namespace
