' Gives the program one shared source of fonts and of text measurement. The fixed fonts are built
' once when the type initialises, through CreateFont, which falls back to other families instead
' of failing. The standard, script and console families are read from settings and can be changed
' through setters. Each setter stores the new name, empties the cache of adjusted fonts and then
' raises its event, so handlers that read an adjusted property get fonts in the new family. All
' measurement goes through a single Graphics made from a 1×1 bitmap.
Imports System.Drawing

Namespace Grasshopper.Kernel
''' -----------------------------------------------------------------------------------
''' <summary>
''' GH_FontServer provides a single source for fonts that are used by the Grasshopper
''' core as well as components.
''' </summary>
''' -----------------------------------------------------------------------------------
Public NotInheritable Class GH_FontServer
    ''' <summary>
    ''' Only shared members exist, so instances cannot be created.
    ''' </summary>
    Private Sub New()

    End Sub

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
    ''' A single off-screen Graphics is reused for every measurement, so results are measured
    ''' against this bitmap and not against the surface the text is drawn on.
    ''' </summary>
    Private Shared m_Graphics As Graphics = Graphics.FromImage(New Bitmap(1, 1, Imaging.PixelFormat.Format24bppRgb))

    ''' <summary>
    ''' Tries the direct constructor first. If it throws, an assert is logged and the installed
    ''' families are searched by case-insensitive name. If none matches, the default control font's
    ''' family is used. In both fallbacks an unsupported style drops to the family's regular style
    ''' at the same size; for example a Bold request on a family without Bold returns a regular
    ''' font.
    ''' </summary>
    Public Shared Function CreateFont(ByVal [family] As String, ByVal [size] As Single, ByVal [style] As FontStyle) As Font
        Try
            Return New Font([family], [size], [style])
        Catch ex As Exception
            Tracing.Assert(New Guid("{5C2B4E1A-8F0D-4B63-9E61-2D7F9A3C4B10}"), "Font family: " & [family] & " is not available on this system")
        End Try
        For Each tempFamily As FontFamily In FontFamily.Families
            If tempFamily.Name.Equals([family], StringComparison.OrdinalIgnoreCase) Then
                If tempFamily.IsStyleAvailable([style]) Then
                    Return New Font(tempFamily, [size], [style])
                Else
                    Return New Font(tempFamily, [size])
                End If
            End If
        Next tempFamily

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

#Region "Families"
    ''' <summary>
    ''' Read from settings once when the type initialises; going through CreateFont means a stored
    ''' name that cannot be created still yields a usable family.
    ''' </summary>
    Private Shared m_FamilyStandard As FontFamily = FamilyFromSettings("Font.Family.Standard", "Arial")
    Private Shared m_FamilyScript As FontFamily = FamilyFromSettings("Font.Family.Script", "Comic Sans MS")
    Private Shared m_FamilyConsole As FontFamily = FamilyFromSettings("Font.Family.Console", "Courier New")
    ''' <summary>
    ''' Cache of fonts built by Adjusted, keyed by family name, size and integer style; a Bold
    ''' 10-point font is stored as "&lt;name&gt;|10|1".
    ''' </summary>
    Private Shared m_Adjusted As New Dictionary(Of String, Font)

    Public Shared Event StandardFamilyChanged As EventHandler
    Public Shared Event ScriptFamilyChanged As EventHandler
    Public Shared Event ConsoleFamilyChanged As EventHandler

    ''' <summary>
    ''' The family stored under the key, or the fallback name when none is stored or the stored
    ''' one is not installed.
    ''' </summary>
    Private Shared Function FamilyFromSettings(key As String, fallback As String) As FontFamily
      Dim name As String = Instances.Settings.GetValue(key, fallback)
      Return CreateFont(name, 8.0F, FontStyle.Regular).FontFamily
    End Function

    ''' <summary>
    ''' Gets or sets the family of the standard interface fonts. Setting it stores it in the
    ''' settings, drops the adjusted fonts and raises StandardFamilyChanged.
    ''' </summary>
    Public Shared Property FamilyStandard As FontFamily
      Get
        Return m_FamilyStandard
      End Get
      Set(value As FontFamily)
        ' Null, or a family with the same name as the current one, is ignored: nothing is stored,
        ' the cache is kept and no event is raised.
        If value Is Nothing OrElse value.Name = m_FamilyStandard.Name Then Return
        m_FamilyStandard = value
        Instances.Settings.SetValue("Font.Family.Standard", value.Name)
        ' Drops cached fonts so the adjusted properties are rebuilt when next read; the setting is
        ' written before the event fires.
        m_Adjusted.Clear()
        RaiseEvent StandardFamilyChanged(Nothing, EventArgs.Empty)
      End Set
    End Property
    Public Shared Property FamilyScript As FontFamily
      Get
        Return m_FamilyScript
      End Get
      Set(value As FontFamily)
        ' Same rule as FamilyStandard: null or an unchanged name does nothing.
        If value Is Nothing OrElse value.Name = m_FamilyScript.Name Then Return
        m_FamilyScript = value
        Instances.Settings.SetValue("Font.Family.Script", value.Name)
        m_Adjusted.Clear()
        RaiseEvent ScriptFamilyChanged(Nothing, EventArgs.Empty)
      End Set
    End Property
    Public Shared Property FamilyConsole As FontFamily
      Get
        Return m_FamilyConsole
      End Get
      Set(value As FontFamily)
        ' Same rule as FamilyStandard: null or an unchanged name does nothing.
        If value Is Nothing OrElse value.Name = m_FamilyConsole.Name Then Return
        m_FamilyConsole = value
        Instances.Settings.SetValue("Font.Family.Console", value.Name)
        m_Adjusted.Clear()
        RaiseEvent ConsoleFamilyChanged(Nothing, EventArgs.Empty)
      End Set
    End Property

    ''' <summary>
    ''' One font per family, size and style, made on first use and kept until a family changes.
    ''' </summary>
    Private Shared Function Adjusted(family As FontFamily, size As Single, style As FontStyle) As Font
      ' The size is formatted with the current culture, so 8.5 may appear as "8,5"; within one
      ' process the key stays consistent.
      Dim key As String = String.Format("{0}|{1}|{2}", family.Name, size, CInt(style))
      Dim font As Font = Nothing
      If Not m_Adjusted.TryGetValue(key, font) Then
        ' The cached font can have regular style when the family lacks the requested one, because
        ' NewFont falls back that way.
        font = NewFont(family, size, style)
        m_Adjusted(key) = font
      End If
      Return font
    End Function
    Public Shared ReadOnly Property StandardAdjusted As Font
      Get
        Return Adjusted(m_FamilyStandard, 8.0F, FontStyle.Regular)
      End Get
    End Property
    Public Shared ReadOnly Property LargeAdjusted As Font
      Get
        Return Adjusted(m_FamilyStandard, 10.0F, FontStyle.Bold)
      End Get
    End Property
    ''' <summary>
    ''' Console and ConsoleSmall return fixed fonts from type initialisation and ignore
    ''' FamilyConsole; use the Adjusted variants to follow the setting.
    ''' </summary>
    Public Shared ReadOnly Property Console As Font
      Get
        Return m_Monospaced
      End Get
    End Property
    Public Shared ReadOnly Property ConsoleAdjusted As Font
      Get
        Return Adjusted(m_FamilyConsole, 10.0F, FontStyle.Regular)
      End Get
    End Property
    Public Shared ReadOnly Property ConsoleSmallAdjusted As Font
      Get
        Return Adjusted(m_FamilyConsole, 8.0F, FontStyle.Regular)
      End Get
    End Property
    Public Shared ReadOnly Property ConsoleSmall As Font
      Get
        Return m_MonospacedSmall
      End Get
    End Property
#End Region

#Region "Font construction"
    ''' <summary>
    ''' Only the string overload uses CreateFont's family fallback; the FontFamily overloads fall
    ''' back only on style.
    ''' </summary>
    Public Shared Function NewFont(family As String, size As Single, style As FontStyle) As Font
      Return CreateFont(family, size, style)
    End Function
    Public Shared Function NewFont(family As FontFamily, size As Single) As Font
      Return NewFont(family, size, FontStyle.Regular)
    End Function
    Public Shared Function NewFont(family As FontFamily, size As Single, style As FontStyle) As Font
      If family.IsStyleAvailable(style) Then Return New Font(family, size, style)
      Return New Font(family, size)
    End Function
    ''' <summary>
    ''' These overloads derive a variant of an existing font and keep whatever they are not told to
    ''' change.
    ''' </summary>
    Public Shared Function NewFont(font As Font, style As FontStyle) As Font
      Return NewFont(font.FontFamily, font.Size, style)
    End Function
    Public Shared Function NewFont(font As Font, size As Single) As Font
      Return NewFont(font.FontFamily, size, font.Style)
    End Function
    Public Shared Function NewFont(font As Font, size As Single, style As FontStyle) As Font
      Return NewFont(font.FontFamily, size, style)
    End Function

    ''' <summary>
    ''' Writes a font as "family;size;style", the form StringToFont reads.
    ''' </summary>
    Public Shared Function FontToString(font As Font) As String
      If font Is Nothing Then Return String.Empty
      Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0};{1};{2}", font.FontFamily.Name, font.Size, CInt(font.Style))
    End Function
    ''' <summary>
    ''' Returns Nothing for null or empty text, any count of parts other than three, or a size or
    ''' style that does not parse. The style integer is cast without checking, and the family goes
    ''' through CreateFont's fallback.
    ''' </summary>
    Public Shared Function StringToFont(text As String) As Font
      If String.IsNullOrEmpty(text) Then Return Nothing
      Dim parts As String() = text.Split(";"c)
      If parts.Length <> 3 Then Return Nothing
      Dim size As Single
      Dim style As Integer
      If Not Single.TryParse(parts(1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, size) Then Return Nothing
      If Not Integer.TryParse(parts(2), style) Then Return Nothing
      Return CreateFont(parts(0), size, CType(style, FontStyle))
    End Function
#End Region

#Region "String Measurement"
    Public Shared Function MeasureString(ByVal iString As String, ByVal iFont As Font) As SizeF
        Return m_Graphics.MeasureString(iString, iFont)
    End Function
    Public Shared Function MeasureString(ByVal iString As String, ByVal iFont As Font, ByVal iMaxWidth As Single) As SizeF
        ' The maximum width in pixels is rounded to the nearest whole number, with halves going to
        ' the even neighbour, so 120.5 becomes 120 and 121.5 becomes 122.
        Return m_Graphics.MeasureString(iString, iFont, Convert.ToInt32(iMaxWidth))
    End Function
    Public Shared Function MeasureString(ByVal iString As String, ByVal iFont As Font, ByVal iLayout As SizeF) As SizeF
        Return m_Graphics.MeasureString(iString, iFont, iLayout)
    End Function
    Public Shared Function StringWidth(ByVal iString As String, ByVal iFont As Font) As Integer
        ' Rounded up so the width never falls short of the text; a measured 37.2 gives 38.
        Return Convert.ToInt32(Math.Ceiling(m_Graphics.MeasureString(iString, iFont).Width))
    End Function
    ''' <summary>
    ''' Widest of several strings, rounded up; an empty array gives 0.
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
