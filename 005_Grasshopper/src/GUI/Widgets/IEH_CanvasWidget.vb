' Declares the contract for objects drawn on a canvas: an owner canvas, a visibility flag,
' rendering, point hit-testing, and writing and reading their settings through a settings server.
Imports System.Drawing
Imports System.Windows.Forms
Imports GH_IO.Serialization

Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.GUI.Widgets

  Public Interface IEH_CanvasWidget

    Inherits IEH_ResponsiveObject

    Property Owner() As EH_Canvas

    Property Visible() As Boolean

    ReadOnly Property Name() As String
    ReadOnly Property Description() As String

    Sub Render(ByVal Canvas As EH_Canvas)
    Function Contains(ByVal Pt As PointF) As Boolean

    Sub WriteSettings(ByVal sServer As Plugin.EH_SettingsServer)
    Sub ReadSettings(ByVal sServer As Plugin.EH_SettingsServer)

  End Interface

End Namespace
