' A single RSS feed entry that holds its text fields and a parsed publish time, and gives a
' human-readable age for display. Setting PubDate stores the raw string and also tries to parse
' it. DateTime.MinValue marks a time that could not be parsed, and in that case DateDescription
' falls back to the raw string.
Namespace Grasshopper.RSS
    Public Class EH_RSS_Item
        Protected m_guid As String
        Protected m_link As String
        Protected m_title As String
        Protected m_author As String
        Protected m_description As String
        Protected m_date As String
        Protected m_time As DateTime

        Public Sub New()
            m_guid = String.Empty
            m_link = String.Empty
            m_title = String.Empty
            m_author = String.Empty
            m_description = String.Empty
            ' A placeholder for the raw date; the parsed time starts at MinValue, so
            ' DateDescription shows this text until PubDate is set.
            m_date = "unknown"
            m_time = DateTime.MinValue
        End Sub

#Region "Properties"
        Public Property Guid() As String
            Get
                Return m_guid
            End Get
            Set(ByVal value As String)
                m_guid = value
            End Set
        End Property

        Public Property Link() As String
            Get
                Return m_link
            End Get
            Set(ByVal value As String)
                m_link = value
            End Set
        End Property

        Public Property Title() As String
            Get
                Return m_title
            End Get
            Set(ByVal value As String)
                m_title = value
            End Set
        End Property

        Public Property Author() As String
            Get
                Return m_author
            End Get
            Set(ByVal value As String)
                m_author = value
            End Set
        End Property

        Public Property Description() As String
            Get
                Return m_description
            End Get
            Set(ByVal value As String)
                m_description = value
                ' Each <br> becomes one line feed and each <p> becomes two, turning the HTML
                ' breaks into plain-text paragraphs.
                m_description = m_description.Replace("<br>", ASSERT_Util.lf)
                m_description = m_description.Replace("<p>", ASSERT_Util.lf & ASSERT_Util.lf)
            End Set
        End Property

        Public Property PubDate() As String
            Get
                Return m_date
            End Get
            Set(ByVal value As String)
                m_date = value

                ' Strings shorter than 7 characters cannot survive the trimming below, so they
                ' count as unparsed.
                If value Is Nothing OrElse value.Length < 7 Then
                    m_time = DateTime.MinValue
                    Exit Property
                End If
                ' The first four and last three characters are cut off before parsing, which
                ' expects a weekday prefix such as "Mon," and a three-letter zone such as "GMT".
                ' The raw value kept in m_date is not changed.
                value = value.Substring(4) 'remove DOW
                value = value.Substring(0, value.Length - 3) 'remove timezone
                value = value.Trim() 'ensure no leading or trailing whitespace

                ' AssumeUniversal treats the remaining time as UTC. Because AdjustToUniversal is
                ' not set, TryParse returns it converted to local time, which matches the
                ' DateTime.Now used in DateDescription.
                Dim style As System.Globalization.DateTimeStyles = Globalization.DateTimeStyles.AllowInnerWhite Or Globalization.DateTimeStyles.AllowLeadingWhite Or Globalization.DateTimeStyles.AllowTrailingWhite Or Globalization.DateTimeStyles.AssumeUniversal
                If Not DateTime.TryParse(value, Nothing, style, m_time) Then 'convert to date
                    m_time = DateTime.MinValue
                End If
            End Set
        End Property

        Public ReadOnly Property [Date]() As DateTime
            Get
                Return m_time
            End Get
        End Property

        Public ReadOnly Property DateDescription() As String
            Get
                If DateTime.Compare(m_time, DateTime.MinValue) = 0 Then Return PubDate 'no valid parsed date

                ' A parsed time in the future gives a negative span, which passes the 300-second
                ' test and reads as "Just now".
                Dim elapsed As TimeSpan = DateTime.Now - m_time
                Dim total_elapsed As Double = elapsed.TotalSeconds

                If total_elapsed < 300 Then Return String.Format("Just now")

                If total_elapsed < 3600 Then 'less than 1 hour elapsed
                    ' Convert.ToInt32 rounds to the nearest value with ties to even, so 1799
                    ' seconds (29.98 minutes) shows as 30 minutes.
                    Dim iMin As Integer = Convert.ToInt32(elapsed.TotalMinutes)
                    If iMin = 1 Then Return "1 minute ago"
                    Return String.Format("{0} minutes ago", iMin)
                End If

                If total_elapsed < 86400 Then 'less than 1 day elapsed
                    ' The same rounding applies here: 5400 seconds is 1.5 hours and shows as 2
                    ' hours ago, and 23.6 hours shows as 24 hours ago.
                    Dim iHours As Integer = Convert.ToInt32(elapsed.TotalHours)
                    If iHours = 1 Then Return "1 hour ago"
                    Return String.Format("{0} hours ago", Convert.ToInt32(elapsed.TotalHours))
                End If

                ' Days round the same way, so 36 hours elapsed shows as 2 days ago.
                Dim iDays As Integer = Convert.ToInt32(elapsed.TotalDays)
                If iDays = 1 Then Return "1 day ago"
                Return String.Format("{0} days ago", iDays)
            End Get
        End Property

#End Region


    End Class

End Namespace
