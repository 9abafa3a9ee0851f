' Lays out and draws a colour swatch object as two boxes side by side: a black box showing the
' owner's nickname and, on the right, a 40-unit white box with an output grip. The white box is
' filled with the owner's swatch colour. Both boxes are built lazily on the first render after
' each layout expiry and cleared again when the layout expires, so the render step only draws what
' the create step built.
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI

Imports System.Drawing
Imports System.ComponentModel

Namespace Grasshopper.Kernel.Special
  Partial Public Class EH_ColourSwatchAttributes
    Inherits EH_Attributes

    Const SwatchWidth As Integer = 40

#Region "members"
    Protected r_objectbox As EH_UI_Box
    Protected r_colourbox As EH_UI_Box

#End Region

#Region "constructors and destructors"
    Public Sub New(ByVal nOwner As EH_ColourSwatch)
      If nOwner Is Nothing Then
        ASSERT(New Guid("{A6DC9AE1-F0C9-4267-BF7F-259FFF67C485}"), "Attributes cannot be constructed with null ColourSwatch object")
      End If

      m_Owner = nOwner

      Layout()
    End Sub

#End Region

#Region "duplication and data handling"
    Public Overrides Function Duplicate() As IEH_Attributes
      ' The copy shares the same owner object and then takes the default data of this instance.
      Dim newAttributes As New EH_ColourSwatchAttributes(m_Owner)
      newAttributes.CopyDefaultData(Me)
      Return newAttributes
    End Function
    Protected Overrides Sub ExpireLayout_Internal()
      ' Clearing both boxes makes Render_CreateUIObjects rebuild them from the current bounding
      ' box.
      r_objectbox = Nothing
      r_colourbox = Nothing
    End Sub
#End Region

#Region "properties and event handlers"
    <Browsable(False)> _
    Public Overrides ReadOnly Property HasInputGrip() As Boolean
      Get
        Return False
      End Get
    End Property
    Public Overrides Property Owner() As IEH_DefinitionObject
      Get
        Return m_Owner
      End Get
      Set(ByVal value As IEH_DefinitionObject)
        If value Is Nothing OrElse Not (TypeOf value Is EH_ColourSwatch) Then
          ASSERT(New Guid("{C73B89FB-98BD-4534-96E8-21CA8D1DCEFF}"), "Attribute owner object must be an EH_ColourSwatch instance")
        End If

        ' CType throws for a non-null value of another type; Nothing is stored as it is.
        m_Owner = CType(value, EH_ColourSwatch)

      End Set
    End Property
    Public Overrides ReadOnly Property TooltipEnabled() As Boolean
      Get
        Return False
      End Get
    End Property
#End Region

#Region "render"
    Protected Overrides Sub Render_CreateUIObjects(ByVal iCanvas As EH_Canvas)
      If r_objectbox Is Nothing Then
        Dim objectBoxRect As RectangleF = m_boundingbox
        ' Example: bounds at X 0 with width 120 give an object box 80 wide and a colour box from X
        ' 80 to 120.
        objectBoxRect.Width -= 40
        r_objectbox = New EH_UI_Box(objectBoxRect, EH_Box_Palette.Black, m_Owner.NickName, EH_FontServer.Standard, EH_Box_TextOrientation.Horizontal, 5.0!, 3)
      End If

      If r_colourbox Is Nothing Then
        Dim colourBoxRect As RectangleF = m_boundingbox
        colourBoxRect.X = colourBoxRect.Right - 40
        colourBoxRect.Width = 40
        r_colourbox = New EH_UI_Box(colourBoxRect, EH_Box_Palette.White, 5.0!, 3)
        ' Only the colour box carries a grip, in line with HasInputGrip being false.
        r_colourbox.AddOutputGrip(OutputGrip.Y)
      End If
    End Sub

    Protected Overrides Sub Render_Internal(ByVal iCanvas As EH_Canvas, ByVal iChannel As EH_CanvasChannel)
      Select Case iChannel

        Case EH_CanvasChannel.Objects
          ' Both boxes must exist before drawing; if either is missing, nothing is drawn in this
          ' pass.
          If r_colourbox Is Nothing Then
            ASSERT(New Guid("{9E51F7F4-D236-4745-9FC3-3A6911E15519}"), "ColourBox is null")
            Return
          ElseIf r_objectbox Is Nothing Then
            ASSERT(New Guid("{9E51F7F4-D236-4745-9FC3-3A6911E15519}"), "ObjectBox is null")
            Return
          End If

          r_objectbox.RenderToDevice(iCanvas.Graphics, Selected, True)
          ' Filled with the owner's current SwatchColour on each render rather than with a value
          ' stored in the box.
          r_colourbox.RenderToDevice(iCanvas.Graphics, m_Owner.SwatchColour, True, False)

      End Select
    End Sub

#End Region

  End Class
End Namespace
