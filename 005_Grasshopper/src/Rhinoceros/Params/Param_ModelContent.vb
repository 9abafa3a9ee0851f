Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Model

Namespace Grasshopper.Rhinoceros.Params

  Public Class Param_ModelContent : Inherits GH_ModelContentParam(Of IGH_ReferencedData)

#Region "Properties"
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{39304976-7D5B-4DBC-B913-147BC3340E32}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelComponent_24x24
      End Get
    End Property
#End Region

#Region "Casting"
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Content", "Content", "Contains a collection of model content elements", "Params", "Content"))
    End Sub

    Protected Overrides Function PreferredCast(data As Object) As IGH_ReferencedData
      Return ModelCast(data)
    End Function

    ''' <summary>
    ''' Tries, in order: attributes passed directly, attributes inside an object wrapper, a guid,
    ''' then geometry. Null or anything else yields Nothing.
    ''' </summary>
    Friend Shared Function ModelCast(ByVal data As Object) As IGH_ReferencedData
      If (data Is Nothing) Then
        Return Nothing
      End If

      Dim attributes As GH_ModelContent.Attributes = TryCast(data, GH_ModelContent.Attributes)
      Dim GooWrapper = TryCast(data, GH_ObjectWrapper)
      If GooWrapper IsNot Nothing Then
        ' A wrapper replaces the direct cast result. A wrapper holding something other than
        ' attributes falls through to the type checks below, which test the wrapper's own type.
        attributes = TryCast(GooWrapper.Value, GH_ModelContent.Attributes)
      End If

      If attributes Is Nothing Then
        Dim type As Type = data.GetType()

        If GetType(GH_Guid).IsAssignableFrom(type) Then
          ' The guid is resolved against the active Rhino document only.
          attributes = GH_ModelContent.Attributes.FromId(Instances.ActiveRhinoDoc, DirectCast(data, GH_Guid).Value)
        ElseIf GetType(IGH_GeometricGoo).IsAssignableFrom(type) Then
          Dim geoData As IGH_GeometricGoo = DirectCast(data, IGH_GeometricGoo)
          ' Referenced geometry becomes a model object by its reference id. Its data is loaded and
          ' it returns at once, skipping the attributes path.
          If geoData.IsReferencedGeometry Then
            Dim goo As New GH_ModelObject(geoData.ReferenceID)
            DirectCast(goo, IGH_ReferencedData).LoadReferencedData()

            Return goo
          End If

          ' Unreferenced geometry is wrapped in fresh object attributes that carry the geometry
          ' itself.
          attributes = New GH_ModelObject.Attributes() With {
            .Geometry = geoData
          }
        End If
      End If

      If (attributes IsNot Nothing) Then
        ' DirectCast throws if ToGoo returns something that is not IGH_ReferencedData.
        Return DirectCast(attributes.ToGoo(), IGH_ReferencedData)
      End If

      Return Nothing
    End Function
#End Region

#Region "Custom UI"
    ''' <summary>
    ''' Prompt the user to create a new instance of this parameter.
    ''' </summary>
    ''' <param name="value">New instance created by user.</param>
    ''' <returns>Success or failure of the user interaction.</returns>
    Protected Overrides Function Prompt_Singular(ByRef value As IGH_ReferencedData) As GH_GetterResult
      ' Prompting is not offered here; it always cancels.
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Prompt the user to create one or more instances of this parameter.
    ''' </summary>
    ''' <param name="values">New instances created by user.</param>
    ''' <returns>Success or failure of the user interaction.</returns>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of IGH_ReferencedData)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' The empty override removes the prompt-for-one menu entry.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      'You're probably looking for the override that allows you
      'to pick one object at a time "by hand".
    End Sub

    ''' <summary>
    ''' The empty override removes the prompt-for-more menu entry.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      'You're probably looking for the override that allows you
      'to pick many objects at a time "by hand".
    End Sub

    ''' <summary>
    ''' The empty override removes the manage-collection menu entry.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      'This UI is used if the user can pick multiple items or a single item.
    End Sub
#End Region
  End Class
End Namespace
