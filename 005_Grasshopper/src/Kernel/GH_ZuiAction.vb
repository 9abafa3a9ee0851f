' Abstract base for zoomable-interface actions. It keeps a name fixed at construction and leaves
' Perform and SetupTooltip to subclasses.
Imports System.Drawing
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.Kernel

Namespace Grasshopper.Kernel
	Public MustInherit Class GH_ZuiAction
		Implements IGH_ZuiAction
		Public MustOverride Sub SetupTooltip(canvasPoint As PointF, e As GH_TooltipDisplayEventArgs) Implements IGH_ZuiAction.SetupTooltip
		Private m_name As String

		Protected Sub New(name As String)
			m_name = name
		End Sub

		Public MustOverride Sub Perform() Implements IGH_ZuiAction.Perform

		''' <summary>
		''' This method is not overridable, so every canvas point counts as a tooltip region for all
		''' subclasses.
		''' </summary>
		Public Function IsTooltipRegion(canvasPoint As PointF) As Boolean Implements IGH_ZuiAction.IsTooltipRegion
			'Default implementation.
			Return True
		End Function

		Public ReadOnly Property Name As String Implements IGH_ZuiAction.Name
			Get
				Return m_name
			End Get
		End Property

		Public ReadOnly Property TooltipEnabled() As Boolean Implements IGH_ZuiAction.TooltipEnabled
			Get
				Return True
			End Get
		End Property
	End Class

End Namespace
