Imports System.Drawing

Namespace Grasshopper.Kernel
''' -----------------------------------------------------------------------------------
''' <summary>
''' EH_FontServer provides a single source for fonts that are used by the Grasshopper
''' core as well as components.
''' </summary>
''' -----------------------------------------------------------------------------------
Public NotInheritable Class EH_FontServer
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Built once when the type initialises, and each property returns this same instance, so
    ''' callers must not dispose these fonts.
    ''' </summary>
    Private Shared m_ScriptSmall As Font = CreateFont("Comic Sans MS", 8F, FontStyle.Italic)
    Private Shared m_Script As Font = CreateFont("Comic Sans MS", 10F, FontStyle.Italic)
    Private Shared m_Small As Font = CreateFont("Arial", 6F, FontStyle.Regular)
    Private Shared m_Standard As Font = CreateFont("Arial", 8F, FontStyle.Regular)
    Private Shared m_StandardBold As Font = CreateFont("Arial", 8F, FontStyle.Bold)
    Private Shared m_StandardItalic As Font = CreateFont("Arial", 8F, FontStyle.Italic)
    Private Shared m_Large As Font = CreateFont("Arial", 10F, FontStyle.Bold)
    Private Shared m_MonospacedSmall As Font = CreateFont("Courier New", 8F, FontStyle.Regular)
    Private Shared m_Monospaced As Font = CreateFont("Courier New", 10F, FontStyle.Regular)

    ''' <summary>
    ''' A 1x1 bitmap only supplies a Graphics for measuring. The shared Graphics must be used from
    ''' one thread at a time.
    ''' </summary>
    Private Shared m_Graphics As Graphics = Graphics.FromImage(New Bitmap(1, 1, Imaging.PixelFormat.Format24bppRgb))

    Public Shared Function CreateFont(ByVal [family] As String, ByVal [size] As Single, ByVal [style] As FontStyle) As Font
        Try
            Dim tempFont As New Font([family], [size], [style])
            Return tempFont
        Catch ex As Exception
            ' The search below runs only when construction threw.
            EH_LogServer.AddMessage("Font family: " & [family] & " is not available on this system", EH_RuntimeMessageType.Warning, "EH_FontServer")
        End Try
        ' Family names are matched case-insensitively. If the requested style is missing, the
        ' regular style of that family is used.
        For Each tempFamily As FontFamily In FontFamily.Families
            If tempFamily.Name.Equals([family], StringComparison.OrdinalIgnoreCase) Then
                If tempFamily.IsStyleAvailable([style]) Then
                    Return New Font(tempFamily, [size], [style])
                Else
                    Return New Font(tempFamily, [size])
                End If
            End If
        Next tempFamily

        ' Last resort: the Windows Forms default family at the requested size, so a Font is always
        ' returned.
        Dim defaultFamily As FontFamily = Control.DefaultFont.FontFamily
        If defaultFamily.IsStyleAvailable([style]) Then
            Return New Font(defaultFamily, [size], [style])
        Else
            Return New Font(defaultFamily, [size])
        End If
    End Function


    ''' <summary>Script font used for labels in solution graphs</summary>
    Public Shared ReadOnly Property ScriptSmall() As Font
        Get
            Return m_ScriptSmall
        End Get
    End Property
    ''' <summary>Script font used for solver messages.</summary>
    Public Shared ReadOnly Property Script() As Font
        Get
            Return m_Script
        End Get
    End Property

    ''' <summary>Monospaced font used for rich text and lists with column spacing.</summary>
    Public Shared ReadOnly Property Monospaced() As Font
        Get
            Return m_Monospaced
        End Get
    End Property

    ''' <summary>Small monospaced font used for generating double line spacing.</summary>
    Public Shared ReadOnly Property MonospacedSmall() As Font
        Get
            Return m_MonospacedSmall
        End Get
    End Property

    ''' <summary>Small font used for displaying UI elements with low importance.</summary>
    Public Shared ReadOnly Property Small() As Font
        Get
            Return m_Small
        End Get
    End Property
    ''' <summary>Standard font used for displaying UI elements.</summary>
    Public Shared ReadOnly Property Standard() As Font
        Get
            Return m_Standard
        End Get
    End Property
    ''' <summary>Bold version of the Standard font.</summary>
    Public Shared ReadOnly Property StandardBold() As Font
        Get
            Return m_StandardBold
        End Get
    End Property
    ''' <summary>Italic version of the Standard font.</summary>
    Public Shared ReadOnly Property StandardItalic() As Font
        Get
            Return m_StandardItalic
        End Get
    End Property
    ''' <summary>Font used to display important information.</summary>
    Public Shared ReadOnly Property Large() As Font
        Get
            Return m_Large
        End Get
    End Property

#Region "String Measurement"
    Public Shared Function MeasureString(ByVal iString As String, ByVal iFont As Font) As SizeF
        Return m_Graphics.MeasureString(iString, iFont)
    End Function
    Public Shared Function MeasureString(ByVal iString As String, ByVal iFont As Font, ByVal iMaxWidth As Single) As SizeF
        ' Convert.ToInt32 rounds to the nearest even integer at .5, so 100.5 becomes 100 and 101.5
        ' becomes 102.
        Return m_Graphics.MeasureString(iString, iFont, Convert.ToInt32(iMaxWidth))
    End Function
    Public Shared Function MeasureString(ByVal iString As String, ByVal iFont As Font, ByVal iLayout As SizeF) As SizeF
        Return m_Graphics.MeasureString(iString, iFont, iLayout)
    End Function
    Public Shared Function StringWidth(ByVal iString As String, ByVal iFont As Font) As Integer
        ' Rounded up so text never clips, e.g. 42.1 becomes 43.
        Return Convert.ToInt32(Math.Ceiling(m_Graphics.MeasureString(iString, iFont).Width))
    End Function
    ''' <summary>
    ''' Returns the width of the widest string, for example across lines. An empty array gives 0.
    ''' </summary>
    Public Shared Function StringWidth(ByVal iStrings() As String, ByVal iFont As Font) As Integer
        Dim nMaxWidth As Single = 0F
        For Each stringPart As String In iStrings
            Dim sz As SizeF = MeasureString(stringPart, iFont)
            nMaxWidth = Math.Max(nMaxWidth, sz.Width)
        Next
        Return Convert.ToInt32(Math.Ceiling(nMaxWidth))
    End Function
#End Region

End Class
End Namespace
