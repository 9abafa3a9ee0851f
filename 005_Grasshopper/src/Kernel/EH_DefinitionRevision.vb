' Holds one revision note for a definition, a timestamp plus free text, and saves or loads it
' through the GH_IO serializer; Read expects the "Date" and "Content" keys that Write stores.
Imports System
Imports System.ComponentModel

Imports Grasshopper
Imports Grasshopper.Kernel


Namespace Grasshopper.Kernel

  Public Class EH_DefinitionRevision
    Implements GH_IO.GH_ISerializable

    ''' <summary>
    ''' Set to the moment of construction, so a new revision carries a time stamp without DateTag
    ''' being set.
    ''' </summary>
    Protected m_Date As DateTime = DateTime.Now
    Protected m_Description As String = ""

    <Category("Properties")> _
    <Description("Revision message")> _
    <Editor(GetType(Design.MultilineStringEditor), GetType(Drawing.Design.UITypeEditor))> _
    Public Property Description() As String
      Get
        Return m_Description
      End Get
      Set(ByVal value As String)
        m_Description = value
        ' Nothing becomes an empty string, so Description never returns Nothing after a set.
        If (m_Description Is Nothing) Then m_Description = ""
      End Set
    End Property
    ''' <summary>
    ''' Hidden from the property grid; the read-only Date property shows the same value there.
    ''' </summary>
    <Browsable(False)> _
    Public Property DateTag() As DateTime
      Get
        Return m_Date
      End Get
      Set(ByVal value As DateTime)
        m_Date = value
      End Set
    End Property
    <Category("Properties")> _
    <Description("Revision date")> _
    Public ReadOnly Property [Date]() As DateTime
      Get
        Return m_Date
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return String.Format("{0} {1}", m_Date.ToLongDateString, m_Date.ToShortTimeString)
    End Function

    Public Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      ' Read does not use this comment.
      writer.AddComment(String.Format("Revision made on: {0} {1}", [Date].ToLongDateString, [Date].ToLongTimeString))
      writer.SetDate("Date", [Date])
      writer.SetString("Content", Description)
      Return True
    End Function
    Public Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      m_Date = reader.GetDate("Date")
      ' Assigns the field directly, so the setter's Nothing-to-empty rule does not apply here.
      m_Description = reader.GetString("Content")
      Return True
    End Function

  End Class

End Namespace
