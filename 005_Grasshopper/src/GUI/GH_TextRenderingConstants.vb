' Supplies the text rendering hints and StringFormat objects used when drawing GUI text. Two hints
' are read lazily from the application settings and cached in module fields, with SystemDefault
' marking a hint that has not been loaded yet. Alignment formats are built once for each
' combination of horizontal and vertical alignment and then handed out as shared instances, so
' every caller asking for the same alignment receives the same object. The three named alignment
' properties simply hold on to results of that same factory.
Imports System.Drawing.Text


Namespace Grasshopper.GUI
  Public Module GH_TextRenderingConstants

    ''' <summary>
    ''' SystemDefault here means not yet loaded; the property getters replace it with the stored
    ''' setting on first read.
    ''' </summary>
    Private m_crisp As Text.TextRenderingHint = Text.TextRenderingHint.SystemDefault
    Private m_smooth As TextRenderingHint = TextRenderingHint.SystemDefault

    ''' <summary>Fixed hints, whatever the settings say.</summary>
    Public ReadOnly GH_AntiAlias As TextRenderingHint = TextRenderingHint.AntiAlias
    Public ReadOnly GH_ClearType As TextRenderingHint = TextRenderingHint.ClearTypeGridFit

    Public ReadOnly Property GH_CrispText() As Text.TextRenderingHint
      Get
        ' If the setting itself holds SystemDefault, the field stays at the marker and the setting
        ' is read again on every access.
        If m_crisp = TextRenderingHint.SystemDefault Then
          ' The setting is read as an integer, with ClearTypeGridFit passed as the default, and
          ' converted to the enum below; a failed conversion falls back to the same
          ' ClearTypeGridFit.
          Dim hint As Integer = Instances.Settings.GetValue("TextRenderingHintCrisp", CInt(TextRenderingHint.ClearTypeGridFit))
          Try
            m_crisp = CType(hint, TextRenderingHint)
          Catch ex As Exception
            m_crisp = TextRenderingHint.ClearTypeGridFit
          End Try
        End If
        Return m_crisp
      End Get
    End Property

    Public ReadOnly Property GH_SmoothText() As TextRenderingHint
      Get
        If m_smooth = TextRenderingHint.SystemDefault Then
          ' Same scheme as GH_CrispText, with AntiAlias as both the default and the fallback.
          Dim hint As Integer = Instances.Settings.GetValue("TextRenderingHintSmooth", CInt(TextRenderingHint.AntiAlias))
          Try
            m_smooth = CType(hint, TextRenderingHint)
          Catch ex As Exception
            m_smooth = TextRenderingHint.AntiAlias
          End Try
        End If
        Return m_smooth
      End Get
    End Property

    Public ReadOnly Property CenterCenter() As Drawing.StringFormat
      Get
        ' The Static local keeps the reference from the first call; it is the same object
        ' StringFormat caches for Center/Center, so the two are interchangeable.
        Static rc As StringFormat = StringFormat(StringAlignment.Center, StringAlignment.Center)
        Return rc
      End Get
    End Property

    Public ReadOnly Property NearCenter() As StringFormat
      Get
        Static rc As StringFormat = StringFormat(StringAlignment.Near, StringAlignment.Center)
        Return rc
      End Get
    End Property

    Public ReadOnly Property FarCenter() As StringFormat
      Get
        Static rc As StringFormat = StringFormat(StringAlignment.Far, StringAlignment.Center)
        Return rc
      End Get
    End Property

    ''' <summary>
    ''' Each of the nine alignment pairs has its own Static cache, created on first request with
    ''' NoWrap and ellipsis trimming, so text that does not fit is cut to one line ending in an
    ''' ellipsis. Because the instance is shared, changing a returned format changes it for every
    ''' later caller.
    ''' </summary>
    Public Function StringFormat(ByVal horizontalAlignment As Drawing.StringAlignment, ByVal verticalAlignment As Drawing.StringAlignment) As Drawing.StringFormat
      Select Case horizontalAlignment
        Case StringAlignment.Near

          Select Case verticalAlignment
            Case StringAlignment.Near
              Static nn As StringFormat
              If nn Is Nothing Then
                nn = New StringFormat(StringFormatFlags.NoWrap)
                nn.Alignment = horizontalAlignment
                nn.LineAlignment = verticalAlignment
                nn.Trimming = StringTrimming.EllipsisCharacter
              End If
              Return nn

            Case StringAlignment.Center
              Static nc As StringFormat
              ' Example: the first StringFormat(Near, Center) call builds nc with Alignment Near
              ' and LineAlignment Center; later calls skip this block and return the same object,
              ' as NearCenter does.
              If nc Is Nothing Then
                nc = New StringFormat(StringFormatFlags.NoWrap)
                nc.Alignment = horizontalAlignment
                nc.LineAlignment = verticalAlignment
                nc.Trimming = StringTrimming.EllipsisCharacter
              End If
              Return nc

            Case StringAlignment.Far
              Static nf As StringFormat
              If nf Is Nothing Then
                nf = New StringFormat(StringFormatFlags.NoWrap)
                nf.Alignment = horizontalAlignment
                nf.LineAlignment = verticalAlignment
                nf.Trimming = StringTrimming.EllipsisCharacter
              End If
              Return nf
          End Select


        Case StringAlignment.Center

          Select Case verticalAlignment
            Case StringAlignment.Near
              Static cn As StringFormat
              If cn Is Nothing Then
                cn = New StringFormat(StringFormatFlags.NoWrap)
                cn.Alignment = horizontalAlignment
                cn.LineAlignment = verticalAlignment
                cn.Trimming = StringTrimming.EllipsisCharacter
              End If
              Return cn

            Case StringAlignment.Center
              Static cc As StringFormat
              If cc Is Nothing Then
                cc = New StringFormat(StringFormatFlags.NoWrap)
                cc.Alignment = horizontalAlignment
                cc.LineAlignment = verticalAlignment
                cc.Trimming = StringTrimming.EllipsisCharacter
              End If
              Return cc

            Case StringAlignment.Far
              Static cf As StringFormat
              If cf Is Nothing Then
                cf = New StringFormat(StringFormatFlags.NoWrap)
                cf.Alignment = horizontalAlignment
                cf.LineAlignment = verticalAlignment
                cf.Trimming = StringTrimming.EllipsisCharacter
              End If
              Return cf
          End Select

        Case StringAlignment.Far
          Select Case verticalAlignment
            Case StringAlignment.Near
              Static fn As StringFormat
              If fn Is Nothing Then
                fn = New StringFormat(StringFormatFlags.NoWrap)
                fn.Alignment = horizontalAlignment
                fn.LineAlignment = verticalAlignment
                fn.Trimming = StringTrimming.EllipsisCharacter
              End If
              Return fn

            Case StringAlignment.Center
              Static fc As StringFormat
              If fc Is Nothing Then
                fc = New StringFormat(StringFormatFlags.NoWrap)
                fc.Alignment = horizontalAlignment
                fc.LineAlignment = verticalAlignment
                fc.Trimming = StringTrimming.EllipsisCharacter
              End If
              Return fc

            Case StringAlignment.Far
              Static ff As StringFormat
              If ff Is Nothing Then
                ff = New StringFormat(StringFormatFlags.NoWrap)
                ff.Alignment = horizontalAlignment
                ff.LineAlignment = verticalAlignment
                ff.Trimming = StringTrimming.EllipsisCharacter
              End If
              Return ff
          End Select
      End Select
      ' Reached only for values outside Near, Center and Far, which a StringAlignment argument can
      ' hold as a cast integer; callers then get Nothing.
      Return Nothing
    End Function

  End Module
End Namespace
