' A boolean toggle parameter keeps one Boolean in m_value and outputs it as a single GH_Boolean on
' path {0} each time its volatile data is collected. The value is changed by the canvas attributes
' in GH_BooleanToggleAttributes, by the nested remote-panel proxy, by deserialization and by state
' loading. The click handlers and LoadState call ExpireSolution after the change so the new value
' is collected again. The value is stored under the key "ToggleValue" next to the base parameter
' data, and as the text "True" or "False" for saved states.
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace Grasshopper.Kernel.Special
  '''<summary>
  '''Boolean toggle special allows simple True/False toggling.
  '''</summary>
  Public Class GH_BooleanToggle
    Inherits GH_Param(Of Types.GH_Boolean)
    Implements IGH_StateAwareObject, IRcpAwareObject

#Region "Fields"

    ''' <summary>
    ''' Current toggle state, starting False; it is the only source read by data collection,
    ''' serialization, SaveState and both UIs.
    ''' </summary>
    Dim m_value As Boolean = False

#End Region

#Region "Constructor"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Boolean Toggle", "Toggle", "Boolean (true/false) toggle", "Params", "Input"))
    End Sub

#End Region

#Region "Custom Boolean Toggle functions"

    Public Overrides Sub CreateAttributes()
      ' The canvas UI is a nickname cell plus a True/False button that flips the value on
      ' double-click.
      m_attributes = New GH_BooleanToggleAttributes(Me)
    End Sub

    ''' <summary>
    ''' Gets or sets the toggle value.
    ''' </summary>
    Public Property Value() As Boolean
      Get
        Return m_value
      End Get
      Set(value As Boolean)
        ' Setting does not expire the solution; the click handlers call ExpireSolution themselves
        ' after setting, while Read restores the value without expiring.
        m_value = value
      End Set
    End Property

    Protected Overloads Overrides Sub CollectVolatileData_Custom()

      ' Clearing first means each collection yields exactly one item, whatever the tree held
      ' before.
      m_data.Clear()
      m_data.Append(New GH_Boolean(m_value), New GH_Path(0))

    End Sub

#End Region

#Region "Base overrides"

    Public Overrides ReadOnly Property Kind() As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_BooleanToggle2_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property DataType() As GH_ParamData
      Get
        Return GH_ParamData.local 'Object generates internally
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{2E78987B-9DFB-42a2-8B76-3923AC8BD91A}")
      End Get
    End Property

    Public Overrides ReadOnly Property IconCapableUI As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
    End Sub

#End Region

#Region "Serialization"

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean

      ' The value goes in under "ToggleValue" before the base data; Read uses the same key.
      writer.SetBoolean("ToggleValue", Value)
      Return MyBase.Write(writer)

    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Value = reader.GetBoolean("ToggleValue")
      Return MyBase.Read(reader)
    End Function

#End Region


#Region "IGH_StateAwareObject Implementation"
    ''' <summary>
    ''' Encodes the state as the literal text "True" or "False", which LoadState reads back.
    ''' </summary>
    Public Function SaveState() As String Implements IGH_StateAwareObject.SaveState
      If m_value Then
        Return "True"
      Else
        Return "False"
      End If
    End Function
    Public Sub LoadState(state As String) Implements IGH_StateAwareObject.LoadState
      ' The comparison ignores case, so any text other than "True", such as "1" or "yes", loads as
      ' False. state must not be Nothing, since Equals is called on it.
      If state.Equals("True", StringComparison.OrdinalIgnoreCase) Then
        m_value = True

      Else
        m_value = False
      End If

      ' Expires after loading so the restored value is collected again; it passes False where the
      ' click handlers pass True.
      ExpireSolution(False)
    End Sub
#End Region


#Region "RCP"

    ''' <summary>
    ''' A remote panel row with a square check box at the left and the owner's nickname to its
    ''' right. A click anywhere inside the row flips the owner's value.
    ''' </summary>
    Public Class GH_BooleanTogglePublishProxy
      Inherits RemotePanel.RcpDocumentObjectItem(Of GH_BooleanToggle)

      Sub New(owner As GH_BooleanToggle)
        MyBase.New(owner)
      End Sub

      Public Overrides ReadOnly Property DesiredHeight As Integer
        Get
          ' Row height is 16 units, scaled by UiAdjust.
          Return Global_Proc.UiAdjust(16)
        End Get
      End Property

      Private ReadOnly Property CheckBounds As Rectangle
        Get
          ' A square at the row's left edge: the width is set to the client height, so a 200x16
          ' client area gives a 16x16 box at the same origin.
          Dim r As Rectangle = ClientBounds
          r.Width = r.Height
          Return r
        End Get
      End Property

      Private ReadOnly Property NameBounds As Rectangle
        Get
          Dim r As Rectangle = ClientBounds

          ' The name starts after the box plus a 10-unit gap. If UiAdjust returns 10, a client
          ' area at X=0 that is 200 wide and 16 high gives X=26 and Width=174.
          r.X = r.X + (r.Height + Global_Proc.UiAdjust(10))
          r.Width = r.Width - (r.Height + Global_Proc.UiAdjust(10))

          Return r
        End Get
      End Property

      Public Overrides Sub Render(G As Graphics)

        ' Smoothing is off for crisp rectangles; it is set to HighQuality at the end whatever the
        ' incoming mode was.
        G.SmoothingMode = SmoothingMode.None

        ' With no owner, the box is outlined in the error colour and labelled "Toggle missing"
        ' instead.
        If (Owner Is Nothing) Then
          Dim r As Rectangle = Me.CheckBounds
          Dim e As New Pen(RemotePanel.RcpItem.ErrorHint, 2.0F)
          G.DrawRectangle(e, r)

          Dim t As New SolidBrush(RemotePanel.RcpItem.ErrorHint)
          G.DrawString("Toggle missing", GH_FontServer.StandardBold, t, Me.NameBounds, GH_TextRenderingConstants.NearCenter)

          e.Dispose()
          t.Dispose()
        Else
          Dim br As Brush = New SolidBrush(RemotePanel.RcpItem.NormalFill)
          G.FillRectangle(br, Me.CheckBounds)
          br.Dispose()

          Dim ep As Pen = New Pen(RemotePanel.RcpItem.NormalEdge, 2.0F)
          G.DrawRectangle(ep, Me.CheckBounds)
          ep.Dispose()

          ' When checked, the box is shrunk by 2 scaled units per side and filled solid, so a
          ' 16x16 box gets a 12x12 inner square.
          If (Owner.Value) Then
            Dim r As Rectangle = Me.CheckBounds
            r.Inflate(Global_Proc.UiAdjust(-2), Global_Proc.UiAdjust(-2))
            br = New SolidBrush(RemotePanel.RcpItem.NormalEdge)
            G.FillRectangle(br, r)
            br.Dispose()
          End If

          Dim t As New SolidBrush(RemotePanel.RcpItem.NormalEdge)
          G.DrawString(Owner.NickName, GH_FontServer.StandardBold, t, Me.NameBounds, GH_TextRenderingConstants.NearCenter)
          t.Dispose()
        End If

        G.SmoothingMode = SmoothingMode.HighQuality
      End Sub

      Public Overrides Function MouseClick(e As MouseEventArgs) As GH_ObjectResponse
        If (e.Button = MouseButtons.Left) Then
          Dim rect As Rectangle = Me.Bounds
          ' The hit area is the whole item's Bounds shrunk by one pixel per side, not only
          ' CheckBounds, so clicking the name also toggles.
          rect.Inflate(-1, -1)

          If (rect.Contains(e.Location)) Then
            ' Without an owner the click falls through to the base handler.
            If Not Owner Is Nothing Then
              Owner.Value = Not Owner.Value
              Owner.ExpireSolution(True)
              Return GH_ObjectResponse.Handled
            End If
          End If
        End If

        Return MyBase.MouseClick(e)
      End Function

      Public Overrides Function MouseDoubleClick(e As MouseEventArgs) As GH_ObjectResponse
        ' Double-clicks reuse the click logic, so each one flips the value once more.
        Return MouseClick(e)
      End Function

    End Class

    ''' <summary>
    ''' Extension: Expose a "clickable" interface.
    ''' </summary>
    Public Function PublishRcpItem() As RemotePanel.IRcpItem Implements IRcpAwareObject.PublishRcpItem
      ' Each call creates a new proxy bound to this toggle.
      Return New GH_BooleanTogglePublishProxy(Me)
    End Function

#End Region


  End Class
End Namespace
