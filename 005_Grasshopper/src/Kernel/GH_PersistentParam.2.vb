' Draws and handles one persistent parameter as a remote-panel row. The row shows the nickname, a
' tag with the data count, and a clear button while data mapping is active. The layout properties
' derive every rectangle from MyBounds, Render paints them, and MouseUp hit-tests the same
' ClearBounds, so drawing and clicking stay aligned.
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Utility
Imports System.Drawing
Imports GH_IO

Namespace Grasshopper.Kernel
  Partial Public MustInherit Class GH_PersistentParam(Of T As {Class, IGH_Goo})
    Inherits GH_Param(Of T)

    Friend Class GH_PersistentParamPublishProxy
      Inherits GUI.RemotePanel.RcpDocumentObjectItem(Of GH_PersistentParam(Of T))

      Public Overrides ReadOnly Property DesiredHeight As Integer
        Get
          Return 56
        End Get
      End Property

#Region " TAGS "
      Protected ReadOnly Property HasName As Boolean
        Get
          Return Not String.IsNullOrEmpty(CObject.NickName)
        End Get
      End Property

      ''' <summary>
      ''' The name row sits 28 px from the left and 8 px down; with MyBounds at (0, 0) and width 200
      ''' it is (28, 8, 166, 16). It is empty when there is no nickname.
      ''' </summary>
      Protected ReadOnly Property NameBounds As Rectangle
        Get
          If Not HasName Then Return Rectangle.Empty
          Return New Rectangle(MyBounds.X + 28, MyBounds.Y + 8, MyBounds.Width - 34, 16)
        End Get
      End Property
      ''' <summary>
      ''' With mapping active the tag moves to the top row at x + 8. Otherwise the offset is 8 + 12
      ''' = 20 without a name, or 8 + 24 = 32 below the name, giving for example (28, 32, 166, 16)
      ''' for a 200-wide item at the origin.
      ''' </summary>
      Protected ReadOnly Property ValueBounds As Rectangle
        Get
          If CObject.DataMapping <> GH_DataMapping.None Then
            Return New Rectangle(MyBounds.X + 8, MyBounds.Y + 8, MyBounds.Width - 34, 16)
          End If

          Dim yi As Integer = 8
          If Not HasName Then
            'Remove the space for the name
            yi += 12
          Else
            'Place the value below the name
            yi += 24
          End If

          Return New Rectangle(MyBounds.X + 28, MyBounds.Y + yi, MyBounds.Width - 34, 16)
        End Get
      End Property

      ''' <summary>
      ''' This is the bottom row, 20 px above the lower edge, so for the 56 px item it starts at y +
      ''' 36. It is the same rectangle as PluralBounds.
      ''' </summary>
      Protected ReadOnly Property SingularBounds As Rectangle
        Get
          Return New Rectangle(MyBounds.X + 8, MyBounds.Y + MyBounds.Height - 20, MyBounds.Width - 34, 16)
        End Get
      End Property

      Protected ReadOnly Property PluralBounds As Rectangle
        Get
          Return New Rectangle(MyBounds.X + 8, MyBounds.Y + MyBounds.Height - 20, MyBounds.Width - 34, 16)
        End Get
      End Property

      ''' <summary>
      ''' Without mapping, the button is parked far outside the item so that ClearBounds.Contains in
      ''' MouseUp can never hit it.
      ''' </summary>
      Protected ReadOnly Property ClearBounds As Rectangle
        Get
          If CObject.DataMapping <> GH_DataMapping.None Then
            Return New Rectangle(MyBounds.Right - 23, MyBounds.Y + 8, 16, 16)
          Else
            Return New Rectangle(-10000, -10000, 10, 10)
          End If
        End Get
      End Property
#End Region

      Public Overrides Sub Render(G As Graphics)

        If HasName Then
          'Render the name
          G.DrawString(CObject.NickName, Config.StringFont, Brushes.Black, NameBounds, Config.Center)
        End If

        ' Zero items show "No data", one item shows for example "3 branches, 1 item", and more
        ' items use the plural "items".
        If CObject.VolatileDataCount = 0 Then
          'Draw the tag
          Grasshopper.GUI.GH_GraphicsUtil.RenderTag(G, ValueBounds, "No data", Config.StringFont, GH_Palette.Normal)
        ElseIf CObject.VolatileDataCount = 1 Then
          GH_GraphicsUtil.RenderTag(G, SingularBounds, CObject.VolatileData.PathCount & " branches, " & CObject.VolatileDataCount & " item", Config.StringFont, GH_Palette.Normal)
        Else
          GH_GraphicsUtil.RenderTag(G, PluralBounds, CObject.VolatileData.PathCount & " branches, " & CObject.VolatileDataCount & " items", Config.StringFont, GH_Palette.Normal)
        End If

        If CObject.DataMapping <> GH_DataMapping.None Then RenderClearButton(G, ClearBounds)
        RenderMenuIndicator(G, MyBounds)
      End Sub

      Public Overrides Function MouseDown(e As MouseEventArgs) As GH_ObjectResponse
        Return MyBase.MouseDown(e)
      End Function
      Public Overrides Function MouseUp(e As MouseEventArgs) As GH_ObjectResponse
        If e.Button = Windows.Forms.MouseButtons.Left Then
          ' A locked parameter ignores left clicks before any hit test is made.
          If CObject.Locked Then Return GH_ObjectResponse.Ignore
          If MyBounds.Contains(e.Location) Then
            If ClearBounds.Contains(e.Location) Then
              ' The reset runs in order: drop the mapping, clear the data, re-layout, then expire
              ' the solution and repaint so the row shows the cleared state. Release ends the
              ' interaction.
              CObject.DataMapping = GH_DataMapping.None
              CObject.ClearData()
              CObject.Attributes.ExpireLayout()
              CObject.ExpireSolution(True)
              Instances.ActiveCanvas.Refresh()
              Return GH_ObjectResponse.Release
            End If
          End If
        End If

        Return MyBase.MouseUp(e)
      End Function

      Public Overrides Function MouseClick(e As MouseEventArgs) As GH_ObjectResponse
        Return MyBase.MouseClick(e)
      End Function

    End Class

  End Class
End Namespace
