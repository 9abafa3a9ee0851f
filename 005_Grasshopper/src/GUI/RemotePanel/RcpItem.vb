' Base class for items drawn in the remote control panel. It stores a bounds rectangle and
' supplies mouse handlers that answer Ignore and a default render. It also exposes shared colours
' looked up from Rhino's appearance settings each time they are read. Subclasses such as
' RcpDocumentObjectItem override only the members they need.
Imports Grasshopper.GUI.Canvas
Imports Rhino.ApplicationSettings

Namespace Grasshopper.GUI.RemotePanel
  Public MustInherit Class RcpItem : Implements IRcpItem

    ''' <summary>
    ''' Gets or sets the raw item rectangle.
    ''' </summary>
    Public Overridable Property Bounds() As Rectangle Implements IRcpItem.Bounds

    ''' <summary>
    ''' Gets the desired height of this item.
    ''' <para>Use this for things like edit boxes, buttons, text blocks etc.</para>
    ''' </summary>
    Public Overridable ReadOnly Property DesiredHeight As Integer
      Get
        ' Defaults to the current height, so an item that does not override this keeps whatever
        ' height it was given.
        Return Bounds.Height
      End Get
    End Property

    ''' <summary>
    ''' Gets the Guid of the object that owns this item.
    ''' </summary>
    Public Overridable ReadOnly Property OwnerInstanceId As Guid
      Get
        ' Empty means the item has no owning document object; RcpDocumentObjectItem returns its
        ' owner's InstanceGuid instead.
        Return Guid.Empty
      End Get
    End Property

#Region "Events"

    ''' <summary>
    ''' Every handler answers Ignore by default, so subclasses override only the events they
    ''' actually handle.
    ''' </summary>
    Public Overridable Function MouseClick(e As MouseEventArgs) As GH_ObjectResponse Implements IRcpItem.MouseClick
      Return GH_ObjectResponse.Ignore
    End Function
    Public Overridable Function MouseDoubleClick(e As MouseEventArgs) As GH_ObjectResponse Implements IRcpItem.MouseDoubleClick
      Return GH_ObjectResponse.Ignore
    End Function
    Public Overridable Function MouseDown(e As MouseEventArgs) As GH_ObjectResponse Implements IRcpItem.MouseDown
      Return GH_ObjectResponse.Ignore
    End Function
    Public Overridable Function MouseMove(e As MouseEventArgs) As GH_ObjectResponse Implements IRcpItem.MouseMove
      Return GH_ObjectResponse.Ignore
    End Function
    Public Overridable Function MouseUp(e As MouseEventArgs) As GH_ObjectResponse Implements IRcpItem.MouseUp
      Return GH_ObjectResponse.Ignore
    End Function

#End Region

#Region "Colours"

    ''' <summary>
    ''' Nothing is cached: every call reads AppearanceSettings, so these colours follow changes to
    ''' Rhino's settings.
    ''' </summary>
    Public Shared Function RhinoColour(paintCode As PaintColor) As Color
      Return AppearanceSettings.GetPaintColor(paintCode)
    End Function

    Protected Shared ReadOnly Property ErrorHint() As Color
      Get
        ' This shares its paint colour with ActiveFill.
        Return RhinoColour(PaintColor.ActiveViewportTitle)
      End Get
    End Property

    Protected Shared ReadOnly Property NormalFill() As Color
      Get
        Return RhinoColour(PaintColor.PanelBackground)
      End Get
    End Property
    Protected Shared ReadOnly Property NormalEdge() As Color
      Get
        Return RhinoColour(PaintColor.TextEnabled)
      End Get
    End Property
    Protected Shared ReadOnly Property ActiveFill() As Color
      Get
        Return RhinoColour(PaintColor.ActiveViewportTitle)
      End Get
    End Property
    Protected Shared ReadOnly Property ActiveEdge() As Color
      Get
        Return RhinoColour(PaintColor.TextEnabled)
      End Get
    End Property

    Protected Shared ReadOnly Property FieldFill() As Color
      Get
        Return RhinoColour(PaintColor.PanelBackground)
      End Get
    End Property
    Protected Shared ReadOnly Property FieldEdge() As Color
      Get
        Return RhinoColour(PaintColor.TextEnabled)
      End Get
    End Property

#End Region

    ''' <summary>
    ''' Does nothing by default; RcpDocumentObjectItem overrides it to release its owner reference.
    ''' </summary>
    Public Overridable Sub OnDelete() Implements IRcpItem.OnDelete
    End Sub

#Region "Rendering"

    Public Overridable Sub Render(graphics As Graphics) Implements IRcpItem.Render
      ' Subclasses override Render to draw themselves; this base version fills Bounds in hot pink
      ' and outlines it in maroon.
      graphics.FillRectangle(Brushes.HotPink, Bounds)
      graphics.DrawRectangle(Pens.Maroon, Bounds)
    End Sub

#End Region

  End Class
End Namespace
