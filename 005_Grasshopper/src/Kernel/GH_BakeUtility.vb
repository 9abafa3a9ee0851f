Imports System.Drawing
Imports Grasshopper.Kernel.Types
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' During object baking process, baking utility records bake statistics.
  ''' </summary>
  Public Class GH_BakeUtility

#Region "Private fields"

    Private _bakedCount As Integer = 0
    Private _invalidCount As Integer = 0
    Private ReadOnly _ids As List(Of Guid) = New List(Of Guid)()
    Private ReadOnly _document As GH_Document
    Private _docXml As String

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Create a new BakeUtility associated with a Grasshopper document.
    ''' </summary>
    ''' <param name="document"></param>
    Public Sub New(document As GH_Document)
      _document = document
    End Sub

#End Region

#Region "Public properties"

    ''' <summary>
    ''' Gets the number of objects successfully baked.
    ''' </summary>
    Public ReadOnly Property BakedCount() As Integer
      Get
        Return _bakedCount
      End Get
    End Property

    ''' <summary>
    ''' Gets the number of invalid (but baked) objects
    ''' </summary>
    Public ReadOnly Property InvalidCount() As Integer
      Get
        Return _invalidCount
      End Get
    End Property

    ''' <summary>
    ''' Gets an array of Guids for every baked object.
    ''' Guids in this array correspond to Rhino document IDs.
    ''' </summary>
    Public ReadOnly Property BakedIds() As Guid()
      Get
        ' A new array is returned each time, so callers cannot alter the recorded ids.
        Return _ids.ToArray()
      End Get
    End Property

#End Region

#Region "Baking functionality"

    ''' <summary>
    ''' Bakes a single object into a Rhino document.
    ''' </summary>
    ''' <param name="obj">Object to bake.</param>
    ''' <param name="att">Optional object attributes for baking.</param>
    ''' <param name="doc">Rhino document to bake into.</param>
    ''' <returns>True if baking was successful.</returns>
    Public Function BakeObject(obj As Object, att As ObjectAttributes, doc As Rhino.RhinoDoc) As Boolean
      If doc Is Nothing Then Throw New ArgumentNullException("doc")
      If obj Is Nothing Then Return False

      Dim baker = TryCast(obj, IGH_BakeAwareData)
      ' Objects that are not bake-aware are skipped without touching any counter.
      If baker Is Nothing Then Return False

      If att Is Nothing Then att = doc.CreateDefaultAttributes()
      Dim goo As IGH_Goo = TryCast(obj, IGH_Goo)
      ' The attributes are duplicated before being changed, so the caller's instance, which
      ' BakeObjects shares across every object, never turns red.
      If goo IsNot Nothing AndAlso Not goo.IsValid Then
        'Invalid goo should be marked as errors.
        att = att.Duplicate()
        att.Name = goo.IsValidWhyNot
        att.ColorSource = ObjectColorSource.ColorFromObject
        att.PlotColorSource = ObjectPlotColorSource.PlotColorFromObject
        att.ObjectColor = Color.Red
        att.PlotColor = att.ObjectColor
        ' Counted before the bake is attempted, so an invalid object that then fails to bake still
        ' raises InvalidCount but not BakedCount.
        _invalidCount += 1
      End If

      Dim id As Guid = Guid.Empty
      ' The id is recorded only on success, so BakedIds always has BakedCount entries, in bake
      ' order.
      If Not baker.BakeGeometry(doc, att, id) Then Return False

      _bakedCount += 1
      _ids.Add(id)

      Return True
    End Function

    ''' <summary>
    ''' Bakes multiple objects into a Rhino document.
    ''' </summary>
    ''' <param name="objects">Objects to bake.</param>
    ''' <param name="att">Object attributes to use.</param>
    ''' <param name="doc">Rhino document to bake into.</param>
    ''' <returns>Number of objects successfully baked.</returns>
    Public Function BakeObjects(objects As IEnumerable, att As ObjectAttributes, doc As Rhino.RhinoDoc) As Integer
      If doc Is Nothing Then Throw New ArgumentNullException("doc")
      If objects Is Nothing Then Return 0
      ' Default attributes are created once here and shared by every object, rather than once per
      ' object inside BakeObject.
      If att Is Nothing Then att = doc.CreateDefaultAttributes()

      Dim successCount As Integer = 0

      For Each obj As Object In objects
        If obj Is Nothing Then Continue For
        ' successCount covers only this call, while BakedCount keeps accumulating over the
        ' lifetime of this utility.
        If BakeObject(obj, att, doc) Then successCount += 1
      Next

      Return successCount
    End Function

    ''' <summary>
    ''' Encodes the Grasshopper document as xml.
    ''' </summary>
    Private Sub EncodeDocument()
      ' The encoded xml is cached, so the document is encoded at most once.
      If _docXml IsNot Nothing Then Return
      If _document Is Nothing Then Return

      Dim io As New GH_DocumentIO(_document)
      io.Copy(GH_ClipboardType.Local)
      _docXml = io.LocalClipboardContent

      If _docXml Is Nothing Then _docXml = "No Grasshopper document available. Sorry."
    End Sub

#End Region

  End Class
End Namespace
