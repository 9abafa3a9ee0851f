' Collects a curve, a density and a scale on each solve and stores them as a curvature graph
' record in a list that the nested display bucket reads. Density below 1 and scale below 20 are
' raised to those limits, with an error message, so a graph is still stored. ClearData empties the
' list before a new solution, and BakePreview hands the bucket to the conduit when preview is on.
' The bucket's Draw then walks the owner's list and asks the viewport to draw a Rhino curvature
' graph for each entry. No outputs are registered, so the graphs exist only as preview.
Imports System
Imports System.Collections.Generic

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Display
Imports Grasshopper.GUI.HTML

Imports RMA.OpenNURBS
Imports RMA.Rhino

Namespace Grasshopper.Kernel.Components

  Public Class EH_CurvatureGraphComponent
    Inherits EH_Component

#Region "Fields"
    ''' <summary>
    ''' Appended to by SolveInstance, emptied by ClearData and read by the bucket on every redraw;
    ''' it is public so the nested bucket can read it.
    ''' </summary>
    Public m_graphs As New List(Of EH_CurvatureGraph)
    ''' <summary>
    ''' Built once and reused; each BakePreview hands this same instance to the conduit.
    ''' </summary>
    Protected m_GraphBucket As New EH_GraphBucket(Me)
#End Region

#Region "Constructors"

    Public Sub New()

      MyBase.New("Curvature Graph", "CrvGraph", "Draws Rhino Curvature Graphs.", "Curve", "Analysis")

    End Sub
#End Region

#Region "Parameter registration"

    Protected Overrides Sub RegisterInputParams(ByVal pManager As EH_Component.EH_InputParamManager)

      pManager.Register_CurveParam("Curve", "C", "Location of text tag", False)
      pManager.Register_IntegerParam("Density", "D", "Density of the Graph sampling", 5, False)
      ' The default of 105 passes the minimum of 20 that SolveInstance enforces.
      pManager.Register_IntegerParam("Scale", "S", "Scale of graph", 105, False)

    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As EH_Component.EH_OutputParamManager)


    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' SolveInstance only appends, so without this clear the graphs from earlier solutions would
    ''' keep being drawn.
    ''' </summary>
    Public Overrides Sub ClearData()

      MyBase.ClearData()
      m_graphs.Clear()

    End Sub
#End Region

#Region "Component Interface"

    Protected Overrides Sub SolveInstance(ByVal DA As IEH_DataAccess)

      Dim curve_ As EH_Curve = Nothing
      Dim density_ As EH_Integer = Nothing
      Dim scale_ As EH_Integer = Nothing

      ' A missing input ends this iteration without adding a graph.
      If (Not DA.GetData(0, curve_)) Then Return
      If (Not DA.GetData(1, density_)) Then Return
      If (Not DA.GetData(2, scale_)) Then Return

      ' An invalid curve is skipped silently, with no runtime message.
      If (Not curve_.IsValid) Then

        Return

      Else

        ' A density of 0 or -3 becomes 1, so the graph is still drawn alongside the error.
        If density_.Value <= 0 Then
          AddRuntimeMessage(EH_RuntimeMessageLevel.Error, "The Density of a curvature graph must be larger than zero.")
          density_ = New EH_Integer(1)
        End If

        ' A scale of 10 becomes 20, so the graph is still drawn at the smallest allowed scale.
        If scale_.Value < 20 Then
          AddRuntimeMessage(EH_RuntimeMessageLevel.Error, "The Scale of a curvature graph must be larger than or equal to 20.")
          scale_ = New EH_Integer(20)
        End If

        Dim graph As New EH_CurvatureGraph(curve_.Curve, density_.Value, scale_.Value)
        m_graphs.Add(graph)

      End If

    End Sub

    Protected Friend Overrides Function HtmlHelp_Source() As String

      Dim HTML As New EH_HtmlFormatter(Me)
      HTML.Title = "Curvature Graph"
      HTML.Description = "Renders a standard Rhino Curvature Graph. See the Rhino helpfile for details on settings."
      HTML.ContactURI = "support@vendor.example"
      Return HTML.HtmlFormat()

    End Function


#End Region

#Region "Display"
    Public Overrides Sub BakePreview(ByVal iConduit As EH_Conduit)

      If iConduit Is Nothing Then Return
      ' Returning before the base call suppresses all preview for this component, not just the
      ' graphs.
      If Me.PreviewGeometry = False Then Return

      MyBase.BakePreview(iConduit)

      ' Recreates the bucket if the field has been set to Nothing.
      If m_GraphBucket Is Nothing Then

        m_GraphBucket = New EH_GraphBucket(Me)

      End If

      iConduit.AddBucket(m_GraphBucket)

    End Sub

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Custom_24x24_CurvatureGraph
      End Get

    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Dim guid_ As New Guid("{7376FE41-74EC-497e-B367-1FFE5072608B}")
        Return guid_
      End Get
    End Property

#End Region

    Public Class EH_CurvatureGraph

      Public m_curve As IOnCurve
      Public m_density As Integer
      Public m_scale As Integer

      Public Sub New(ByVal curve As IOnCurve, ByVal density As Integer, ByVal scale As Integer)

        m_curve = curve
        m_density = density
        m_scale = scale

      End Sub

    End Class

    Public Class EH_GraphBucket
      Implements IEH_ConduitBucket

#Region "fields"
      Protected m_owner As EH_CurvatureGraphComponent
#End Region

#Region "constructors"
      Public Sub New(ByVal nOwner As EH_CurvatureGraphComponent)

        m_owner = nOwner

      End Sub
#End Region

#Region "properties"
      Public ReadOnly Property Owner() As IEH_ActiveObject Implements IEH_ConduitBucket.Owner
        Get
          Return m_owner
        End Get
      End Property
#End Region

#Region "methods"
      Public Sub Draw(ByVal Conduit As EH_Conduit, ByVal channel As EH_ConduitChannel) Implements IEH_ConduitBucket.Draw

        ' Drawing happens only on the wires channel, so each graph is drawn once per redraw.
        If channel = EH_ConduitChannel.wires Then

          ' One settings object serves every graph: the colour is set once, and density and scale
          ' are overwritten on each pass.
          Dim graphSettings As New RMA.Rhino.MRhinoCurvatureGraphSettings

          If Owner.Attributes.Selected = True Then
            graphSettings.m_curve_hair_color = EH_Conduit.SelectedWireColour
          Else
            graphSettings.m_curve_hair_color = EH_Conduit.UnselectedWireColour
          End If

          For Each graph As EH_CurvatureGraph In m_owner.m_graphs

            ' Null entries and entries without a curve are skipped rather than causing a failure.
            If graph Is Nothing Then Continue For
            If graph.m_curve Is Nothing Then Continue For

            graphSettings.m_hair_density = graph.m_density
            graphSettings.m_hair_scale = graph.m_scale

            Conduit.Viewport.DrawCurvatureGraph(graph.m_curve, graphSettings)

          Next

        End If

      End Sub

      ''' <summary>
      ''' Empty, so this bucket never enlarges the conduit's clipping box.
      ''' </summary>
      Public Sub Grow(ByVal Conduit As IEH_ConduitClippingBox) Implements IEH_ConduitBucket.Grow

      End Sub

      ''' <summary>
      ''' Always reports False, and assignments to it are discarded.
      ''' </summary>
      Public Property Expired() As Boolean Implements IEH_ConduitBucket.Expired
        Get
          Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
      End Property

#End Region

    End Class

  End Class

End Namespace
