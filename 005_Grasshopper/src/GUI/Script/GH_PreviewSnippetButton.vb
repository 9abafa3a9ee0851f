' Supplies a script-editor toolbar button that inserts preview override stubs. These are a
' ClippingBox property returning BoundingBox.Empty plus empty DrawViewportMeshes and
' DrawViewportWires methods. The icon exists only between FormHandleCreated and
' FormHandleDestroyed. A mouse press chooses the VB or C# lines by the editor's language before
' handing them to AppendSourceCode.
Imports System.Collections.Generic
Imports Grasshopper.GUI

Namespace Grasshopper.GUI.Script

  ''' <summary>
  ''' Represents the GH_CodeEditorButton which, when clicked, inserts
  ''' a preview override code snippet so the user doesn't have to type.
  ''' </summary>
  Public Class GH_PreviewSnippetButton
    Inherits GH_ScriptEditorButton

#Region " Private Members "

    ''' <summary>
    ''' Held only while the editor handle exists, because FormHandleDestroyed disposes it and resets
    ''' it to Nothing so Icon never returns a disposed bitmap.
    ''' </summary>
    Private m_icon As Bitmap

#End Region

#Region " ScriptEditorButton Overrides "

    Public Overrides Sub FormHandleCreated(window As GH_ScriptEditor)
      m_icon = My.Resources.Res_CanvasToolbar.NamedView_24x24
    End Sub

    Public Overrides Sub FormHandleDestroyed(window As GH_ScriptEditor)
      If m_icon IsNot Nothing Then
        m_icon.Dispose()
        m_icon = Nothing
      End If
    End Sub

    Public Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return m_icon
      End Get
    End Property

    Public Overrides Sub PopulateTooltip(sender As Object, e As GH_TooltipDisplayEventArgs)
      ' The tooltip icon comes through Icon, so it is Nothing if the tooltip appears before the
      ' handle is created.
      e.Icon = Me.Icon
      e.Title = "Preview Overrides"
      e.Text = "Click to insert preview override methods"
    End Sub

    Public Overrides Sub RespondToMouseDown(window As GH_ScriptEditor, e As System.Windows.Forms.MouseEventArgs)
      Dim code As List(Of String) = Nothing
      ' Languages other than VB and C# fall to Case Else and insert nothing.
      Select Case window.Language
        Case GH_ScriptLanguage.VB
          code = Me.VBcode
        Case GH_ScriptLanguage.CS
          code = Me.CScode
        Case Else
          Return
      End Select
      window.AppendSourceCode(code)
    End Sub

    ''' <summary>
    ''' Empty entries pad the start and end and separate the property from the two draw methods, and
    ''' a new list is built on each call.
    ''' </summary>
    Private Function VBcode() As List(Of String)

      Dim code As New List(Of String)(
        {
          String.Empty,
          "  ''' <summary>",
          "  ''' Return a BoundingBox that contains all the geometry you are about to draw.",
          "  ''' </summary>",
          "  Public Overrides ReadOnly Property ClippingBox() As BoundingBox",
          "    Get",
          "      Return BoundingBox.Empty",
          "    End Get",
          "  End Property",
          String.Empty,
          "  'Draw all meshes in this method.",
          "  Public Overrides Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs)",
          "  End Sub",
          String.Empty,
          "  'Draw all wires and points in this method.",
          "  Public Overrides Sub DrawViewportWires(ByVal args As IGH_PreviewArgs)",
          "  End Sub",
          String.Empty
          }
        )

      Return code
    End Function

    ''' <summary>
    ''' Mirrors VBcode in C# syntax, with the same three members and blank-line spacing, so either
    ''' language gets matching stubs.
    ''' </summary>
    Private Function CScode() As List(Of String)

      Dim code As New List(Of String)(
        {
          String.Empty,
          "  //Return a BoundingBox that contains all the geometry you are about to draw.",
          "  public override BoundingBox ClippingBox",
          "  {",
          "    get",
          "    {",
          "      return BoundingBox.Empty;",
          "    }",
          "  }",
          String.Empty,
          "  //Draw all meshes in this method.",
          "  public override void DrawViewportMeshes(IGH_PreviewArgs args)",
          "  {",
          "  }",
          String.Empty,
          "  //Draw all wires and points in this method.",
          "  public override void DrawViewportWires(IGH_PreviewArgs args)",
          "  {",
          "  }",
          String.Empty
          }
        )

      Return code
    End Function

#End Region

  End Class

End Namespace
