' Cluster hook parameters mark where data enters and leaves a cluster. GH_ClusterHook holds
' optional custom name, nickname and description, persists them through Write and Read, and
' otherwise reports the texts of the first neighbouring parameter that is not itself a hook.
' GH_ClusterInputHook becomes a source of a target parameter and can swap in placeholder data
' during collection. GH_ClusterOutputHook takes its target as its own source. Each hook has an
' attributes class that relays out when the nickname changes, draws a warning palette while the
' hook is unconnected, and gives tooltips based on the connection count.
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Special

  ''' <summary>
  ''' Represents a _Cluster hook param. These are special parameters that are allowed to be part of clusters.
  ''' </summary>
  Public MustInherit Class GH_ClusterHook
    Inherits GH_Param(Of IGH_Goo)

    ''' <summary>
    ''' Holds the custom name for the I/O parameters.
    ''' </summary>
    Private m_custom_name As String = String.Empty

    ''' <summary>
    ''' Holds the custom nickname for the I/O parameters.
    ''' </summary>
    Private m_custom_nickname As String = String.Empty

    ''' <summary>
    ''' Holds the custom description for the I/O parameters.
    ''' </summary>
    Private m_custom_description As String = String.Empty

    ''' <summary>
    ''' The instance description is passed on to the base constructor unchanged.
    ''' </summary>
    Public Sub New(tag As IGH_InstanceDescription)
      MyBase.New(tag)
    End Sub

    ''' <summary>
    ''' The setter turns Nothing into an empty string, so the getter never returns Nothing. An empty
    ''' value means no override, and the Name getter then falls back to a neighbouring parameter.
    ''' </summary>
    Public Property CustomName As String
      Get
        Return m_custom_name
      End Get
      Set(value As String)
        If value Is Nothing Then
          m_custom_name = String.Empty
          Return
        End If

        m_custom_name = value
      End Set
    End Property

    ''' <summary>
    ''' Nothing is normalised to an empty string here too, which the NickName getter treats as no
    ''' override.
    ''' </summary>
    Public Property CustomNickName As String
      Get
        Return m_custom_nickname
      End Get
      Set(value As String)
        If value Is Nothing Then
          m_custom_nickname = String.Empty
          Return
        End If

        m_custom_nickname = value
      End Set
    End Property

    ''' <summary>
    ''' Nothing becomes an empty string, which the Description getter treats as no override.
    ''' </summary>
    Public Property CustomDescription As String
      Get
        Return m_custom_description
      End Get
      Set(value As String)
        If value Is Nothing Then
          m_custom_description = String.Empty
          Return
        End If

        m_custom_description = value
      End Set
    End Property

    ''' <summary>
    ''' Precedence is custom name, then the first non-hook source, then the first non-hook
    ''' recipient, then the base name. For example, an input hook with no custom name and one
    ''' recipient named "Radius" reports "Radius".
    ''' </summary>
    Public Overrides Property Name As String
      Get
        If Not String.IsNullOrEmpty(CustomName) Then Return CustomName

        'Otherwise return what we're paired with.
        For Each source As IGH_Param In Sources
          ' Hooks are skipped because two hooks wired to each other would otherwise call each
          ' other's getters without end.
          If TypeOf source Is GH_ClusterHook Then Continue For
          Return source.Name
        Next

        For Each recipient As IGH_Param In Recipients
          If TypeOf recipient Is GH_ClusterHook Then Continue For
          Return recipient.Name
        Next

        Return MyBase.Name
      End Get
      Set(value As String)
        ' This writes the base name, not CustomName, so the getter still prefers a custom name or
        ' a non-hook neighbour over the value set here.
        MyBase.Name = value
      End Set
    End Property

    ''' <summary>
    ''' The lookup order matches Name: custom nickname, first non-hook source, first non-hook
    ''' recipient, base nickname.
    ''' </summary>
    Public Overrides Property NickName As String
      Get
        If Not String.IsNullOrEmpty(CustomNickName) Then Return CustomNickName

        'Otherwise return what we're paired with.
        For Each source As IGH_Param In Sources
          If TypeOf source Is GH_ClusterHook Then Continue For
          Return source.NickName
        Next

        For Each recipient As IGH_Param In Recipients
          If TypeOf recipient Is GH_ClusterHook Then Continue For
          Return recipient.NickName
        Next

        Return MyBase.NickName
      End Get
      Set(value As String)
        MyBase.NickName = value
      End Set
    End Property

    ''' <summary>
    ''' The lookup order matches Name: custom description, first non-hook source, first non-hook
    ''' recipient, base description.
    ''' </summary>
    Public Overrides Property Description As String
      Get
        If Not String.IsNullOrEmpty(CustomDescription) Then Return CustomDescription

        'Otherwise return what we're paired with.
        For Each source As IGH_Param In Sources
          If TypeOf source Is GH_ClusterHook Then Continue For
          Return source.Description
        Next

        For Each recipient As IGH_Param In Recipients
          If TypeOf recipient Is GH_ClusterHook Then Continue For
          Return recipient.Description
        Next

        Return MyBase.Description
      End Get
      Set(value As String)
        MyBase.Description = value
      End Set
    End Property

    Public Overrides ReadOnly Property Kind As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    ''' <summary>
    ''' Adds nothing to the context menu and returns False.
    ''' </summary>
    Public Overrides Function AppendMenuItems(menu As System.Windows.Forms.ToolStripDropDown) As Boolean
      Return False
    End Function

    ''' <summary>
    ''' The three custom strings are written under keys that Read looks up by the same names, before
    ''' the base parameter data.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      writer.SetString("CustomName", CustomName)
      writer.SetString("CustomNickName", CustomNickName)
      writer.SetString("CustomDescription", CustomDescription)
      Return MyBase.Write(writer)
    End Function

    ''' <summary>
    ''' The fields are cleared first so that any key missing from the archive leaves an empty string
    ''' rather than a stale value. TryGetString then fills the fields directly.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      CustomName = String.Empty
      CustomNickName = String.Empty
      CustomDescription = String.Empty
      reader.TryGetString("CustomName", m_custom_name)
      reader.TryGetString("CustomNickName", m_custom_nickname)
      reader.TryGetString("CustomDescription", m_custom_description)
      Return MyBase.Read(reader)
    End Function
  End Class

  ''' <summary>
  ''' The input hook is drawn with only an output grip, because data leaves it towards its
  ''' recipients inside the cluster.
  ''' </summary>
  Public Class GH_ClusterInputHookAttributes
    Inherits GH_ClusterHookAttributes(Of GH_ClusterInputHook)

    ''' <summary>
    ''' Holds the nickname used for the last layout. Render compares against it to detect a change.
    ''' </summary>
    Private m_currentNickName As String = String.Empty

    Public Sub New(owner As GH_ClusterInputHook)
      MyBase.New(owner)
    End Sub

    Public Overrides ReadOnly Property HasInputGrip As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides ReadOnly Property HasOutputGrip As Boolean
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Moves the base grip position one unit to the left.
    ''' </summary>
    Public Overrides ReadOnly Property OutputGrip As System.Drawing.PointF
      Get
        Dim point As System.Drawing.PointF = MyBase.OutputGrip
        point.X -= 1
        Return point
      End Get
    End Property

    ''' <summary>
    ''' The description follows the recipient count: zero gives a warning, one gives the singular
    ''' text, and more gives the count.
    ''' </summary>
    Public Overrides Sub SetupTooltip(canvasPoint As System.Drawing.PointF, e As GUI.GH_TooltipDisplayEventArgs)
      e.Icon = Owner.Icon_24x24
      e.Title = Owner.Name
      e.Text = Owner.Description
      Dim numRecipients As Integer = Owner.Recipients.Count
      If numRecipients = 0 Then
        e.Description = "Cluster inputs should have at least one recipient."
      ElseIf numRecipients = 1 Then
        e.Description = "This cluster input provides data to a single recipient."
      ElseIf numRecipients > 1 Then
        e.Description = String.Format("This cluster input provides data to {0} recipients.",
          Owner.Recipients.Count)
      End If
    End Sub

    ''' <summary>
    ''' A changed nickname expires and redoes the layout before drawing, so Bounds and NameBounds
    ''' are recomputed first. Only the Objects channel draws anything.
    ''' </summary>
    Protected Overrides Sub Render(canvas As GUI.Canvas.GH_Canvas, graphics As System.Drawing.Graphics,
      channel As GUI.Canvas.GH_CanvasChannel)
      If Owner.NickName <> m_currentNickName Then
        m_currentNickName = Owner.NickName
        ExpireLayout()
        Layout()
      End If

      Select Case channel
        Case GUI.Canvas.GH_CanvasChannel.Objects
          ' Drawing stops when Bounds, padded by 10, lies outside the viewport.
          If Not canvas.Viewport.IsVisible(Bounds, 10) Then Return
          Dim palette As GUI.Canvas.GH_PaletteStyle = GUI.Canvas.GH_Skin.palette_normal_standard
          ' The warning palette marks an input with no recipients, matching the zero-recipient
          ' tooltip.
          If Owner.Recipients.Count = 0 Then
            If Selected Then
              palette = GUI.Canvas.GH_Skin.palette_warning_selected
            Else
              palette = GUI.Canvas.GH_Skin.palette_warning_standard
            End If
          Else
            If Selected Then
              palette = GUI.Canvas.GH_Skin.palette_black_selected
            Else
              palette = GUI.Canvas.GH_Skin.palette_black_standard
            End If
          End If

          GUI.Canvas.GH_CapsuleRenderEngine.RenderOutputGrip(graphics, canvas.Viewport.Zoom, OutputGrip, True)
          RenderHookShape(graphics, canvas.Viewport.Zoom, Bounds, palette)
          RenderNameShape(graphics, canvas.Viewport.Zoom, NameBounds, palette)

          ' The text alpha comes from ZoomFadeLow. At 0 the nickname is not drawn at all.
          Dim alpha As Integer = GUI.Canvas.GH_Canvas.ZoomFadeLow
          If alpha > 0 Then
            canvas.SetSmartTextRenderingHint()
            Dim brush As New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(alpha, System.Drawing.Color.Black))
            graphics.DrawString(
              Owner.NickName,
              GH_FontServer.StandardAdjusted,
              brush,
              NameBounds,
              GUI.GH_TextRenderingConstants.CenterCenter
              )
            ' The brush is disposed by hand once the text is drawn.
            brush.Dispose()
          End If
      End Select
    End Sub
  End Class

  ''' <summary>
  ''' Attributes for an output hook. It has only an input grip, because data leaves the cluster
  ''' through it.
  ''' </summary>
  Public Class GH_ClusterOutputHookAttributes
    Inherits GH_ClusterHookAttributes(Of GH_ClusterOutputHook)

    ''' <summary>
    ''' Holds the nickname from the last layout, so Render can relayout when Owner.NickName differs.
    ''' </summary>
    Private m_currentNickName As String = String.Empty

    Public Sub New(owner As GH_ClusterOutputHook)
      MyBase.New(owner)
    End Sub

    Public Overrides ReadOnly Property HasInputGrip As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides ReadOnly Property HasOutputGrip As Boolean
      Get
        Return False
      End Get
    End Property

    ''' <summary>
    ''' Moves the base grip position one unit to the right.
    ''' </summary>
    Public Overrides ReadOnly Property InputGrip As System.Drawing.PointF
      Get
        Dim point As System.Drawing.PointF = MyBase.InputGrip
        point.X += 1
        Return point
      End Get
    End Property

    ''' <summary>
    ''' The description follows SourceCount: zero gives a warning, one gives the singular text, and
    ''' anything else gives the count.
    ''' </summary>
    Public Overrides Sub SetupTooltip(canvasPoint As System.Drawing.PointF, e As GUI.GH_TooltipDisplayEventArgs)
      e.Icon = Owner.Icon_24x24
      e.Title = Owner.Name
      e.Text = Owner.Description
      Select Case Owner.SourceCount
        Case 0
          e.Description = "Cluster outputs should have at least one source."
        Case 1
          e.Description = "This cluster output collects data from a single source."
        Case Else
          e.Description = String.Format("This cluster output collects data from {0} sources.", Owner.SourceCount)
      End Select
    End Sub

    ''' <summary>
    ''' After the same nickname-driven relayout as the input hook, the Wires channel draws incoming
    ''' wires from the sources, and the Objects channel draws the grip, shapes and text.
    ''' </summary>
    Protected Overrides Sub Render(canvas As GUI.Canvas.GH_Canvas, graphics As System.Drawing.Graphics,
      channel As GUI.Canvas.GH_CanvasChannel)
      If Owner.NickName <> m_currentNickName Then
        m_currentNickName = Owner.NickName
        ExpireLayout()
        Layout()
      End If

      Select Case channel
        Case GUI.Canvas.GH_CanvasChannel.Wires
          ' Wires are drawn only when at least one source exists.
          If Owner.SourceCount > 0 Then RenderIncomingWires(canvas.Painter, Owner.Sources, Owner.WireDisplay)
        Case GUI.Canvas.GH_CanvasChannel.Objects
          If Not canvas.Viewport.IsVisible(Bounds, 10) Then Return
          Dim palette As GUI.Canvas.GH_PaletteStyle
          ' With no source the warning palette is used. Selection picks the selected or standard
          ' variant in both branches.
          If Owner.SourceCount = 0 Then
            palette = If(Selected, GUI.Canvas.GH_Skin.palette_warning_selected, GUI.Canvas.GH_Skin.palette_warning_standard)
          Else
            palette = If(Selected, GUI.Canvas.GH_Skin.palette_black_selected, GUI.Canvas.GH_Skin.palette_black_standard)
          End If

          GUI.Canvas.GH_CapsuleRenderEngine.RenderInputGrip(graphics, canvas.Viewport.Zoom, InputGrip, True)
          RenderHookShape(graphics, canvas.Viewport.Zoom, Bounds, palette)
          RenderNameShape(graphics, canvas.Viewport.Zoom, NameBounds, palette)

          ' At alpha 0 the nickname text is skipped.
          Dim alpha As Integer = GUI.Canvas.GH_Canvas.ZoomFadeLow
          If alpha > 0 Then
            canvas.SetSmartTextRenderingHint()
            Using brush As New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(alpha, System.Drawing.Color.Black))
              graphics.DrawString(Owner.NickName, GH_FontServer.StandardAdjusted, brush, NameBounds, GUI.GH_TextRenderingConstants.CenterCenter)
            End Using
          End If
      End Select
    End Sub
  End Class

  Public Class GH_ClusterInputHook
    Inherits GH_ClusterHook

    ''' <summary>
    ''' Stays Nothing until SetPlaceholderData is called. While set, it replaces the collected data.
    ''' </summary>
    Private m_placeholderData As GH_Structure(Of IGH_Goo)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Cluster Input", "Input", "Represents a cluster input parameter", "Params",
        "Util"))
    End Sub

    ''' <summary>
    ''' Attributes must exist before Pivot is set. The pivot is 100 units left of and 12 up from the
    ''' target's input grip, so a grip at (500, 300) gives a pivot at (400, 288).
    ''' </summary>
    Public Sub New(target As IGH_Param)
      Me.New()
      Me.CreateAttributes()
      Me.Attributes.Pivot = target.Attributes.InputGrip - New System.Drawing.Size(100, 12)
      Me.Attributes.ExpireLayout()
      ' These setters write the base texts. The getters may still report the target's texts,
      ' because the target becomes a recipient below.
      Me.Name = target.Name
      Me.NickName = target.NickName
      Me.Description = target.Description

      ' The hook is registered as a source of the target, so data flows from the hook into it.
      target.AddSource(Me)
    End Sub

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_ClusterInputHookAttributes(Me)
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return ObjID
      End Get
    End Property

    ''' <summary>
    ''' A fixed identifier for the input hook type. ComponentGuid returns the same value.
    ''' </summary>
    Public Shared ReadOnly Property ObjID As Guid
      Get
        Return New Guid("{448DE216-3A12-43cf-A135-E3BFAFC87744}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.tertiary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ClusterInput_24x24
      End Get
    End Property

    Protected Overrides Function InstantiateT() As IGH_Goo
      ' New empty items are object wrappers, so the hook can carry any type.
      Return New GH_ObjectWrapper()
    End Function

    Protected Overrides Function PreferredCast(data As Object) As IGH_Goo
      Dim wrapper As IGH_Goo = GH_Convert.ToGoo(data)
      Return If(wrapper, Nothing)
    End Function

    ''' <summary>
    ''' After collection the data goes through the same generic cleanup that Param_GenericObject
    ''' provides.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      Parameters.Param_GenericObject.GenericDataCleanup(m_data)
    End Sub

    Public Sub SetPlaceholderData(data As GH_Structure(Of IGH_Goo))
      m_placeholderData = data
    End Sub

    Public Sub ClearPlaceholderData()
      ' Passing Nothing makes CollectVolatileData_Custom leave m_data as it is.
      SetPlaceholderData(Nothing)
    End Sub

    ''' <summary>
    ''' When placeholder data is set, m_data is pointed at it. Otherwise m_data is not touched here.
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_Custom()
      If m_placeholderData IsNot Nothing Then
        m_data = m_placeholderData
      End If
    End Sub
  End Class

  ''' <summary>
  ''' The output hook gathers data from a parameter inside the cluster and exposes it as a cluster
  ''' output.
  ''' </summary>
  Public Class GH_ClusterOutputHook
    Inherits GH_ClusterHook

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Cluster Output", "Output", "Represents a cluster output parameter", "Params",
        "Util"))
    End Sub

    Public Sub New(target As IGH_Param)
      Me.New()
      Me.CreateAttributes()
      ' The pivot is 40 units right of and 12 up from the target's output grip, so a grip at (500,
      ' 300) gives a pivot at (540, 288).
      Me.Attributes.Pivot = target.Attributes.OutputGrip + New System.Drawing.Size(40, -12)
      Me.Attributes.ExpireLayout()
      Me.Name = target.Name
      Me.NickName = target.NickName
      Me.Description = target.Description

      ' Unlike the input hook, the target becomes this hook's source, so data flows from the
      ' target into the hook.
      Me.AddSource(target)
    End Sub

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_ClusterOutputHookAttributes(Me)
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return ObjID
      End Get
    End Property

    ''' <summary>
    ''' A fixed identifier for the output hook type, distinct from the input hook's and returned by
    ''' ComponentGuid.
    ''' </summary>
    Public Shared ReadOnly Property ObjID As Guid
      Get
        Return New Guid("{A4B285FE-2E13-4204-B65C-189AA6704DA5}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.tertiary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ClusterOutput_24x24
      End Get
    End Property

    Protected Overrides Function InstantiateT() As IGH_Goo
      ' Empty items are object wrappers, the same as in the input hook.
      Return New GH_ObjectWrapper()
    End Function

    Protected Overrides Function PreferredCast(data As Object) As IGH_Goo
      Dim wrapper As IGH_Goo = GH_Convert.ToGoo(data)
      Return If(wrapper, Nothing)
    End Function

    Protected Overrides Sub OnVolatileDataCollected()
      ' The collected data is cleaned up with the generic object routine, the same as in the input
      ' hook.
      Parameters.Param_GenericObject.GenericDataCleanup(m_data)
    End Sub
  End Class
End Namespace
