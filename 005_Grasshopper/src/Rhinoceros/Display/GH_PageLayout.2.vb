' Represents a Rhino page layout as model content with two optional parts, the parent view and the
' construction plane. Attributes captures them from a live RhinoViewport, compares and hashes them
' by view id and plane, and stores each only when present. On push the nested enabler reuses the
' key of a page view it already tracks, and otherwise asks the push context to open a new page and
' tracks the key returned. Through IGH_ModelViewport the id is ContentId and the name is Name;
' baking produces nothing.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports System.ComponentModel
Imports System.Runtime.InteropServices

Imports GH_IO.Serialization

Imports Rhino.Display
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Display
  <TypeName("Model Page")>
  <TypeDescription("Page layout")>
  Partial Public NotInheritable Class GH_PageLayout
    Inherits GH_ModelContent
    Implements IGH_ModelViewport
    Implements IGH_BakeAwareData

#Region "accessors"

    ''' <summary>
    ''' Needs a View: without one the result is Nothing. Example: a page named "Sheet" whose view
    ''' details read "X" gives "[Sheet] X".
    ''' </summary>
    Public Overrides Function ToDetails() As String
      If Attribs?.View IsNot Nothing Then
        Return String.Concat("[", DirectCast(Me, IGH_ModelViewport).ViewportName, "] ", Attribs.View.ToDetails())
      Else
        Return Nothing
      End If
    End Function

    Public Shadows Function ToAttributes() As Attributes
      Return Attribs
    End Function
    Protected Shadows Property Attribs As Attributes
      Get
        Return MyBase.Attribs
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property
    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return New Attributes()
      End Get
    End Property

    Private ReadOnly Property IGH_ModelViewport_ViewportId As Guid Implements IGH_ModelViewport.ViewportId
      Get
        Return ContentId
      End Get
    End Property
    Private ReadOnly Property IGH_ModelViewport_ViewportName As String Implements IGH_ModelViewport.ViewportName
      Get
        Return Name
      End Get
    End Property

    ''' <summary>
    ''' Both accessors read Nothing when there are no attributes instead of throwing; for
    ''' ConstructionPlane that means an empty Plane?.
    ''' </summary>
    Public ReadOnly Property View As GH_ModelView
      Get
        Return If(Attribs?.View, Nothing)
      End Get
    End Property
    Public ReadOnly Property ConstructionPlane As Plane?
      Get
        Return If(Attribs?.ConstructionPlane, Nothing)
      End Get
    End Property

#Region "casting operators"

    Public Overloads Shared Widening Operator CType(attributes As Attributes) As GH_PageLayout
      Return If(attributes Is Nothing, Nothing, New GH_PageLayout(attributes))
    End Operator
    ''' <summary>
    ''' Captures the parent view and construction plane of the viewport through Attributes.From; no
    ''' display mode is kept for pages, and a Nothing viewport gives Nothing.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(viewport As RhinoViewport) As GH_PageLayout
      Return If(viewport Is Nothing, Nothing, New GH_PageLayout(Attributes.From(viewport)))
    End Operator

#End Region

#Region "casting methods_new"

    Protected Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      Return MyBase.CastTo(target)
    End Function

#End Region

#Region "IGH_BakeAwareData"

    Private Function BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, <Out> ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      obj_guid = Guid.Empty
      Return False 'Nothing to bake.
    End Function

#End Region

#End Region

#Region "internal helpers"

    ''' <summary>
    ''' Resolves the value to the RhinoView returned by SafePull on the context's shared page-layout
    ''' enabler; Nothing in gives Nothing out.
    ''' </summary>
    Friend Shared Function PushReference(context As PushContentContext, value As GH_ModelViewport) As RhinoView
      Return If(value Is Nothing, Nothing, context.GetObject(Of ModelContentEnabler, RhinoView)().SafePull(value))
    End Function

    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        If m_contentEnabler Is Nothing Then
          m_contentEnabler = New ModelContentEnabler()
        End If
        Return m_contentEnabler
      End Get
    End Property

#End Region

#Region "nested types"

    Public Class Attributes
      Inherits GH_ModelContent.Attributes

#Region "generic accessors"

      ''' <summary>
      ''' Mixes only the view id and plane, the same values Equals checks apart from Document and
      ''' ContentId, so equal objects hash alike; a missing part adds 0.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Return HashCode.Merge((Me.View?.ContentId).GetHashCode(), (Me.ConstructionPlane).GetHashCode())
      End Function
      Public Overrides Function Equals(other As Object) As Boolean
        Return TypeOf other Is Attributes AndAlso Equals(CType(other, Attributes))
      End Function
      ''' <summary>
      ''' The same instance is always equal; otherwise Document must be the same object and
      ''' ContentId, view id and plane must match, with two missing parts counted as equal.
      ''' </summary>
      Public Overloads Function Equals(other As Attributes) As Boolean
        If other Is Nothing Then Return False
        If Not Object.ReferenceEquals(Me, other) Then
          If Not Object.ReferenceEquals(Me.Document, other.Document) Then Return False
          If Me.ContentId <> other.ContentId Then Return False
          If Not Nullable.Equals(Me.View?.ContentId, other.View?.ContentId) Then Return False
          If Not Nullable.Equals(Me.ConstructionPlane, other.ConstructionPlane) Then Return False
        End If
        Return True
      End Function

      Public Property View As GH_ModelView
      Public Property ConstructionPlane As Plane?

      Public Overrides Function ToGoo() As IGH_Goo
        Return New GH_PageLayout(Me)
      End Function

#End Region

#Region "methods"

      Public Sub New()
      End Sub
      ''' <summary>
      ''' The parent view is wrapped in a new GH_ModelView and the plane is copied as a value, so
      ''' the plane reflects the viewport at construction time.
      ''' </summary>
      Friend Sub New(content As RhinoViewport)
        MyBase.New(content)
        Me.View = New GH_ModelView(content.ParentView)
        Me.ConstructionPlane = content.ConstructionPlane()
      End Sub

      Public Shared Function From(rhinoViewport As RhinoViewport) As Attributes
        If rhinoViewport Is Nothing Then Return Nothing
        Return New Attributes(rhinoViewport)
      End Function

#End Region

#Region "methods_new"

      ''' <summary>
      ''' Base data first, then the view chunk and plane item only when set; any failing write
      ''' returns False at once.
      ''' </summary>
      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then Return False
        If View IsNot Nothing Then
          If Not View.Write(writer.CreateChunk("View")) Then Return False
        End If
        If ConstructionPlane IsNot Nothing Then
          writer.SetPlane("ConstructionPlane", ConstructionPlane)
        End If
        Return True
      End Function
      ''' <summary>
      ''' Absent items leave the properties as they were; a view chunk that fails to read returns
      ''' False.
      ''' </summary>
      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return False
        If reader.ItemExists("View") Then
          View = New GH_ModelView()
          If Not View.Read(reader.FindChunk("View")) Then Return False
        End If
        If reader.ItemExists("ConstructionPlane") Then
          ConstructionPlane = reader.GetPlane("ConstructionPlane")
        End If
        Return True
      End Function

#End Region

    End Class

    Friend NotInheritable Class ModelContentEnabler
      Inherits GH_ModelContent.ModelContentEnabler(Of GH_PageLayout)

#Region "methods"

      Protected Overrides Function SubPullContent(modelContent As GH_PageLayout, doc As Rhino.RhinoDoc) As Boolean
        'Nothing to pull, data already exists globally within Rhino.
        Return True
      End Function
      ''' <summary>
      ''' The page view behind View is the tracking key. Example: if it is already tracked under key
      ''' "k", externalId becomes "k" and no page is opened; otherwise the key from OpenNewPage is
      ''' tracked against it, and a Nothing or empty key counts as failure.
      ''' </summary>
      Protected Overrides Function SubPushContent(modelContent As GH_PageLayout, context As PushContentContext, <Out> ByRef externalId As String) As Boolean
        Dim content = modelContent.View?.Target
        Dim key As String = Nothing
        If IsContentTracked(content, key) Then
          externalId = key
          Return True
        End If

        externalId = context.OpenNewPage(modelContent)
        If Not String.IsNullOrEmpty(externalId) Then
          TrackContent(content, externalId)
          Return True
        End If

        Return False
      End Function
      Protected Function IsContentTracked(content As RhinoPageView) As Boolean
        Dim key As String = Nothing
        Return IsContentTracked(content, key)
      End Function
      Protected Function IsContentTracked(content As RhinoPageView, <Out> ByRef key As String) As Boolean
        Return TryGetKey(content, key)
      End Function
      ''' <summary>
      ''' Records the key in the document tracker so a later push of the same page view reuses it;
      ''' the result of TryAddContent is ignored.
      ''' </summary>
      Protected Sub TrackContent(content As RhinoPageView, key As String)
        MyBase.DocumentTracker.TryAddContent(content, key)
      End Sub

#End Region

    End Class

#End Region

#Region "fields"

    Dim m_contentEnabler As ModelContentEnabler

#End Region

  End Class
End Namespace
