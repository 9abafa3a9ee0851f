' Shared text rendering hints that canvas code, such as the panel attributes, assigns to a
' Graphics before drawing text.
Imports System.Drawing.Text

Namespace Grasshopper.GUI

	Module EH_TextRenderingConstants

		Public EH_SingleBit As TextRenderingHint = TextRenderingHint.SingleBitPerPixelGridFit
		Public EH_AntiAlias As TextRenderingHint = TextRenderingHint.AntiAlias
		Public EH_ClearType As TextRenderingHint = TextRenderingHint.ClearTypeGridFit

	End Module

End Namespace
