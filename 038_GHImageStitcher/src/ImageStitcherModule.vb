' Combines a grid of image tiles from one folder into one large bitmap and saves it, driven
' entirely by a single pipe-separated command-line string. Main checks and parses that string,
' then estimates memory from the pixel format chosen by the target extension. It then creates the
' full-size bitmap and draws each "x;y"-named tile into its grid cell. Every failure path prints
' red text and waits for a key before exiting, and the bitmap-creation failure path also opens the
' source folder.
Imports System
Imports System.Environment
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Threading


Module ImageStitcherModule

    Public Sub Main()
        Dim sourceDirectory As String
        Dim targetPath As String
        Dim arguments As String
        Dim target As Bitmap
        Dim g As Graphics
        Dim thFormat As PixelFormat
        Dim width, height, tileWidth, tileHeight As Integer
        Dim byteCount As Long

        System.Console.BackgroundColor = ConsoleColor.Black
        System.Console.ForegroundColor = ConsoleColor.White

        Console.WriteLine("Grasshopper(r) high resolution image stitcher.")
        Console.WriteLine("This application will attempt to combine the hi-res image tiles generated")
        Console.WriteLine("by the exporter function in Grasshopper into a single image.")
        Console.WriteLine("Copyright (c) 2010, Example Graphics Ltd.")
        Console.Write(NewLine)
        Console.Write(NewLine)

        ' Verify arguments
        arguments = Command()
        If arguments Is Nothing OrElse arguments.Length = 0 Then
            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine("This application requires specific console arguments")
            Console.WriteLine("and is not meant to be run manually.")
            Console.ForegroundColor = ConsoleColor.White
            Console.WriteLine("Press any key to exit")
            Console.ReadKey(True)
            Exit Sub
        End If

        Console.ForegroundColor = ConsoleColor.White

        ' RemoveEmptyEntries drops empty fields, so an empty field, such as one from "a||b",
        ' lowers the count and fails the check that exactly six fields are present.
        Dim cmdline() As String = arguments.Split("|".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
        If cmdline Is Nothing OrElse cmdline.Length <> 6 Then
            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine("An incorrect command sequence was received. This application will not run.")
            Console.WriteLine("Expected: ""filename|width|height|tilewidth|tileheight|directory""")
            Console.WriteLine("Received: """ & arguments & """")
            Console.ForegroundColor = ConsoleColor.White
            Console.WriteLine("Press any key to exit")
            Console.ReadKey(True)
            Exit Sub
        End If

        ' Set up hi-res composite bitmap
        Try
            ' Int32.Parse throws on non-numeric or out-of-range text, which lands in the Catch
            ' below; the whole inner-exception chain is printed there.
            targetPath = cmdline(0)
            width = Int32.Parse(cmdline(1))
            height = Int32.Parse(cmdline(2))
            tileWidth = Int32.Parse(cmdline(3))
            tileHeight = Int32.Parse(cmdline(4))
            sourceDirectory = cmdline(5)
        Catch ex As Exception
            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine("An error occured during the parsing of the command line arguments:")
            Do
                Console.WriteLine("" & ex.Message)
                ex = ex.InnerException
            Loop While ex IsNot Nothing
            Console.ForegroundColor = ConsoleColor.White
            Console.WriteLine("Press any key to exit")
            Console.ReadKey(True)
            Exit Sub
        End Try

        Try
            Console.WriteLine("Computing memory pressure...")
            ' The target extension decides bytes per pixel: PNG keeps alpha at 4 bytes, and every
            ' other extension uses 24-bit RGB at 3 bytes.
            Dim ext As String = Path.GetExtension(targetPath).ToUpperInvariant()
            If ext = ".PNG" Then
                thFormat = PixelFormat.Format32bppArgb
                ' The width is widened to Long before multiplying so that large images don't
                ' overflow Integer. For example, 10000 × 8000 as PNG gives 320,000,000 bytes.
                byteCount = Convert.ToInt64(width) * CLng(height) * 4
            Else
                thFormat = PixelFormat.Format24bppRgb
                byteCount = Convert.ToInt64(width) * CLng(height) * 3
            End If
            Console.WriteLine("The fully stitched image will require {0:#,0} bytes in memory.", byteCount)
            ' This divides by 1,048,576, so the example prints 305 MB, while the summary below
            ' divides by 1,000,000 and prints 320MB.
            Console.WriteLine("This roughly equals {0:0} MB.", byteCount / (1024 * 1024))
            Console.WriteLine()
        Catch ex As Exception
            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine("The memory pressure is too great and the bitmap cannot be created.")
            Console.WriteLine("You can either try to stitch the tiles together manually or try to export using a lower zoom factor.")
            Console.ForegroundColor = ConsoleColor.White
            Console.WriteLine("Press any key to exit")
            Console.ReadKey(True)
            ' This opens the tile folder in the shell so the tiles can still be reached by hand.
            Process.Start(sourceDirectory)
            Exit Sub
        End Try

        Console.WriteLine(String.Format("Source Directory:  {0}", sourceDirectory))
        Console.WriteLine(String.Format("Target path:       {0}", targetPath))
        Console.WriteLine(String.Format("Target dimensions: {0} × {1}", width, height))
        Console.WriteLine(String.Format("Tile   dimensions: {0} × {1}", tileWidth, tileHeight))
        Console.WriteLine(String.Format("Memory size:       {0:0}MB", byteCount / 1000000))

        ' Check and make sure that the source folder exists
        If Not Directory.Exists(sourceDirectory) Then
            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine()
            Console.WriteLine("Source folder does not exist.")
            Console.ForegroundColor = ConsoleColor.White
            Console.WriteLine("Press any key to exit")
            Console.ReadKey(True)
            Exit Sub
        End If

        ' Create the bitmap and graphics
        target = Nothing
        Try
            ' Creating a bitmap this large is the step most likely to fail, so it is kept in its
            ' own Try.
            target = New Bitmap(width, height, thFormat)
        Catch ex As Exception
            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine("Image could not be created:")
            Do
                Console.WriteLine("Exception: " & ex.Message)
                ex = ex.InnerException
            Loop While ex IsNot Nothing
            Console.ForegroundColor = ConsoleColor.White
            Console.WriteLine("Press any key to exit")
            Console.ReadKey(True)
            Process.Start(sourceDirectory)
            Exit Sub
        End Try
        g = Graphics.FromImage(target)

        ' Set up the rendering parameters
        g.InterpolationMode = InterpolationMode.NearestNeighbor
        ' SourceCopy writes tile pixels, alpha included, straight over the target instead of
        ' blending them with what is already there.
        g.CompositingMode = CompositingMode.SourceCopy

        ' Get the files
        Dim files() As String = Directory.GetFiles(sourceDirectory)
        If files Is Nothing OrElse files.Length = 0 Then
            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine()
            Console.WriteLine("Source folder does not contain any image tiles.")
            Console.ForegroundColor = ConsoleColor.White
            Console.WriteLine("Press any key to exit")
            Console.ReadKey(True)
            Exit Sub
        End If

        Console.WriteLine("Processing tiles...")
        For Each f As String In files
            Dim file As String = Path.GetFileNameWithoutExtension(f)

            ' Expects file names in the format of x;y
            If Not file.Contains(";") Then
                Continue For
            End If

            Console.Write("[" & file & "]")

            ' Only the first two ';'-separated parts are used. For example, "3;2" gives zX=3 and
            ' zY=2.
            Dim zxStr As String = file.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)(0)
            Dim zyStr As String = file.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)(1)

            Dim zX, zY As Integer
            zX = -1
            zY = -1
            If Not Integer.TryParse(zxStr, zX) Then Continue For
            If Not Integer.TryParse(zyStr, zY) Then Continue For

            Dim pX, pY As Integer
            ' The grid index becomes a pixel offset. With 512×512 tiles, "3;2" lands at (1536,
            ' 1024).
            pX = zX * tileWidth
            pY = zY * tileHeight

            ' Loading from a path keeps the file open until Dispose, so each tile is released
            ' before the next one is read and only one tile is held in memory at a time.
            Dim img As Bitmap = New Bitmap(f)
            ' Each tile is drawn at exactly tileWidth × tileHeight, so a tile of another size is
            ' scaled. NearestNeighbor keeps the pixels unsmoothed. The clip keeps SourceCopy to the
            ' tile's own cell (some GDI+ implementations copy the source over the whole surface).
            g.SetClip(New Rectangle(pX, pY, tileWidth, tileHeight))
            g.DrawImage(img, pX, pY, tileWidth, tileHeight)

            img.Dispose()
            img = Nothing
        Next

        Console.WriteLine()
        Console.WriteLine()
        ' The extension picks the encoder explicitly. Any other extension is saved without a
        ' format argument.
        Dim targetExt As String = Path.GetExtension(targetPath).ToUpperInvariant()
        If targetExt = ".BMP" Then
            target.Save(targetPath, ImageFormat.Bmp)
        ElseIf targetExt = ".JPG" OrElse targetExt = ".JPEG" Then
            target.Save(targetPath, ImageFormat.Jpeg)
        ElseIf targetExt = ".PNG" Then
            target.Save(targetPath, ImageFormat.Png)
        Else
            target.Save(targetPath)
        End If

        Console.WriteLine(String.Format("Image composited: {0}", targetPath))

        ' This pause keeps the final message readable before the console window closes.
        Thread.Sleep(2000)

    End Sub

End Module
