Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization

Namespace Grasshopper.GUI.Gradient
  ''' <summary>
  ''' The gradient object: maps numbers within a domain onto the colours of a gradient. Also
  ''' keeps the shared gradient presets and the default gradient.
  ''' </summary>
  Public Class GH_GradientControl
    Inherits GH_Component

#Region "shared presets"
    ''' <summary>
    ''' Built on first read from the seven built-in gradients. Setting it to Nothing makes the next
    ''' read rebuild that list.
    ''' </summary>
    Private Shared m_presets As List(Of GH_Gradient)
    ''' <summary>
    ''' Never handed out directly; callers always get a new GH_Gradient built from it.
    ''' </summary>
    Private Shared m_default As GH_Gradient

    ''' <summary>
    ''' Gets or sets the gradient presets offered in gradient menus.
    ''' </summary>
    Public Shared Property GradientPresets As List(Of GH_Gradient)
      Get
        If m_presets Is Nothing Then
          m_presets = New List(Of GH_Gradient) From {
            GH_Gradient.GreyScale(), GH_Gradient.Spectrum(), GH_Gradient.Traffic(), GH_Gradient.Heat(),
            GH_Gradient.EarthlyBrown(), GH_Gradient.Forest(), GH_Gradient.Zebra()}
        End If
        Return m_presets
      End Get
      Set(value As List(Of GH_Gradient))
        m_presets = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the gradient new gradient objects start with.
    ''' </summary>
    Public Shared Property DefaultGradient As GH_Gradient
      Get
        ' Spectrum is the fallback, so setting DefaultGradient to Nothing resets to it.
        If m_default Is Nothing Then m_default = GH_Gradient.Spectrum()
        Return New GH_Gradient(m_default)
      End Get
      Set(value As GH_Gradient)
        m_default = If(value Is Nothing, Nothing, New GH_Gradient(value))
      End Set
    End Property

    ''' <summary>
    ''' Appends a "Presets" item whose entries hand a copy of a preset to the given action.
    ''' </summary>
    Public Shared Sub Append_GradientMenu(menu As ToolStripDropDown, action As Action(Of GH_Gradient))
      Dim item As New ToolStripMenuItem("Presets")
      Dim presets As List(Of GH_Gradient) = GradientPresets
      For i As Integer = 0 To presets.Count - 1
        Dim preset As GH_Gradient = presets(i)
        ' Entries are named by position, starting at "Preset 1".
        Dim entry As New ToolStripMenuItem(String.Format("Preset {0}", i + 1))
        ' preset is declared inside the loop, so each handler keeps its own preset. A new
        ' GH_Gradient is built on each click, so the action never receives the list's instance.
        AddHandler entry.Click, Sub() action(New GH_Gradient(preset))
        item.DropDownItems.Add(entry)
      Next
      ' An empty list still adds the item, but disabled.
      item.Enabled = presets.Count > 0
      menu.Items.Add(item)
    End Sub
#End Region

    Private m_gradient As GH_Gradient

    Public Sub New()
      MyBase.New("Gradient", "Gradient", "Represents a multiple colour gradient", "Params", "Input")
      ' Each new object gets its own instance from DefaultGradient.
      m_gradient = DefaultGradient
    End Sub

    ''' <summary>
    ''' Gets or sets the gradient of this object.
    ''' </summary>
    Public Property Gradient As GH_Gradient
      Get
        Return m_gradient
      End Get
      Set(value As GH_Gradient)
        ' Nothing is ignored, so m_gradient always keeps a gradient for SolveInstance and Write.
        If value Is Nothing Then Return
        m_gradient = value
      End Set
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
      ' With the default limits of 0 and 1, t is passed to the gradient unchanged.
      pManager.AddNumberParameter("Lower limit", "L0", "Lower limit of the gradient domain", GH_ParamAccess.item, 0.0)
      pManager.AddNumberParameter("Upper limit", "L1", "Upper limit of the gradient domain", GH_ParamAccess.item, 1.0)
      pManager.AddNumberParameter("Parameter", "t", "Parameters of the colours to compute", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
      pManager.AddColourParameter("Colour", "C", "Colour along the gradient at the parameter", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
      Dim l0 As Double = 0.0
      Dim l1 As Double = 1.0
      Dim t As Double = 0.0
      If Not DA.GetData(0, l0) Then Return
      If Not DA.GetData(1, l1) Then Return
      If Not DA.GetData(2, t) Then Return
      ' Equal limits would divide by zero below.
      If l0 = l1 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "The gradient domain has no size")
        Return
      End If
      ' t is mapped onto the domain; L0=10, L1=20, t=15 gives 0.5. A reversed domain also works:
      ' L0=20, L1=10, t=12 gives 0.8. Values outside the domain give parameters outside 0..1 and
      ' are passed on as they are.
      DA.SetData(0, New GH_Colour(m_gradient.ColourAt((t - l0) / (l1 - l0))))
    End Sub

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_GradientControlAttributes(Me)
    End Sub

    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)
      Append_GradientMenu(menu, Sub(g)
                                  ' The undo record is taken before the gradient is replaced. The
                                  ' solution is then expired so the output colours are computed
                                  ' again.
                                  RecordUndoEvent("Gradient preset")
                                  Gradient = g
                                  ExpireSolution(True)
                                End Sub)
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{D77953D4-9983-49C6-BB2A-3EF11AD265FD}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_Gradient_24x24
      End Get
    End Property

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' The gradient chunk is written before the base data.
      m_gradient.Write(writer.CreateChunk("Gradient"))
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Dim chunk As GH_IReader = reader.FindChunk("Gradient")
      If chunk IsNot Nothing Then
        ' The gradient is read into a new instance, so a failed read leaves the current gradient
        ' in place.
        Dim gradient As New GH_Gradient()
        If gradient.Read(chunk) Then m_gradient = gradient
      End If
      Return MyBase.Read(reader)
    End Function
  End Class

  ''' <summary>
  ''' The gradient object on the canvas: a double click opens the gradient editor on its gradient.
  ''' </summary>
  Public Class GH_GradientControlAttributes
    Inherits Grasshopper.Kernel.Attributes.GH_ComponentAttributes

    Public Sub New(owner As GH_GradientControl)
      MyBase.New(owner)
    End Sub

    Public Overrides Function RespondToMouseDoubleClick(sender As Canvas.GH_Canvas, e As GH_CanvasMouseEvent) As Canvas.GH_ObjectResponse
      ' The constructor only takes a GH_GradientControl, so this cast holds.
      Dim control As GH_GradientControl = DirectCast(Owner, GH_GradientControl)
      ' The editor works on the object's own gradient, not on a copy from DefaultGradient, and the
      ' object is expired afterwards so any edit reaches its outputs.
      control.Gradient.DisplayGradientEditor()
      control.ExpireSolution(True)
      Return Canvas.GH_ObjectResponse.Handled
    End Function
  End Class
End Namespace
