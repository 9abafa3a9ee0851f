' Provides a parameter that outputs one boolean, the toggle's stored value, as a single item at
' path {0} whenever its data is collected. The value changes through the Value property, through
' LoadState, or through clicks on the nested remote-panel proxy. Both LoadState and a proxy click
' then expire the solution so downstream objects recompute. Write and Read persist the value under
' "ToggleValue" ahead of the base parameter data. SaveState and LoadState round-trip it as the
' strings "True" and "False".
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.RemotePanel
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Special
  Public Class GH_BooleanToggle
    Inherits GH_Param(Of GH_Boolean)
    Implements IGH_StateAwareObject
    Implements IRcpAwareObject

#Region " Interface properties "
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Boolean Toggle", "Toggle", "Boolean (true/false) toggle", "Params", "Input"))
    End Sub
    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_BooleanToggleAttributes(Me)
    End Sub

    ''' <summary>
    ''' Backing field read by SaveState and CollectVolatileData_Custom, and through Value by the
    ''' proxy; a newly created toggle starts at False.
    ''' </summary>
    Private m_value As Boolean = False

    Public Property Value As Boolean
      Get
        Return m_value
      End Get
      Set(ByVal value As Boolean)
        m_value = value
      End Set
    End Property

    Protected Overrides Sub CollectVolatileData_Custom()
      ' Clearing first means the output holds exactly one item however often data is collected;
      ' with the value True the tree is {0}: [True].
      m_data.Clear()
      m_data.Append(New GH_Boolean(m_value), New GH_Path(0))
    End Sub
    Public Overrides ReadOnly Property Kind As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_BooleanToggle2_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property DataType As GH_ParamData
      Get
        Return GH_ParamData.local
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{2E78987B-9DFB-42a2-8B76-3923AC8BD91A}")
      End Get
    End Property
    Public Overrides ReadOnly Property IconCapableUI As Boolean
      Get
        Return False
      End Get
    End Property
    ''' <summary>
    ''' The body is empty and does not call the base, so no extra menu items are added for this
    ''' parameter.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
    End Sub
#End Region

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      writer.SetBoolean("ToggleValue", Value)
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Value = reader.GetBoolean("ToggleValue")
      Return MyBase.Read(reader)
    End Function

    Public Function SaveState() As String Implements IGH_StateAwareObject.SaveState
      ' Round-trips with LoadState: True gives "True", which LoadState maps back to True.
      Return If(m_value, "True", "False")
    End Function
    Public Sub LoadState(state As String) Implements IGH_StateAwareObject.LoadState
      ' The comparison ignores case, so "true" or "TRUE" also give True; any other non-null string
      ' gives False rather than an error.
      m_value = state.Equals("True", StringComparison.OrdinalIgnoreCase)
      ExpireSolution(False)
    End Sub

    Public Function PublishRcpItem() As IRcpItem Implements IRcpAwareObject.PublishRcpItem
      Return New GH_BooleanTogglePublishProxy(Me)
    End Function

    Public Class GH_BooleanTogglePublishProxy
      Inherits RcpDocumentObjectItem(Of GH_BooleanToggle)

      Public Sub New(owner As GH_BooleanToggle)
        MyBase.New(owner)
      End Sub

      Public Overrides ReadOnly Property DesiredHeight As Integer
        Get
          ' Row height of 16 is passed through UiAdjust so the proxy scales with the interface.
          Return UiAdjust(16)
        End Get
      End Property

      Private ReadOnly Property CheckBounds As Rectangle
        Get
          ' A square box at the left edge of the item, its side equal to the client height; a
          ' 200x16 client gives a 16x16 box.
          Dim bounds As Rectangle = ClientBounds
          bounds.Width = bounds.Height
          Return bounds
        End Get
      End Property

      Private ReadOnly Property NameBounds As Rectangle
        Get
          Dim bounds As Rectangle = ClientBounds
          ' Text starts after the box plus a UiAdjust(10) gap; with a 200x16 client at X=0 and
          ' UiAdjust(10) returning 10, the name spans X 26 to 200, width 174.
          bounds.X += bounds.Height + UiAdjust(10)
          bounds.Width -= bounds.Height + UiAdjust(10)
          Return bounds
        End Get
      End Property

      Public Overrides Sub Render(G As Graphics)

        ' Antialiasing is off so the 2-pixel box edges stay crisp; HighQuality is set at the end
        ' of the method.
        G.SmoothingMode = Drawing2D.SmoothingMode.None

        ' Without an owner there is no value or nickname to show, so an error-coloured outline and
        ' the text "Toggle missing" are drawn instead.
        If Owner Is Nothing Then

          Dim bounds As Rectangle = CheckBounds
          Dim pens As Pen = New Pen(RcpItem.ErrorHint, 2.0F)
          Dim brush As SolidBrush = New SolidBrush(RcpItem.ErrorHint)

          G.DrawRectangle(pens, bounds)
          G.DrawString("Toggle missing", GH_FontServer.StandardBold, brush, NameBounds, GH_TextRenderingConstants.NearCenter)

          pens.Dispose()
          brush.Dispose()

        Else
          Dim bounds As Rectangle = CheckBounds
          Dim brush As SolidBrush = New SolidBrush(RcpItem.NormalFill)

          G.FillRectangle(brush, bounds)
          brush.Dispose()

          Dim pens As Pen = New Pen(RcpItem.NormalEdge, 2.0F)
          G.DrawRectangle(pens, bounds)
          pens.Dispose()

          If Owner.Value Then
            Dim innerBounds As Rectangle = bounds
            ' The box is inset by UiAdjust(2) on every side so the filled mark sits inside the
            ' outline; it is drawn only when the value is True.
            innerBounds.Inflate(UiAdjust(-2), UiAdjust(-2))
            brush = New SolidBrush(RcpItem.NormalEdge)
            G.FillRectangle(brush, innerBounds)
            brush.Dispose()
          End If
          Dim sBrush As SolidBrush = New SolidBrush(RcpItem.NormalEdge)
          G.DrawString(Owner.NickName, GH_FontServer.StandardBold, sBrush, NameBounds, GH_TextRenderingConstants.NearCenter)
          sBrush.Dispose()
        End If

        G.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
      End Sub

      Public Overrides Function MouseClick(e As System.Windows.Forms.MouseEventArgs) As GH_ObjectResponse
        If e.Button = MouseButtons.Left Then
          ' The hit test uses the whole item bounds shrunk by one pixel, not just CheckBounds, so
          ' clicking the name also toggles.
          Dim bounds As Rectangle = Me.Bounds
          bounds.Inflate(-1, -1)

          If bounds.Contains(e.Location) Then
            If Owner IsNot Nothing Then
              ' The value is flipped, then the solution is expired so the new value is collected;
              ' returning Handled keeps the base class from also processing the click.
              Owner.Value = Not Owner.Value
              Owner.ExpireSolution(True)
              Return GH_ObjectResponse.Handled
            End If
          End If
        End If

        Return MyBase.MouseClick(e)
      End Function

      Public Overrides Function MouseDoubleClick(e As System.Windows.Forms.MouseEventArgs) As GH_ObjectResponse
        ' A double-click is treated as a click, so each rapid click toggles and two fast clicks
        ' flip the value twice.
        Return MouseClick(e)
      End Function
    End Class
  End Class
End Namespace
