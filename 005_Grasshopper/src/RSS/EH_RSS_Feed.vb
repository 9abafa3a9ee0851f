' Downloads and parses one of two fixed RSS channels into a list of EH_RSS_Item records. The
' constructor runs BeginCollect either on the calling thread or on a background thread, and
' callers read State, FailureExcuse and Items while it runs. BeginCollect streams the XML, starts
' a new item at each ITEM node, and copies the text of its TITLE, LINK, DESCRIPTION, GUID, AUTHOR
' and PUBDATE children. It appends the item under a lock when the ITEM end tag arrives.
' RequestAbort sets a flag that the outer read loop checks, and any exception also ends in Aborted
' with its message saved.
Imports Grasshopper.Kernel
Imports System.Xml


Namespace Grasshopper.RSS

  Public Class EH_RSS_Feed

#Region "data"

    Public Shared ReadOnly Property RSS_Messages_Channel() As String
      Get
        Return "http://groups.google.com/group/grasshopper3d/feed/rss_v2_0_msgs.xml"
      End Get
    End Property
    Public Shared ReadOnly Property RSS_Topic_Channel() As String
      Get
        Return "http://groups.google.com/group/grasshopper3d/feed/rss_v2_0_topics.xml"
      End Get
    End Property

    ''' <summary>
    ''' Replaced by a new list at each collection start and set to Nothing on abort; additions and
    ''' reads lock on the list object itself.
    ''' </summary>
    Protected m_items As List(Of EH_RSS_Item)

    Protected m_channel As EH_RSS_Channel
    Public ReadOnly Property Channel() As EH_RSS_Channel
      Get
        Return m_channel
      End Get
    End Property
    ''' <summary>
    ''' BeginCollect only ever moves this to Completed or Aborted.
    ''' </summary>
    Protected m_state As EH_RSS_State = EH_RSS_State.Idle
    Public ReadOnly Property State() As EH_RSS_State
      Get
        Return m_state
      End Get
    End Property
    Protected m_failurereason As String = String.Empty
    Public ReadOnly Property FailureExcuse() As String
      Get
        Return m_failurereason
      End Get
    End Property

    ''' <summary>
    ''' Checked once per node in the outer loop only, so an abort takes effect after the item being
    ''' read is finished.
    ''' </summary>
    Protected m_abortrequested As Boolean = False
    Public Sub RequestAbort()
      m_abortrequested = True
    End Sub

    ReadOnly Property Items() As List(Of EH_RSS_Item)
      Get
        ' Taking a local reference first means the lock, copy and unlock all act on the same list
        ' even if m_items is swapped. The returned copy can be enumerated while collection
        ' continues, and Nothing is returned after an abort.
        Dim lst As List(Of EH_RSS_Item) = m_items
        If lst Is Nothing Then Return Nothing
        Dim rc As New List(Of EH_RSS_Item)
        Try
          Threading.Monitor.Enter(lst)
          rc.AddRange(lst)
        Finally
          Threading.Monitor.Exit(lst)
        End Try
        Return rc
      End Get
    End Property

#End Region


    Public Sub New(ByVal channel As EH_RSS_Channel, ByVal bBackground As Boolean)
      m_channel = channel

      ' False means the download finishes before the constructor returns; True returns at once and
      ' fills Items over time.
      If bBackground = False Then
        BeginCollect()
      Else
        'asynchronous 
        Dim thd As New Threading.Thread(AddressOf BeginCollect)
        ' A background thread does not keep the process alive.
        thd.IsBackground = True
        thd.Start()
      End If
    End Sub

    Protected Sub BeginCollect()
      m_items = Nothing
      m_items = New List(Of EH_RSS_Item)

      Dim channelrdr As XmlReader = Nothing
      Try

        Select Case Channel

          Case EH_RSS_Channel.EH_Topics : channelrdr = Xml.XmlReader.Create(RSS_Topic_Channel)
          Case EH_RSS_Channel.EH_Messages : channelrdr = Xml.XmlReader.Create(RSS_Messages_Channel)
          Case Else

            Dim myid As New Guid("D416E91D-80A4-4224-B8EA-D99DE7BAF198")
            ASSERT_Util.ASSERT(myid, "Unknown RSS channel requested")

            m_state = EH_RSS_State.Aborted
            m_failurereason = "Unknown RSS channel requested"

            Return
        End Select
          

        Dim tmp_item As EH_RSS_Item

        While channelrdr.Read
          If m_abortrequested Then
            '
            ' cleanup
            '
            SyncLock m_items
              m_items.Clear()
            End SyncLock
            m_items = Nothing

            m_state = EH_RSS_State.Aborted
            m_failurereason = "Abort requested by user"
            Return
          End If

          ' The upper-case comparison matches "item" in any casing; channel-level TITLE or LINK
          ' outside an ITEM are ignored.
          If (channelrdr.Name.ToUpperInvariant = "ITEM") Then
            'acquire new item

            tmp_item = New EH_RSS_Item

            While channelrdr.Read

              Dim ntype As XmlNodeType = channelrdr.NodeType
              Dim name As String = channelrdr.Name.ToUpperInvariant

              If ntype = XmlNodeType.Element Then

                Select Case name
                  Case "TITLE"
                    ' One more Read moves onto the element's content node, whose Value is stored;
                    ' if the reader ends here, the half-built item is never added.
                    If Not channelrdr.Read Then Exit While
                    tmp_item.Title = channelrdr.Value
                  Case "LINK"
                    If Not channelrdr.Read Then Exit While
                    tmp_item.Link = channelrdr.Value
                  Case "DESCRIPTION"
                    If Not channelrdr.Read Then Exit While
                    tmp_item.Description = channelrdr.Value
                  Case "GUID"
                    If Not channelrdr.Read Then Exit While
                    tmp_item.Guid = channelrdr.Value
                  Case "AUTHOR"
                    If Not channelrdr.Read Then Exit While
                    tmp_item.Author = channelrdr.Value
                  Case "PUBDATE"
                    If Not channelrdr.Read Then Exit While
                    tmp_item.PubDate = channelrdr.Value

                  Case Else

                    ' Unknown child elements are skipped, and their text nodes are neither Element
                    ' nor EndElement, so they are ignored too.
                    Continue While
                End Select

              ElseIf ntype = XmlNodeType.EndElement Then

                ' Only the ITEM end tag commits the item; children's end tags pass through.
                If name = "ITEM" Then
                  SyncLock m_items
                    m_items.Add(tmp_item)
                  End SyncLock
                  Exit While
                End If

              End If
            End While
          End If

        End While

        ' Reached only when the reader runs out of nodes without an abort or exception.
        m_state = EH_RSS_State.Completed

      Catch e As Exception
        m_state = EH_RSS_State.Aborted
        m_failurereason = "Exception: " + e.Message
      Finally
        ' Finally also runs on the early Returns for an unknown channel and abort, so the reader
        ' is closed on every path.
        If channelrdr IsNot Nothing Then channelrdr.Close()
      End Try
    End Sub

  End Class

End Namespace
