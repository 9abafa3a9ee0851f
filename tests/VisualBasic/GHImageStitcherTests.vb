Imports System.Diagnostics
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

Public Class GHImageStitcherTests

    <Fact>
    Public Sub TilesAreStitchedIntoTheWhole()
        ' A fresh folder for each run keeps tiles from other runs out of the stitch.
        Dim root As String = Path.Combine(Path.GetTempPath(), "stitch_" & Guid.NewGuid().ToString("N"))
        Dim tiles As String = Path.Combine(root, "tiles")
        Directory.CreateDirectory(tiles)
        ' colours(x, y) is indexed column first, matching the "x;y" tile names written below.
        Dim colours(,) As Color = {{Color.Red, Color.Lime}, {Color.Blue, Color.Yellow}}
        ' Tile "x;y" is column x, row y; each tile is 3 × 2 pixels.
        For x As Integer = 0 To 1
            For y As Integer = 0 To 1
                Using tile As New Bitmap(3, 2, PixelFormat.Format32bppArgb)
                    Using g As Graphics = Graphics.FromImage(tile)
                        g.Clear(colours(x, y))
                    End Using
                    tile.Save(Path.Combine(tiles, x & ";" & y & ".png"), ImageFormat.Png)
                End Using
            Next
        Next
        ' A file that is not a tile sits among the tiles; the pixel checks below show it leaves
        ' the result unchanged.
        File.WriteAllText(Path.Combine(tiles, "notes.txt"), "not a tile")

        Dim target As String = Path.Combine(root, "whole.png")
        Dim exe As String = Path.Combine(Path.GetDirectoryName(GetType(GHImageStitcherTests).Assembly.Location), "GHImageStitcher.exe")
        ' The single quoted argument joins with '|' the target path, the whole size 6 × 4, the
        ' tile size 3 × 2 and the tile folder, as the size checks below confirm.
        Dim info As New ProcessStartInfo("mono", """" & exe & """ """ & target & "|6|4|3|2|" & tiles & """")
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        Using p As Process = Process.Start(info)
            ' Standard input is closed at once, so any read of it by the process ends immediately.
            p.StandardInput.Close()
            Dim output As String = p.StandardOutput.ReadToEnd()
            ' Waits at most 30 seconds for the process to exit.
            Assert.True(p.WaitForExit(30000))
            Assert.Contains("Image composited", output)
        End Using

        Using whole As New Bitmap(target)
            Assert.Equal(6, whole.Width)
            Assert.Equal(4, whole.Height)
            For px As Integer = 0 To 5
                For py As Integer = 0 To 3
                    ' Pixel (px, py) lies in tile (px \ 3, py \ 2); for example pixel (4, 1) falls
                    ' in tile (1, 0), which is Lime.
                    Assert.Equal(colours(px \ 3, py \ 2).ToArgb(), whole.GetPixel(px, py).ToArgb())
                Next
            Next
        End Using
        Directory.Delete(root, True)
    End Sub

End Class
