' Represents a Rhino display mode as Grasshopper model content whose Attributes carry the mode's
' id and name. Widening casts from Attributes, DisplayModeDescription, Guid or name build the goo,
' and each returns Nothing for Nothing or empty input or for an unknown mode. The nested enabler
' pulls a referenced mode's id and name into fresh attributes. It pushes a mode by finding it by
' id or name, or by copying the Shaded mode under a new unique name. Baking and PushReference both
' route through the push machinery and parse the external id string it returns as a Guid.
#Region "Using statements"

Imports System
Imports GH_IO.Serialization

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Display

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Display

#End Region

Namespace Grasshopper.Rhinoceros.Display
#Region "Display Mode casting configuration"
  <Kernel.Types.TypeName("Display Mode")>
  <Kernel.Types.TypeDescription("Rhino display mode")>
  Partial Public NotInheritable Class GH_ModelDisplayMode
    Inherits GH_ModelContent
    Implements IGH_BakeAwareData

    'Default Configuration

#Region "Content Helpers"
    'Shared instance of enabler.

    Friend Overrides ReadOnly Property ContentEnabler As Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property
#End Region

#Region "Attributes"
    Public Shadows Function ToAttributes() As Attributes
      ' A clone is returned rather than the stored attributes, so changes to the result do not
      ' reach this goo.
      Return DirectCast(Attribs.Clone(), Attributes)
    End Function
    Protected Shadows Property Attribs As Attributes
      Get
        ' The DirectCast throws if the base holds attributes of another type.
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property
    ''' <summary>
    ''' Override <see cref="DefaultAttributes"/>
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property
#End Region

#Region "Construction"
    'Default 
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub
    Public Sub New(ByVal attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    ''' <summary>
    ''' Implement the dummy Guid constructor for this model content
    ''' </summary>
    Public Sub New(ByVal guid As Guid)
      MyBase.New(_DefaultAttribs, guid)
    End Sub
    'Implement typed RhinoObject construction
    Public Sub New(ByVal displayMode As DisplayModeDescription)
      ' Attributes.From copies only the English name and leaves Id unset, unlike the
      ' DisplayModeDescription cast, which copies both.
      MyBase.New(Attributes.From(displayMode))
    End Sub

    ''' <summary>
    ''' Declare attributes implicit cast.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal attributes As Attributes) As GH_ModelDisplayMode
      If attributes Is Nothing Then Return Nothing
      Return New GH_ModelDisplayMode(attributes)
    End Operator
    'Declare typed casts         
    Public Shared Widening Operator CType(ByVal mode As DisplayModeDescription) As GH_ModelDisplayMode
      If mode Is Nothing Then Return Nothing
      ' Both the mode's Id and its English name go into the new attributes before they are wrapped
      ' through the Attributes cast.
      Return CType(New Attributes With {.Id = mode.Id, .FullName = mode.EnglishName}, GH_ModelDisplayMode)
    End Operator
    Public Shared Widening Operator CType(ByVal id As Guid) As GH_ModelDisplayMode
      ' Guid.Empty returns Nothing before any lookup; an id with no matching mode also gives
      ' Nothing.
      If id = Guid.Empty Then Return Nothing
      Dim mode = DisplayModeDescription.GetDisplayMode(id)
      If mode Is Nothing Then Return Nothing
      Return CType(mode, GH_ModelDisplayMode)
    End Operator
    Public Shared Widening Operator CType(ByVal name As String) As GH_ModelDisplayMode
      If name Is Nothing Then Return Nothing
      ' An unmatched name gives Nothing rather than a goo carrying that name.
      Dim mode = DisplayModeDescription.FindByName(name)
      If mode Is Nothing Then Return Nothing
      Return CType(mode, GH_ModelDisplayMode)
    End Operator
#End Region

#Region "Payload"
#End Region

#Region "IGH_BakeAwareData Implementation"
    Private Function IGH_BakeAwareData_BakeGeometry(doc As RhinoDoc, att As ObjectAttributes,
                                                    ByRef obj_guid As Guid) As Boolean _
      Implements IGH_BakeAwareData.BakeGeometry
      Dim cPush As Boolean
      ' Invalid content is baked only when the user setting allows it for the lowercased type
      ' name, here "display mode".
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(Me.TypeName.ToLowerInvariant) Then
        Return False
      End If

      Dim context = PushContentContext.Bake.Content(doc, att)
      Dim object_id As String = Nothing
      cPush = ModelContentExtension.PushContent(Me, context, object_id)

      ' Guid.Parse runs only after a successful push. When the push fails, obj_guid keeps whatever
      ' value the caller passed in.
      If cPush Then obj_guid = Guid.Parse(object_id)

      ' Success is judged by a non-empty id. A push that finds no mode reports the Empty Guid's
      ' string, so it counts as a failed bake.
      Return obj_guid <> Guid.Empty
    End Function
#End Region

#Region "Referencing"

    ''' <summary>
    ''' Get a display mode by value, adding it if it has not yet been added to the document.
    ''' </summary>
    ''' <param name="context">Reference push context to use for the reference push.</param>
    ''' <param name="value">Model object to reference.</param>
    ''' <returns>Rhino display mode used.</returns>
    ''' <remarks>
    ''' This push call is safe to use outside of command or model scripting scopes. 
    ''' </remarks>
    Friend Shared Function PushReference(ByVal context As PushContentContext, ByVal value As GH_ModelDisplayMode) As _
      DisplayModeDescription

      Dim id As String = Nothing
      Dim mode_id As Guid
      ' A Nothing result covers three cases: the reference fails, the id string is not a Guid, or
      ' no mode has that id.
      If context.Reference(value, id) AndAlso Guid.TryParse(id, mode_id) Then
        Return DisplayModeDescription.GetDisplayMode(mode_id)
      End If
      Return Nothing
    End Function


#End Region


  End Class
#End Region


#Region "Rhinoceros typed attributes"

  Partial Public NotInheritable Class GH_ModelDisplayMode
    ''' <summary>
    ''' Configure the rhinoceros object type attributes.
    ''' </summary>
    Public Class Attributes
      Inherits GH_ModelContent.Attributes

      Public Overrides Function ToString() As String
        ' A Nothing or blank name shows as "Undefined".
        Return If(String.IsNullOrWhiteSpace(Me.FullName), "Undefined", Me.FullName)
      End Function

      Public Overrides Function ToGoo() As IGH_Goo
        Return New GH_ModelDisplayMode(Me)
      End Function

      Public Shared Function From(ByVal displayMode As DisplayModeDescription) As Attributes
        If displayMode Is Nothing Then Return Nothing
        Return New Attributes() With {
          .FullName = displayMode.EnglishName
        }
      End Function
      ''' <summary>
      ''' Write attributes to archive
      ''' </summary>
      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
        ' No fields beyond the base class are written, and ReadData likewise reads only base data.
        If Not MyBase.WriteData(writer) Then Return False

        Return True
      End Function
      ''' <summary>
      ''' Read attributes from archive
      ''' </summary>
      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return False

        Return True
      End Function
    End Class

    ''' <summary>
    ''' Pulls display modes from and pushes them to the Rhino document.
    ''' </summary>
    Friend NotInheritable Class ModelContentEnabler
      Inherits GH_ModelContent.ModelContentEnabler(Of GH_ModelDisplayMode)

      Protected Overrides Function SubPullContent(ByVal content As GH_ModelDisplayMode, ByVal doc As RhinoDoc) As Boolean
        ' The lookup runs once per content; after the flag is set, later pulls return True without
        ' checking Rhino again.
        If Not content.IsReferencedDataLoaded Then
          If content.IsReferencedData Then
            Dim mode = DisplayModeDescription.GetDisplayMode(content.ReferenceID)
            ' A missing mode returns False without setting the flag, so a later pull tries again.
            If mode Is Nothing Then Return False

            ' The attributes are replaced wholesale with the live mode's id and name.
            content.Attribs = New Attributes With {.Id = mode.Id, .FullName = mode.EnglishName}
          End If
          ' Content that is not referenced is marked loaded without any lookup.
          content.IsReferencedDataLoaded = True
        End If
        Return content.IsReferencedDataLoaded
      End Function

      Protected Overrides Function SubPushContent(ByVal modelContent As GH_ModelDisplayMode, ByVal context As PushContentContext, ByRef externalId As String) As Boolean
        Dim modify As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)
        Dim name As String = modelContent.FullName
        Dim mode As DisplayModeDescription = Nothing

        If context.Permisions.HasFlag(PushContentPermissions.Find) Then
          ' A lookup by id is used only when Modify is also granted and an id is present; an
          ' explicit Empty id fails at once.
          If modify AndAlso modelContent.Id.HasValue Then
            If modelContent.Id.Value = Guid.Empty Then Return False
            mode = DisplayModeDescription.GetDisplayMode(modelContent.Id.Value)
          Else
            ' Otherwise the mode is looked up by name, and a blank name fails the push.
            If String.IsNullOrWhiteSpace(name) Then Return False
            mode = DisplayModeDescription.FindByName(name)
          End If
        Else
          ' Without Find, a fresh name is generated by appending a counter starting at 1. For
          ' example, "Studio" with "Studio (1)" already present becomes "Studio (2)", and a blank
          ' name becomes "Mode (1)".
          name = If(String.IsNullOrWhiteSpace(name), "Mode", name)
          Dim index As Integer = 0
          Dim candidate As String
          Do
            index += 1
            candidate = String.Format("{0} ({1})", name, index)
          Loop While DisplayModeDescription.FindByName(candidate) IsNot Nothing
          name = candidate
        End If

        If mode Is Nothing AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then
          ' New modes are always copies of the built-in Shaded mode under the chosen name.
          Dim id As Guid = DisplayModeDescription.CopyDisplayMode(DisplayModeDescription.ShadedId, name)
          If id = Guid.Empty Then Return False
          ' Modify is forced on so the freshly copied mode is immediately passed to
          ' UpdateDisplayMode.
          modify = True
          mode = DisplayModeDescription.GetDisplayMode(id)
        End If

        If mode IsNot Nothing AndAlso modify AndAlso Not DisplayModeDescription.UpdateDisplayMode(mode) Then Return False

        ' When nothing was found and adding was not permitted, the Empty Guid's string is reported
        ' while the push still returns True.
        externalId = If(mode Is Nothing, Guid.Empty, mode.Id).ToString()
        Return True
      End Function
    End Class

  End Class
#End Region
End Namespace
