' Wraps a Rhino RenderContent as Grasshopper model content. Name, notes and tags are moved from
' the render content onto the attributes and blanked on the held instance, so only the attributes
' carry them. The attributes persist the content as its XML and rebuild it through
' RenderContent.FromXml and the copying RenderContent setter. The enabler class marks render
' content through its Fields collection under TrackingKeyField.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Render

Namespace Grasshopper.Rhinoceros.Render
  ''' <summary>
  ''' Base class for all render content parameter and goo model content classes.
  ''' </summary>
  <TypeName("Render Content")>
  <TypeDescription("Rhino render content")>
  Public MustInherit Class GH_ModelRenderContent
    Inherits GH_ModelContent

#Region "rendering"

    Public Overrides Function ToString() As String
      ' Nothing is ever added here, so the result is just the tooltip string.
      Dim output As New List(Of String)

      Return String.Join(Environment.NewLine, output.
                         Where(Function(x) Not String.IsNullOrWhiteSpace(x)).
                         Select(Function(x) "  " + x).
                         Prepend(TooltipString()))
    End Function

    ''' <summary>
    ''' <inheritdoc/>
    ''' </summary>
    Protected Overrides ReadOnly Property TypeName As String
      Get
        ' For example, a content type of "Material" gives "Model Material"; an empty or missing
        ' type falls back to the base name.
        Dim content_type = Me.ContentTypeName

        If String.IsNullOrEmpty(content_type) Then
          Return MyBase.TypeName
        End If

        Return $"Model {content_type}"
      End Get
    End Property

#End Region

#Region "attributes"

    Public Function ToAttributes() As Attributes
      Return CType(Me.Attribs.Clone(), Attributes)
    End Function

    Protected Shadows Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(ByVal value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

#End Region

#Region "construction / destruction"

    Protected Sub New(ByVal attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    Protected Sub New(ByVal attributes As Attributes, ByVal guid As Guid)
      MyBase.New(attributes, guid)
    End Sub

#End Region

#Region "members"

    ''' <summary>
    ''' <inheritdoc cref ="Rhino.Render.RenderContent.TypeName"/>
    ''' </summary>
    Public ReadOnly Property ContentTypeName As String
      Get
        ' This is Nothing when the attributes hold no render content.
        Return Attribs.RenderContent?.TypeName
      End Get
    End Property

#End Region

#Region "attributes"

    Public MustInherit Class Attributes
      Inherits GH_ModelContent.Attributes

      Public Sub New()
      End Sub

      ''' <summary>
      ''' Keeps the passed instance itself rather than a copy, so blanking its Name, Notes and Tags
      ''' below changes the caller's object.
      ''' </summary>
      Friend Sub New(ByVal content As Rhino.Render.RenderContent)
        Me.FullName = content.Name
        Me.Notes = content.Notes
        Me.Tags = content.Tags

        _RenderContent = content

        If _RenderContent IsNot Nothing Then
          _RenderContent.Name = String.Empty
          _RenderContent.Notes = String.Empty
          _RenderContent.Tags = String.Empty
        End If
      End Sub

#Region "properties"

      Private _RenderContent As Rhino.Render.RenderContent

      Protected Friend Property RenderContent As Rhino.Render.RenderContent
        Get
          Return _RenderContent
        End Get
        Set(ByVal value As Rhino.Render.RenderContent)
          ' The setter stores a copy made with MakeCopy, so later edits to the caller's object do
          ' not reach it, and it blanks the metadata the attributes now own.
          _RenderContent = value?.MakeCopy()

          If _RenderContent IsNot Nothing Then
            _RenderContent.Name = String.Empty
            _RenderContent.Notes = String.Empty
            _RenderContent.Tags = String.Empty
          End If
        End Set
      End Property

#End Region

#Region "io"

      Protected Overrides Function WriteData(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
        ' Nothing is written without content, so ReadData then finds no XML.
        If RenderContent IsNot Nothing Then
          GH_ModelData.Write(writer, "ContentXML", RenderContent.Xml)
        End If

        Return True
      End Function
      Protected Overrides Function ReadData(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
        Dim content_xml As String = Nothing
        GH_ModelData.Read(reader, "ContentXML", content_xml)

        ' The rebuilt content passes through the setter, so it is copied and blanked like any
        ' assigned value.
        RenderContent = Rhino.Render.RenderContent.FromXml(content_xml, Nothing)

        Return True
      End Function

#End Region

      Public Overrides Function Clone() As GH_ModelData.Attributes
        Dim model_content_attributes = DirectCast(MyBase.Clone(), GH_ModelRenderContent.Attributes)
        ' Assigning through the setter gives the clone its own copy instead of a shared instance.
        model_content_attributes.RenderContent = Me.RenderContent

        Return model_content_attributes
      End Function

    End Class

#End Region

    ''' <summary>
    ''' Allows the use of internal members. Access only on your own risk.
    ''' </summary>
    Friend Class ModelContentEnabler(Of TModelContent As GH_ModelRenderContent)
      Inherits GH_ModelContent.ModelContentEnabler(Of TModelContent)

#Region "tracking"

      Protected Overridable Function IsContentTracked( _
        ByVal content As Rhino.Render.RenderContent) _
      As Boolean

        ' Content counts as tracked whenever the field exists, whatever its value.
        Return content.Fields.ContainsField(TrackingKeyField)
      End Function
      Protected Overridable Function IsContentTracked( _
        ByVal content As Rhino.Render.RenderContent, _
        ByVal key As String) _
      As Boolean

        Dim tracking_key As String = Nothing

        ' Returns True only when the field is read successfully and equals key.
        If content.Fields.TryGetValue(TrackingKeyField, tracking_key) Then
          Return (tracking_key = key)
        End If

        Return False
      End Function
      Protected Overridable Sub TrackContent( _
        ByVal content As Rhino.Render.RenderContent, _
        ByVal key As String)

        If key IsNot Nothing Then
          ' Set updates an existing field and Add creates a missing one, so the field ends up
          ' holding key either way.
          If content.Fields.ContainsField(TrackingKeyField) Then
            content.Fields.Set(TrackingKeyField, key)
          Else
            content.Fields.Add(TrackingKeyField, key)
          End If
        Else
          ' Passing Nothing as key removes the tracking field.
          content.Fields.RemoveField(TrackingKeyField)
        End If
      End Sub

#End Region

    End Class

  End Class

End Namespace
