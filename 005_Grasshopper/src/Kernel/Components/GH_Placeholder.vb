' Keeps document objects known only by a type guid, a name and plugin info, preserving their place
' on the canvas, their wires and their saved data. GH_PlaceholderComponent.Read copies the stored
' chunk and rebuilds one GH_PlaceholderParameter for each param_input and param_output sub-chunk,
' while GH_PlaceholderParameter.Read handles a lone floating parameter the same way. Write on both
' only replays the copied chunk, so a successful Read must come first. The attribute classes draw
' grey grip dots and a dashed white capsule, and refuse picking, tooltips and message balloons.
' The component attributes place their child parameters along the left and right edges of the
' stored bounds.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports Rhino.Geometry
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.GUI.Canvas
Imports GH_IO.Serialization
Imports System.Drawing.Drawing2D

Namespace Grasshopper.Kernel.Components
#Region "Placeholder input object"

  '''<summary>
  ''' The Placeholder Input parameter handles any incoming wires.
  ''' It simply draws an input grip for that purpose.
  '''</summary>
  Friend NotInheritable Class GH_PlaceholderInputAttributes
    Inherits GH_Attributes(Of GH_PlaceholderParameter)

    '''<summary>
    ''' Creates new Placeholder Attributes.
    ''' </summary>
    Public Sub New(ByVal owner As GH_PlaceholderParameter)
      MyBase.New(owner)
    End Sub

    ''' <summary>
    ''' Only an input grip is exposed, so wires from sources can end on this parameter;
    ''' HasOutputGrip stays False.
    ''' </summary>
    Public Overrides ReadOnly Property HasInputGrip() As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides ReadOnly Property HasOutputGrip() As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides Function IsPickRegion(ByVal point As PointF) As Boolean
      ' Picking always fails, so the canvas cannot select or drag the parameter apart from its
      ' component.
      Return False
    End Function

    Public Overrides Function IsPickRegion(ByVal box As RectangleF, ByVal method As GH_PickBox) As Boolean
      Return False
    End Function

    Public Overrides ReadOnly Property AllowMessageBalloon() As Boolean
      Get
        Return False
      End Get
    End Property

    ''' <summary>
    ''' The Pivot and Bounds of this parameter are set directly by
    ''' GH_PlaceholderComponentAttributes.Layout.
    ''' </summary>
    Protected Overrides Sub Layout()
      'We don't layout placeholder parameters. They are part of the component.
    End Sub

    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
      ' Only wires are drawn here; the grip dot is painted by the component attributes in the
      ' Objects channel.
      If channel = GH_CanvasChannel.Wires Then
        ' Sources holds the GH_ProxyParameter instances that CreateInputPlaceholder builds from
        ' the saved source guids.
        MyBase.RenderIncomingWires(canvas.Painter, Owner.Sources, GH_ParamWireDisplay.[default])
      End If
    End Sub

  End Class

  '''<summary>
  ''' The Placeholder Output parameter handles any outgoing wires.
  ''' It simply draws an output grip for that purpose.
  '''</summary>
  Friend NotInheritable Class GH_PlaceholderOutputAttributes
    Inherits GH_Attributes(Of GH_PlaceholderParameter)

    '''<summary>
    ''' Creates new Placeholder Parameter Attributes.
    ''' </summary>
    Public Sub New(ByVal owner As GH_PlaceholderParameter)
      MyBase.New(owner)
    End Sub

    Public Overrides ReadOnly Property HasInputGrip() As Boolean
      Get
        Return False
      End Get
    End Property

    ''' <summary>
    ''' Only an output grip is exposed; incoming wires are handled by GH_PlaceholderInputAttributes
    ''' instead.
    ''' </summary>
    Public Overrides ReadOnly Property HasOutputGrip() As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides Function IsPickRegion(ByVal point As PointF) As Boolean
      Return False
    End Function

    Public Overrides Function IsPickRegion(ByVal box As RectangleF, ByVal method As GH_PickBox) As Boolean
      Return False
    End Function

    Public Overrides ReadOnly Property AllowMessageBalloon() As Boolean
      Get
        Return False
      End Get
    End Property

    Protected Overrides Sub Layout()
      'We don't layout placeholder parameters. They are part of the component.
    End Sub

    ''' <summary>
    ''' Nothing is drawn in any channel; the output dot comes from
    ''' GH_PlaceholderComponentAttributes.Render.
    ''' </summary>
    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
    End Sub

  End Class

  '''<summary>
  ''' The Placeholder Stub Parameter can handle incoming and outgoing wires.
  ''' It draws both an input and an output grip.
  ''' This is reserved for floating parameters.
  '''</summary>
  Friend NotInheritable Class GH_PlaceholderFloatingAttributes
    Inherits GH_Attributes(Of GH_PlaceholderParameter)
    ''' <summary>
    ''' Bounds and Pivot live in plain fields because Layout computes nothing;
    ''' GH_PlaceholderParameter.Read fills them from the saved Attributes chunk.
    ''' </summary>
    Private _Bounds As RectangleF
    Private _Pivot As PointF

    '''<summary>
    ''' Creates new Placeholder stub Attributes.
    ''' </summary>
    Public Sub New(ByVal owner As GH_PlaceholderParameter)
      MyBase.New(owner)
    End Sub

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

    Public Overrides Property Bounds() As RectangleF
      Get
        Return _Bounds
      End Get
      Set (ByVal value As RectangleF)
        _Bounds = value
      End Set
    End Property

    Public Overrides Property Pivot() As PointF
      Get
        Return _Pivot
      End Get
      Set (ByVal value As PointF)
        _Pivot = value
      End Set
    End Property

    Protected Overrides Sub Layout()
      'Placeholders have no Layout.
    End Sub

    ''' <summary>
    ''' Because Layout is empty, the stored Bounds and Pivot stay exactly as they were read.
    ''' </summary>
    Public Overrides Sub ExpireLayout()
      'Since placeholders have hidden layout - we don't want them to bubble up to the user.
    End Sub

    Public Overrides Function IsPickRegion(ByVal box As RectangleF, ByVal method As GH_PickBox) As Boolean
      Return False
    End Function

    Public Overrides Function IsPickRegion(ByVal point As PointF) As Boolean
      Return False
    End Function

    ''' <summary>
    ''' Tooltips are refused along with picking, so hovering shows nothing for the placeholder.
    ''' </summary>
    Public Overrides Function IsTooltipRegion(ByVal point As PointF) As Boolean
      Return False
    End Function

    Public Overrides ReadOnly Property AllowMessageBalloon() As Boolean
      Get
        Return False
      End Get
    End Property

    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
      If channel = GH_CanvasChannel.Wires Then
        MyBase.RenderIncomingWires(canvas.Painter, Owner.Sources, GH_ParamWireDisplay.[default])
      ElseIf channel = GH_CanvasChannel.Objects Then
        ' An 8 by 8 ellipse centred on the grip; a grip at (100, 50) gives a rectangle starting at
        ' (96, 46).
        Dim marker As New RectangleF(InputGrip.X - 4.0F, InputGrip.Y - 4.0F, 8.0F, 8.0F)
        graphics.FillEllipse(Brushes.DimGray, marker)

        marker = New RectangleF(OutputGrip.X - 4.0F, OutputGrip.Y - 4.0F, 8.0F, 8.0F)
        graphics.FillEllipse(Brushes.DimGray, marker)

        ' Bounds is converted to an integer rectangle with corner radius 3. Because the capsule is
        ' filled white after the dots, it covers any part of a dot lying inside Bounds.
        Dim capsule = GH_CapsuleRenderEngine.CreateRoundedRectangle(GH_Convert.ToRectangle(Bounds), 3)
        Dim pen = New Pen(Color.DimGray, 1.0F)
        pen.DashStyle = Drawing2D.DashStyle.Dash

        graphics.FillPath(Brushes.White, capsule)
        graphics.DrawPath(pen, capsule)
        ' The path and pen are created on every render call, so both are disposed before
        ' returning.
        capsule.Dispose()
        pen.Dispose()
      End If
    End Sub

  End Class

  Friend NotInheritable Class GH_PlaceholderComponentAttributes
    Inherits Attributes.GH_ComponentAttributes
    ''' <summary>
    ''' Like the floating attributes, the bounds and pivot are stored as given;
    ''' GH_PlaceholderComponent.Read sets them from the file.
    ''' </summary>
    Private _Bounds As RectangleF
    Private _Pivot As PointF

    Public Sub New(ByVal owner As GH_PlaceholderComponent)
      MyBase.New(owner)
    End Sub

    Public Overrides ReadOnly Property AllowMessageBalloon() As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides Property Bounds() As RectangleF
      Get
        Return _Bounds
      End Get
      Set (ByVal value As RectangleF)
        _Bounds = value
      End Set
    End Property

    Public Overrides Property Pivot() As PointF
      Get
        Return _Pivot
      End Get
      Set (ByVal value As PointF)
        _Pivot = value
      End Set
    End Property

    Protected Overrides Sub Layout()
      'Start by laying out the input parameters on the left.
      Dim inputCount As Integer = Owner.Params.Input.Count
      ' Math.Max avoids dividing by zero when there are no inputs. A Height of 60 with 3 inputs
      ' gives a spacing of 20, putting the pivots at Top, Top+20 and Top+40.
      Dim inputSpacing As Single = Me.Bounds.Height / Math.Max(inputCount, 1)
      For i As Integer = 0 To inputCount - 1
        Dim item As IGH_Attributes = Owner.Params.Input.Item(i).Attributes
        ' Each input gets a zero-width slice on the left edge, one spacing tall, with its pivot at
        ' the top of the slice.
        item.Pivot = New PointF(Bounds.Left, Bounds.Top + (i * inputSpacing))
        item.Bounds = New RectangleF(item.Pivot, New SizeF(0, inputSpacing))
      Next

      'Then layout the output parameters on the right.
      Dim outputCount As Integer = Owner.Params.Output.Count
      ' The outputs are split the same way, independently of the input count, so both sides span
      ' the full height.
      Dim outputSpacing As Single = Me.Bounds.Height / Math.Max(outputCount, 1)
      For i As Integer = 0 To outputCount - 1
        Dim item As IGH_Attributes = Owner.Params.Output(i).Attributes
        ' Outputs sit on the right edge, mirroring the inputs.
        item.Pivot = New PointF(Me.Bounds.Right, Me.Bounds.Top + (i * outputSpacing))
        item.Bounds = New RectangleF(item.Pivot, New SizeF(0, outputSpacing))
      Next
    End Sub

    Public Overrides Sub ExpireLayout()
      'Since placeholders don't have layout - we don't want them to bubble up to the user.
    End Sub

    Public Overrides Function IsPickRegion(ByVal box As RectangleF, ByVal method As GH_PickBox) As Boolean
      Return False
    End Function

    Public Overrides Function IsPickRegion(ByVal point As PointF) As Boolean
      Return False
    End Function

    Public Overrides Function IsTooltipRegion(ByVal point As PointF) As Boolean
      Return False
    End Function

    ''' <summary>
    ''' The child parameter attributes draw no grips in the Objects channel, so the component paints
    ''' all of them here.
    ''' </summary>
    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
      Select Case channel
        Case GH_CanvasChannel.Wires
          'Nothing special to do here.
          MyBase.Render(canvas, graphics, channel)
        Case GH_CanvasChannel.Objects
          'Draw the grips manually.
          For i As Integer = 0 To Owner.Params.Input.Count - 1
            ' InputGrip comes from the child attributes, whose Bounds were set in Layout.
            Dim input = Owner.Params.Input.Item(i).Attributes

            Dim pivot = input.InputGrip
            Dim marker As New RectangleF(pivot.X - 4.0F, pivot.Y - 4.0F, 8.0F, 8.0F)
            graphics.FillEllipse(Brushes.DimGray, marker)
          Next
          For o As Integer = 0 To Owner.Params.Output.Count - 1
            Dim output = Owner.Params.Output.Item(o).Attributes
            Dim pivot = output.OutputGrip
            Dim marker As New RectangleF(pivot.X - 4.0F, pivot.Y - 4.0F, 8.0F, 8.0F)
            graphics.FillEllipse(Brushes.DimGray, marker)
          Next
          ' The capsule is drawn last and filled white, covering the half of each grip dot that
          ' lies inside Bounds.
          Dim capsule = GH_CapsuleRenderEngine.CreateRoundedRectangle(GH_Convert.ToRectangle(Bounds), 3)
          Dim pen = New Pen(Color.DimGray, 1.0F)
          pen.DashStyle = Drawing2D.DashStyle.Dash
          graphics.FillPath(Brushes.White, capsule)
          graphics.DrawPath(pen, capsule)
          capsule.Dispose()
          pen.Dispose()
      End Select
    End Sub
  End Class

  Partial Friend NotInheritable Class GH_PlaceholderParameter
    Inherits GH_Param(Of IGH_Goo)
    Implements IGH_PlaceholderObject

    ''' <summary>
    ''' These hold the identity given at construction; _chunk is the copy of the last successfully
    ''' read data, and Write replays it.
    ''' </summary>
    Private _objectGuid As Guid
    Private _objectName As String
    Private _PluginInfo As GH_Document.PluginInfo
    Private _chunk As GH_Chunk

    Public Sub New(objectTypeGuid As Guid, objectTypeName As String, plugin As GH_Document.PluginInfo)
      ' No name, nickname, description, category or subcategory is given; tree access is used.
      MyBase.New(String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, GH_ParamAccess.tree)
      Me._objectGuid = objectTypeGuid
      Me._objectName = objectTypeName
      Me._PluginInfo = plugin
    End Sub

    ''' <summary>
    ''' Attributes already assigned are kept, such as the input or output attributes set by
    ''' GH_PlaceholderComponent; only a parameter without attributes gets floating ones.
    ''' </summary>
    Public Overrides Sub CreateAttributes()
      If m_attributes Is Nothing Then
        m_attributes = New GH_PlaceholderFloatingAttributes(Me)
      End If
    End Sub

    ''' <summary>
    ''' The setter discards the value, so Name always returns the name passed to the constructor.
    ''' </summary>
    Public Overrides Property Name As String
      Get
        Return _objectName
      End Get
      Set (value As String)
      End Set
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Hidden exposure keeps the placeholder out of the places that list visible objects.
        Return GH_Exposure.hidden
      End Get
    End Property

    ''' <summary>
    ''' Reports the stored type guid instead of one belonging to this class.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return _objectGuid
      End Get
    End Property

    Friend ReadOnly Property PluginInfo As GH_Document.PluginInfo Implements IGH_PlaceholderObject.PluginInfo
      Get
        Return _PluginInfo
      End Get
    End Property

    Friend ReadOnly Property OriginalChunk As GH_Chunk Implements IGH_PlaceholderObject.OriginalChunk
      Get
        Return _chunk
      End Get
    End Property

    Public Overrides Function Read(reader As GH_IReader) As Boolean

      ' Cleared first so that a failed read leaves no stale copy, and Write then returns False.
      _chunk = Nothing

      Try
        ' Only GH_Chunk readers are accepted; any other reader makes Read return False.
        Dim chunk = TryCast(reader, GH_Chunk)

        If (chunk Is Nothing) Then Return False
        ' If the Attributes chunk is missing, the next Get call on Nothing throws, and the Catch
        ' returns False.
        Dim chunkAttributes = chunk.FindChunk("Attributes")
        Dim guid = chunk.GetGuid("InstanceGuid")
        Dim pivot = chunkAttributes.GetDrawingPointF("Pivot")
        Dim bounds = chunkAttributes.GetDrawingRectangleF("Bounds")

        ' The object takes the instance guid stored in the file instead of a new one.
        Me.NewInstanceGuid(guid)

        ' Stored geometry is applied only when the attributes are floating ones; other attributes
        ' are left unchanged.
        Dim floatingAttributes = TryCast(m_attributes, GH_PlaceholderFloatingAttributes)

        If (floatingAttributes IsNot Nothing) Then
          floatingAttributes.Pivot = pivot
          floatingAttributes.Bounds = bounds
        End If

        Dim sourceCount = reader.GetInt32("SourceCount")

        ' Sources are cleared before they are added, so reading twice does not duplicate wires.
        Me.Sources.Clear()
        For j As Integer = 0 To sourceCount - 1
          Dim sourceGuid = reader.GetGuid("Source", j)
          ' Each source becomes a GH_ProxyParameter that carries only the saved guid.
          Me.AddSource(New GH_ProxyParameter(sourceGuid))
        Next

        ' The copy is taken last, so it exists only when every earlier read succeeded.
        _chunk = chunk.CopyValuesToChunk()

        Return True

      Catch ex As Exception

        _chunk = Nothing
        Return False

      End Try

    End Function

    Public Overrides Function Write(writer As GH_IWriter) As Boolean

      ' Write outputs only the copied values; without a successful Read it writes nothing and
      ' returns False.
      If (_chunk IsNot Nothing) Then

        TryCast(writer, GH_Chunk).CopyValuesFromChunk(_chunk)

        Return True

      End If

      Return False

    End Function

  End Class

  Partial Friend NotInheritable Class GH_PlaceholderComponent
    Inherits GH_Component
    Implements IGH_PlaceholderObject

    Private _objectGuid As Guid
    Private _objectName As String
    Private _PluginInfo As GH_Document.PluginInfo
    Private _chunk As GH_Chunk

    Public Sub New(objectTypeGuid As Guid, objectTypeName As String, plugin As GH_Document.PluginInfo)
      MyBase.New(String.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
      Me._objectGuid = objectTypeGuid
      Me._objectName = objectTypeName
      Me._PluginInfo = plugin
    End Sub

    ''' <summary>
    ''' Reports the type guid passed to the constructor, as the parameter placeholder does.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return _objectGuid
      End Get
    End Property

    ''' <summary>
    ''' The setter ignores the value, so the constructor name always stands.
    ''' </summary>
    Public Overrides Property Name As String
      Get
        Return _objectName
      End Get
      Set (value As String)
      End Set
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Friend ReadOnly Property PluginInfo As GH_Document.PluginInfo Implements IGH_PlaceholderObject.PluginInfo
      Get
        Return _PluginInfo
      End Get
    End Property

    Friend ReadOnly Property OriginalChunk As GH_Chunk Implements IGH_PlaceholderObject.OriginalChunk
      Get
        Return _chunk
      End Get
    End Property

    ''' <summary>
    ''' GH_PlaceholderComponentAttributes gives the Layout that positions the rebuilt child
    ''' parameters.
    ''' </summary>
    Public Overrides Sub CreateAttributes()
      If m_attributes Is Nothing Then
        m_attributes = New GH_PlaceholderComponentAttributes(Me)
      End If
    End Sub

    Public Overrides Function Read(reader As GH_IReader) As Boolean

      ' Both the copy and the parameters are reset first, so a re-read starts from nothing.
      _chunk = Nothing
      Params.Clear()

      Try
        Dim chunk = TryCast(reader, GH_Chunk)

        If (chunk Is Nothing) Then Return False
        Dim chunkAttributes = chunk.FindChunk("Attributes")
        Dim guid = chunk.GetGuid("InstanceGuid")
        Dim pivot = chunkAttributes.GetDrawingPointF("Pivot")
        Dim bounds = chunkAttributes.GetDrawingRectangleF("Bounds")

        Me.NewInstanceGuid(guid)

        ' Stored geometry is applied only when the attributes are the component placeholder type.
        Dim floatingAttributes = TryCast(m_attributes, GH_PlaceholderComponentAttributes)

        If (floatingAttributes IsNot Nothing) Then
          floatingAttributes.Pivot = pivot
          floatingAttributes.Bounds = bounds
        End If

        Dim inputGuids = New List(Of Guid)()
        Dim i As Integer = 0
        Do
          ' Indices are read from 0 until the first missing one; saved param_input chunks 0, 1 and
          ' 3 rebuild only 0 and 1.
          Dim inputChunk = chunk.FindChunk("param_input", i)
          If (inputChunk Is Nothing) Then Exit Do
          CreateInputPlaceholder(inputChunk)
          i += 1
        Loop While (i <= Int32.MaxValue)

        Dim outputGuids = New List(Of Guid)()
        Dim o As Integer = 0
        Do
          ' Outputs use the same rule with param_output chunks.
          Dim outputChunk = chunk.FindChunk("param_output", o)
          If (outputChunk Is Nothing) Then Exit Do
          CreateOutputPlaceholder(outputChunk)
          o += 1
        Loop While (o <= Int32.MaxValue)

        ' Listeners are notified once, after all parameters are registered.
        Params.OnParametersChanged()

        _chunk = chunk.CopyValuesToChunk()

        Return True

      Catch ex As Exception

        ' Notification also happens on failure, because some parameters may already have been
        ' registered before the exception.
        Params.OnParametersChanged()
        _chunk = Nothing
        Return False

      End Try

    End Function

    Private Sub CreateInputPlaceholder(reader As GH_IReader)
      Dim guid = reader.GetGuid("InstanceGuid")
      ' Child placeholders get an empty type guid, name and plugin info; only their instance guid
      ' and sources come from the file.
      Dim param = New GH_PlaceholderParameter(Guid.Empty, String.Empty, New GH_Document.PluginInfo())
      param.NewInstanceGuid(guid)

      Dim sources = reader.GetInt32("SourceCount")

      For j As Integer = 0 To sources - 1
        Dim sourceGuid = reader.GetGuid("Source", j)
        param.AddSource(New GH_ProxyParameter(sourceGuid))
      Next

      ' Assigning input attributes here means CreateAttributes keeps them and does not substitute
      ' floating ones.
      param.Attributes = New GH_PlaceholderInputAttributes(param)

      Params.RegisterInputParam(param)
    End Sub

    ''' <summary>
    ''' Outputs read only their instance guid; no sources are read for them.
    ''' </summary>
    Private Sub CreateOutputPlaceholder(reader As GH_IReader)
      Dim guid = reader.GetGuid("InstanceGuid")
      Dim param = New GH_PlaceholderParameter(Guid.Empty, String.Empty, New GH_Document.PluginInfo())
      param.NewInstanceGuid(guid)
      param.Attributes = New GH_PlaceholderOutputAttributes(param)

      Params.RegisterOutputParam(param)
    End Sub

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      If (_chunk IsNot Nothing) Then

        TryCast(writer, GH_Chunk).CopyValuesFromChunk(_chunk)
        Return True
      End If

      Return False
    End Function

    ''' <summary>
    ''' Parameters come only from Read, never from registration.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
      'Nothing to do.
    End Sub

    ''' <summary>
    ''' Outputs, likewise, are created only in Read.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
      'Nothing to do.
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      ' No data is read or written; the solve only disables gap logic.
      DA.DisableGapLogic()
    End Sub

  End Class

#End Region


End Namespace
