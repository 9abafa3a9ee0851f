' Provides the current Boolean toggle: a floating, local-data parameter that holds one plain
' Boolean and outputs it as a single GH_Boolean on path {0} at each solution. Canvas attributes
' and a remote-panel proxy both change the value by flipping Value and expiring the solution. The
' value is saved under "ToggleValue" in files and as "True"/"False" text through the state
' interface. The nested proxy draws a checkbox square with the nickname and toggles when
' left-clicked anywhere in its bounds.
Imports System.Windows.Forms
Imports System.Drawing
Imports Rhino.Geometry
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Special
Imports GH_IO.Serialization
Imports Grasshopper.GUI.RemotePanel

Namespace Grasshopper.Kernel.Special
  Public Class GH_BooleanToggle
    Inherits GH_Param(Of GH_Boolean)
    Implements IGH_StateAwareObject, IRcpAwareObject

#Region "Taxonomy"
    ''' <summary>
    ''' Constructs a new Boolean toggle.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Boolean Toggle", "Toggle", "Boolean (true/false) toggle", "Params", "Input"))
    End Sub

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_BooleanToggleAttributes(Me)
    End Sub

    ''' <summary>
    ''' Stored as a plain Boolean. Setting Value has no side effects, so every caller must expire
    ''' the solution itself.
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
#End Region

    Protected Overrides Sub CollectVolatileData_Custom()
      m_data.Clear()
      ' The output is always exactly one item, on path {0}, rebuilt from m_value.
      m_data.Append(New GH_Boolean(m_value), New GH_Path(0))
    End Sub

    Public Overrides ReadOnly Property Kind As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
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

    Public Overrides ReadOnly Property ComponentGuid As System.Guid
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
    ''' Overridden to add no items, so toggling is done on the canvas object or through the remote
    ''' panel.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)

    End Sub

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' The key "ToggleValue" differs from the obsolete switch's "SwitchValue", so each class
      ' reads only its own files' value.
      writer.SetBoolean("ToggleValue", Me.Value)
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      Me.Value = reader.GetBoolean("ToggleValue")
      Return MyBase.Read(reader)
    End Function

    Public Function SaveState() As String Implements IGH_StateAwareObject.SaveState
      If m_value Then
        Return "True"
      Else
        Return "False"
      End If
    End Function

    Public Sub LoadState(ByVal state As String) Implements IGH_StateAwareObject.LoadState
      ' The match is case-insensitive. Any text other than "true" in some casing sets False.
      If state.Equals("True", StringComparison.OrdinalIgnoreCase) Then
        m_value = True
      Else
        m_value = False
      End If

      Me.ExpireSolution(False)
    End Sub

#Region "IRcpAwareObject"
    ''' <summary>
    ''' Each call returns a new proxy bound to this toggle.
    ''' </summary>
    Public Function PublishRcpItem() As Grasshopper.GUI.RemotePanel.IRcpItem Implements Grasshopper.GUI.RemotePanel.IRcpAwareObject.PublishRcpItem
      Return New GH_BooleanTogglePublishProxy(Me)
    End Function

    ''' <summary>
    ''' Draws one remote-panel row for the toggle and flips the owner's value on a click.
    ''' </summary>
    Public Class GH_BooleanTogglePublishProxy
      Inherits RcpDocumentObjectItem(Of GH_BooleanToggle)

      Public Sub New(ByVal owner As GH_BooleanToggle)
        MyBase.New(owner)
      End Sub

      Public Overrides ReadOnly Property DesiredHeight As Integer
        Get
          ' Each row is 16 pixels tall, which also sets the checkbox size through CheckBounds.
          Return 16
        End Get
      End Property

      ''' <summary>
      ''' A square at the left edge whose side equals the client height. A 200x16 client area gives
      ''' a 16x16 square.
      ''' </summary>
      Private ReadOnly Property CheckBounds As Rectangle
        Get
          Dim cb As Rectangle = ClientBounds
          cb.Width = cb.Height
          Return cb
        End Get
      End Property
      ''' <summary>
      ''' The area to the right of the square after a 10-pixel gap. A 200x16 client area gives a
      ''' rectangle starting 26 pixels in, 174 wide.
      ''' </summary>
      Private ReadOnly Property NameBounds As Rectangle
        Get
          Dim cb As Rectangle = ClientBounds
          cb.X += cb.Height + 10
          cb.Width -= cb.Height + 10
          Return cb
        End Get
      End Property

      Public Overrides Sub Render(ByVal G As System.Drawing.Graphics)
        ' Antialiasing is off while the square is drawn so it stays crisp. It is switched back to
        ' HighQuality at the end of the method.
        G.SmoothingMode = Drawing2D.SmoothingMode.None

        ' With no owner, the row draws an error-coloured empty square and "Toggle missing" in
        ' place of the nickname.
        If (Me.Owner Is Nothing) Then
          Dim cb As Rectangle = CheckBounds
          Dim ep As New Pen(ErrorColor, 2)
          Dim eb As New SolidBrush(ErrorColor)
          G.DrawRectangle(ep, cb)
          G.DrawString("Toggle missing", GH_FontServer.StandardBold, eb, NameBounds, GH_TextRenderingConstants.NearCenter)
          ep.Dispose()
          eb.Dispose()
        Else
          Dim p As New Pen(EdgeColor, 2)
          G.DrawRectangle(p, CheckBounds)
          p.Dispose()

          If (Owner.Value) Then
            Dim cb As Rectangle = CheckBounds
            ' The fill is inset 3 pixels on each side, so a 16-pixel square gets a 10-pixel filled
            ' centre when the value is True.
            cb.Inflate(-3, -3)
            Dim ab As New SolidBrush(ActiveColor)
            G.FillRectangle(ab, cb)
            ab.Dispose()
          End If

          Dim b As New SolidBrush(EdgeColor)
          G.DrawString(Owner.NickName, GH_FontServer.StandardBold, b, NameBounds, GH_TextRenderingConstants.NearCenter)
          b.Dispose()
        End If

        G.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
      End Sub

      Public Overrides Function MouseClick(ByVal e As System.Windows.Forms.MouseEventArgs) As Grasshopper.GUI.Canvas.GH_ObjectResponse
        If (e.Button = MouseButtons.Left) Then
          ' The hit test uses the whole row (Bounds shrunk by 1 pixel per side), not just the
          ' checkbox. No undo step is recorded on this path.
          Dim bx As Rectangle = Bounds
          bx.Inflate(-1, -1)

          ' Without an owner, or outside the row, the click falls through to the base handler.
          If bx.Contains(e.Location) AndAlso Owner IsNot Nothing Then
            Owner.Value = Not Owner.Value
            Owner.ExpireSolution(True)
            Return Canvas.GH_ObjectResponse.Handled
          End If
        End If

        Return MyBase.MouseClick(e)
      End Function
      Public Overrides Function MouseDoubleClick(ByVal e As System.Windows.Forms.MouseEventArgs) As Grasshopper.GUI.Canvas.GH_ObjectResponse
        ' A double-click is routed to MouseClick, so it toggles the value the same way one click
        ' does.
        Return MouseClick(e)
      End Function
    End Class
#End Region


  End Class


End Namespace
