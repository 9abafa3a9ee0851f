' Canvas attributes for components: both grips are on, and linked parameter attributes added to
' the attribute tree are reparented to the component. A left mouse-down always reaches the base
' handler, and other buttons reach it only when PathName resolves to "rack". PathName comes from
' matching the decoded owner name against component suite attributes held by the parent. The
' tooltip title carries the nickname and component GUID. Rendering runs the base pass first and
' then adds the capsule on the Objects channel.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Collections.Generic

Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Parameters

Namespace Grasshopper.Kernel.Attributes


  ''' <summary>
  ''' Attributes for any IGH_Component owner; it relies on the base GH_Attributes for layout and
  ''' picking and changes only grips, tree building, mouse-down filtering, path naming, tooltip and
  ''' rendering.
  ''' </summary>
  Public Class GH_ComponentAttributes
    Inherits GH_Attributes(Of IGH_Component)

#Region "Constructors"

    Public Sub New(ByVal owner As IGH_Component)
      MyBase.New(owner)
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Reporting both grips lets wires attach to the component on either side.
    ''' </summary>
    Public Overrides ReadOnly Property HasInputGrip() As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides ReadOnly Property HasOutputGrip() As Boolean
      Get
        Return True
      End Get
    End Property

#End Region

#Region "Functions"


    ''' <summary>
    ''' Appends all selected and non-hidden objects to the attribute tree.
    ''' </summary>
    ''' <param name="attributes"></param>
    Public Overrides Sub AppendToAttributeTree(ByVal attributes As List(Of IGH_Attributes))
      ' Captured before the base call: if the list already holds 5 entries and the base appends 3,
      ' the loop below visits indices 5 to 7 only.
      Dim firstNew As Integer = attributes.Count
      MyBase.AppendToAttributeTree(attributes)


      ' Walks only the items added by the base call, and makes this
      ' component the parent of every linked parameter attribute. The base call must come first so
      ' its additions are included.
      For index As Integer = firstNew To attributes.Count - 1
        ' TryCast yields Nothing for every other attribute type, so only linked parameter
        ' attributes get this component as their parent.
        Dim ghpa As Grasshopper.Kernel.Attributes.GH_LinkedParamAttributes = TryCast(attributes(index), Grasshopper.Kernel.Attributes.GH_LinkedParamAttributes)
        If ghpa IsNot Nothing Then
          ghpa.Parent = Me
        End If
      Next

    End Sub
#End Region

#Region " Interaction "


    Public ReadOnly Property ContentBox() As RectangleF

    ''' <summary>
    ''' A right or middle click on a component whose PathName is "Other" returns Ignore, so the
    ''' canvas handles that click instead.
    ''' </summary>
    Public Overrides Function RespondToMouseDown(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If e.Button = Windows.Forms.MouseButtons.Left Then
        Return MyBase.RespondToMouseDown(sender, e)
      ElseIf PathName.ToLowerInvariant() = "rack" Then
        Return MyBase.RespondToMouseDown(sender, e)
      Else
        Return GH_ObjectResponse.Ignore
      End If
    End Function


#End Region

#Region " Properties "

    Public Overrides ReadOnly Property PathName As String
      Get

        ' The owner's name is decoded first, and "Other" is kept when no suite matches.
        Dim pathItem As String = GH_InstanceServer.DecodeObjectPath(Owner.Name)
        Dim path As String = "Other"


        ' The loop does not stop at a match, so when several suite attributes match, the last one
        ' in the parent's list supplies the name.
        For Each attribute As IGH_Attributes In Me.Parent.Attributes
          Dim ghComponentSuiteAttribute = TryCast(attribute, GH_GUI.Microdose.GH_ComponentSuiteAttributes)
          ' The comparison ignores case on both sides, because each string is lower-cased
          ' invariantly.
          If ghComponentSuiteAttribute IsNot Nothing AndAlso ghComponentSuiteAttribute.Owner.PathName.ToLowerInvariant() = pathItem.ToLowerInvariant Then
            path = attribute.Owner.Name
          End If
        Next

        Return path
      End Get
    End Property

    Public Overrides Sub SetupTooltip(ByVal canvasPoint As PointF, ByVal e As GH_TooltipDisplayEventArgs)
      MyBase.SetupTooltip(canvasPoint, e)
      ' A component nicknamed "Add" gets a title such as "Add [<its GUID>]", which replaces
      ' whatever title the base call set.
      e.Title = Owner.NickName + " [" + Owner.ComponentGuid.ToString() + "]"
    End Sub


    Public Overrides Function IsPickRegion(ByVal point As PointF) As Boolean
      Return MyBase.IsPickRegion(point)
    End Function

    Public Overrides Function InvalidateCanvas(ByVal canvas As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As Boolean
      Return MyBase.InvalidateCanvas(canvas, e)
    End Function

#End Region


#Region "Rendering"

    ''' <summary>
    ''' Performs all rendering tasks.
    ''' </summary>
    ''' <param name="canvas"></param>
    ''' <param name="graphics"></param>
    ''' <param name="channel"></param>
    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)


      ' The base rendering runs first on every channel, so the capsule drawn below paints over it.
      MyBase.Render(canvas, graphics, channel)

      ' The capsule is drawn on the Objects channel only; the wire and other passes come from the
      ' base alone.
      If (channel = GH_CanvasChannel.Objects) Then


        RenderComponentCapsule(canvas, graphics)
      End If
    End Sub

    Public Shared Sub RenderComponentParameters(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal owner As IGH_Component, ByVal style As GH_PaletteStyle)

    End Sub

#End Region


    ''' <summary>
    ''' Describes a region on the component by its bounds, parameter index and side.
    ''' RemoveParamRegion extends it with the parameter concerned and its own Render.
    ''' </summary>
    Private Class InsertParamRegion
      Public ReadOnly Property Attributes() As GH_ComponentAttributes
      Public ReadOnly Property Component() As IGH_Component
      Public Property Bounds() As RectangleF
      Public Property Index() As Int32
      Public Property Side() As GH_ParameterSide
      Public Overridable Function Contains(ByVal pt As PointF) As Boolean
      End Function
      Public Overridable Sub Render(ByVal graphics As Graphics, ByVal cursor As PointF, ByVal alpha As Int32)
      End Sub
    End Class
    Private Class RemoveParamRegion
      Inherits Grasshopper.Kernel.Attributes.GH_ComponentAttributes.InsertParamRegion
      Public ReadOnly Property Param() As IGH_Param
      Public Overrides Sub Render(ByVal graphics As Graphics, ByVal cursor As PointF, ByVal alpha As Int32)
      End Sub
    End Class
  End Class
End Namespace
