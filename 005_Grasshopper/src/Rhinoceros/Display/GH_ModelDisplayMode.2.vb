' Represents a Rhino display mode as model content. A value can be built from attributes, a
' DisplayModeDescription, a mode Id or a local name; the Guid and String conversions search
' Rhino's global list of modes and reuse the DisplayModeDescription conversion, so finding no
' match yields Nothing. Because display modes exist globally in Rhino, the nested enabler neither
' pulls nor pushes anything, and baking produces no object. The enabler is created on first use of
' ContentEnabler and then reused from m_contentEnabler.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports System.ComponentModel
Imports System.Runtime.InteropServices

Imports GH_IO.Serialization

Imports Rhino.Display

Namespace Grasshopper.Rhinoceros.Display
  <TypeName("Display Mode")>
  <TypeDescription("Rhino display mode")>
  Partial Public NotInheritable Class GH_ModelDisplayMode
    Inherits GH_ModelContent
    Implements IGH_BakeAwareData

#Region "accessors"

    ''' <summary>
    ''' Shadows the base accessor to hand back the strongly typed nested Attributes; the Attribs
    ''' property below does the same for the stored value.
    ''' </summary>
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
    ''' <summary>
    ''' A fresh, empty Attributes is handed out whenever the base class asks for defaults.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return New Attributes()
      End Get
    End Property

#Region "casting operators"

    Public Overloads Shared Widening Operator CType(attributes As Attributes) As GH_ModelDisplayMode
      Return If(attributes Is Nothing, Nothing, New GH_ModelDisplayMode(attributes))
    End Operator
    Public Overloads Shared Widening Operator CType(mode As DisplayModeDescription) As GH_ModelDisplayMode
      Return If(mode Is Nothing, Nothing, New GH_ModelDisplayMode(Attributes.From(mode)))
    End Operator
    ''' <summary>
    ''' FirstOrDefault yields Nothing when no mode has this Id; that Nothing goes through the
    ''' DisplayModeDescription conversion above and comes back as Nothing.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(id As Guid) As GH_ModelDisplayMode
      Return DisplayModeDescription.GetDisplayModes().FirstOrDefault(Function(x) x.Id = id)
    End Operator
    ''' <summary>
    ''' Only the input is trimmed before comparing, so " Shaded " matches a mode whose LocalName is
    ''' "Shaded", while LocalName itself is compared as it stands.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(name As String) As GH_ModelDisplayMode
      Return DisplayModeDescription.GetDisplayModes().FirstOrDefault(Function(x) x.LocalName = name.Trim())
    End Operator

#End Region

#Region "IGH_BakeAwareData"

    ''' <summary>
    ''' Always False with an empty id, since a display mode has no document object to create.
    ''' </summary>
    Private Function BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, <Out> ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      obj_guid = Guid.Empty
      Return False 'Nothing to bake.
    End Function

#End Region

#End Region

#Region "internal helpers"

    ''' <summary>
    ''' Resolves the value to whatever SafePull returns from the context's shared display-mode
    ''' enabler; Nothing in gives Nothing out without touching the context.
    ''' </summary>
    Friend Shared Function PushReference(context As PushContentContext, value As GH_ModelDisplayMode) As DisplayModeDescription
      Return If(value Is Nothing, Nothing, context.GetObject(Of ModelContentEnabler, DisplayModeDescription)().SafePull(value))
    End Function

    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        If m_contentEnabler Is Nothing Then
          ' Lazy initialization to avoid loading DisplayModeDescription during AppDomain startup
          ' which can negatively impact startup time (both because of AppDomain.AssemblyLoad and
          ' Windows Registry accesses).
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

      Public Overrides Function ToString() As String
        ' With no Document the lookup is skipped and the type name is shown; otherwise the mode
        ' whose Id equals ContentId is searched. Example: a match with LocalName "Wireframe" gives
        ' "Display Mode [Wireframe]".
        Dim content = Document?.DisplayModes.FirstOrDefault(Function(x) x.Id = ContentId)
        If content Is Nothing Then
          Return Me.GetType().Name
        Else
          Return String.Concat("Display Mode [", content.LocalName, "]")
        End If
      End Function

      Public Overrides Function ToGoo() As IGH_Goo
        Return New GH_ModelDisplayMode(Me)
      End Function

#End Region

#Region "methods"

      Public Sub New()
      End Sub
      Friend Sub New(content As DisplayModeDescription)
        MyBase.New(content)
      End Sub

      ''' <summary>
      ''' Nothing maps to Nothing, which lets the widening operator above pass a missing mode
      ''' straight through.
      ''' </summary>
      Public Shared Function From(displayMode As DisplayModeDescription) As Attributes
        If displayMode Is Nothing Then Return Nothing
        Return New Attributes(displayMode)
      End Function

#End Region

#Region "methods_new"

      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
        Return MyBase.WriteData(writer)
      End Function
      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
        Return MyBase.ReadData(reader)
      End Function

#End Region

    End Class

    Friend NotInheritable Class ModelContentEnabler
      Inherits GH_ModelContent.ModelContentEnabler(Of GH_ModelDisplayMode)

#Region "methods"

      Protected Overrides Function SubPullContent(content As GH_ModelDisplayMode, doc As Rhino.RhinoDoc) As Boolean
        'Nothing to pull, data already exists globally within Rhino.
        Return True
      End Function
      Protected Overrides Function SubPushContent(modelContent As GH_ModelDisplayMode, context As PushContentContext, <Out> ByRef externalId As String) As Boolean
        'Nothing to push, data already exists globally within Rhino.
        externalId = Nothing
        Return True
      End Function

#End Region

    End Class

#End Region

#Region "fields"

    Dim m_contentEnabler As ModelContentEnabler

#End Region

  End Class
End Namespace
