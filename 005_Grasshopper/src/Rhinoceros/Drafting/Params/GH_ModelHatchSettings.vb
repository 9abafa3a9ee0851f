' Declares Grasshopper parameters for hatch geometry and for hatch line, hatch pattern, linetype
' and line weight model data. Param_Hatch is a persistent geometry parameter for GH_Hatch. Every
' one of its overrides calls the base, and the preview and bake members are re-declared only to
' bind them to their interfaces. The other four classes override the casting, prompting and menu
' hooks so that they return Nothing or do nothing, so these parameters add no prompt results or
' menu entries of their own.
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Params
Imports Grasshopper.Rhinoceros.Drafting.Params
Imports Rhino.Geometry

Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Namespace Grasshopper.Rhinoceros.Drafting.Params
  ''' <summary>
  ''' Holds GH_Hatch items and can preview and bake them; each override below calls the base
  ''' implementation unchanged.
  ''' </summary>
  Public Class Param_Hatch
    Inherits GH_PersistentGeometryParam(Of GH_Hatch)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

#Region "Constructors"


#End Region

#Region "Boilerplate Overrides"


    Protected Overrides Function InstantiateT() As GH_Hatch
      ' Gives the base a blank GH_Hatch whenever it needs a new instance of the stored type.
      Return New GH_Hatch()
    End Function

#End Region

#Region "Value Overriding"


    Protected Overrides Function PreferredCast(data As Object) As GH_Hatch
      ' Conversion of incoming data is left to the base parameter.
      Return MyBase.PreferredCast(data)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Hatch) As GH_GetterResult
      ' Prompting for one or several hatches is handled entirely by the base.
      Return MyBase.Prompt_Singular(value)
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Hatch)) As GH_GetterResult
      Return MyBase.Prompt_Plural(values)
    End Function


#End Region

#Region "GH_Param Methods"

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property ComponentGuid As Guid = New Guid("853C582D-8C44-4F2E-BE2C-58CFFA5FB117")

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property Exposure As GH_Exposure = GH_Exposure.secondary

    ''' <inheritdoc/>
    Protected Overrides ReadOnly Property Icon As Bitmap = Nothing

    ''' <inheritdoc/>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      ' Returns a fixed HTML fragment as the parameter's help text.
      Return "<html>
<p>Manage a collection of Rhino Dimensions line styles.</p>
<p>Use this to pass Rhino modeling dimension line style objects to other components.</p>
</html>"
    End Function

    ''' <summary>
    ''' Reading is left entirely to the base.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function

#End Region

#Region "IGH_PreviewObject Methods"

    ''' <inheritdoc cref="Grasshopper.Kernel.Parameters.Param_Mesh.Hidden"/>
    Public Shadows Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        ' Shadows re-declares Hidden so it can be bound to IGH_PreviewObject while still reading
        ' and writing the base value.
        Return MyBase.Hidden
      End Get
      Set(value As Boolean)
        MyBase.Hidden = value
      End Set
    End Property
    ''' <inheritdoc cref="Grasshopper.Kernel.Parameters.Param_Mesh.IsPreviewCapable"/>
    Public Shadows ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return MyBase.IsPreviewCapable
      End Get
    End Property
    ''' <inheritdoc cref="Grasshopper.Kernel.Parameters.Param_Mesh.ClippingBox"/>
    Public Shadows ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return MyBase.ClippingBox
      End Get
    End Property
    ''' <inheritdoc cref="Grasshopper.Kernel.Parameters.Param_Mesh.DrawViewportMeshes(IGH_PreviewArgs)"/>
    Public Shadows Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      ' Both draw methods pass the preview arguments straight to the base parameter.
      MyBase.DrawViewportMeshes(args)
    End Sub
    ''' <inheritdoc cref="Grasshopper.Kernel.Parameters.Param_Mesh.DrawViewportWires(IGH_PreviewArgs)"/>
    Public Shadows Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      MyBase.DrawViewportWires(args)
    End Sub
#End Region

#Region "IGH_BakeAwareObject Methods"

    ''' <inheritdoc cref="Grasshopper.Kernel.Parameters.Param_Geometry.IsBakeCapable"/>
    Public Shadows ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Bake capability is whatever the base reports.
        Return MyBase.IsBakeCapable
      End Get
    End Property

    ''' <summary>
    ''' Bake all Hatch Line stored by this parameter.
    ''' </summary>
    ''' <param name="doc">Document to bake into.</param>
    ''' <param name="obj_ids">Roster of object Ids to append to.</param>
    Public Overloads Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Baking and appending the new object ids to obj_ids are done by the base.
      MyBase.BakeGeometry(doc, obj_ids)
    End Sub
    ''' <summary>
    ''' Bake all Hatch Line stored by this parameter.
    ''' </summary>
    ''' <param name="doc">Document to bake into.</param>
    ''' <param name="att">
    ''' Attributes that should be assigned to all baked geometry.
    ''' </param>
    ''' <param name="obj_ids">Roster of object Ids to append to.</param>
    Public Overloads Sub BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Same as above, with the given attributes passed through for every baked item.
      MyBase.BakeGeometry(doc, att, obj_ids)
    End Sub

#End Region

  End Class

  ''' <summary>
  ''' Persistent parameter for GH_ModelHatchLine whose cast, prompt and menu hooks return Nothing or
  ''' do nothing.
  ''' </summary>
  Public Class Param_ModelHatchLine
    Inherits GH_PersistentParam(Of GH_ModelHatchLine)

#Region "GH_Param Methods"

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property ComponentGuid As Guid = New Guid("7BC7055D-17B2-4B3B-A874-41F3F84D3CAE")

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property Exposure As GH_Exposure = GH_Exposure.primary

    ''' <inheritdoc/>
    Protected Overrides ReadOnly Property Icon As Bitmap = Nothing

    Protected Overrides Function PreferredCast(data As Object) As GH_ModelHatchLine
      ' No preferred conversion is offered for any input.
      Return Nothing
    End Function

    ''' <inheritdoc/>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    ''' <inheritdoc/>
    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub

    ''' <summary>
    ''' The three empty menu overrides replace the base ones, so none of the base set-one, set-many
    ''' or manage items are added.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelHatchLine) As GH_GetterResult
      ' Nothing here is the default value of the GH_GetterResult enum; the ByRef value is left
      ' untouched.
      Return Nothing
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelHatchLine)) As GH_GetterResult
      Return Nothing
    End Function
#End Region

  End Class


  ''' <summary>
  ''' Model content parameter for GH_ModelHatchPattern, following the same pattern of hooks that
  ''' return Nothing or stay empty.
  ''' </summary>
  Public Class Param_ModelHatchPattern
    Inherits GH_ModelContentParam(Of GH_ModelHatchPattern)

#Region "GH_Param Methods"

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property ComponentGuid As Guid = New Guid("494F4C64-00CD-435A-89A7-2FD2DE620C28")

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property Exposure As GH_Exposure = GH_Exposure.quarternary

    ''' <inheritdoc/>
    Protected Overrides ReadOnly Property Icon As Bitmap = Nothing

    ''' <inheritdoc/>
    Protected Overrides Function PreferredCast(data As Object) As GH_ModelHatchPattern
      ' Returns no preferred conversion for any input.
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelHatchPattern) As GH_GetterResult
      ' Both prompts return the enum default and leave the ByRef argument unchanged.
      Return Nothing
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelHatchPattern)) As GH_GetterResult
      Return Nothing
    End Function
    ''' <inheritdoc/>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    ''' <inheritdoc/>
    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub

    ''' <summary>
    ''' Left empty, so the collection-management item of the base menu is not added.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub

#End Region

  End Class
  ''' <summary>
  ''' Model content parameter for GH_ModelLinetype with the same inert cast, prompt and menu hooks
  ''' as its neighbours.
  ''' </summary>
  Public Class Param_ModelLinetype
    Inherits GH_ModelContentParam(Of GH_ModelLinetype)


#Region "GH_Param Methods"

    ''' <summary>
    ''' ComponentGuid identifies this parameter type in saved documents; changing it separates the
    ''' class from files that already use it.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid = New Guid("4FC2C66B-2860-444E-8F48-5196985E2883")

    Public Overrides ReadOnly Property Exposure As GH_Exposure = GH_Exposure.quarternary

    Protected Overrides ReadOnly Property Icon As Bitmap = Nothing

    Protected Overrides Function PreferredCast(data As Object) As GH_ModelLinetype
      ' No preferred conversion is offered.
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelLinetype) As GH_GetterResult
      Return Nothing
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelLinetype)) As GH_GetterResult
      Return Nothing
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub

#End Region

  End Class

  ''' <summary>
  ''' Persistent parameter for GH_ModelLineWeight; unlike the other model parameters here, it also
  ''' tells the base how to create a blank item.
  ''' </summary>
  Public Class Param_ModelLineWeight
    Inherits GH_PersistentParam(Of GH_ModelLineWeight)


#Region "GH_Param Methods"

    Public Overrides ReadOnly Property ComponentGuid As Guid = New Guid("3face79e-7f94-4fb6-8527-e5775f24f8ec")

    Public Overrides ReadOnly Property Exposure As GH_Exposure = GH_Exposure.quarternary

    Protected Overrides ReadOnly Property Icon As Bitmap = Nothing

    Protected Overrides Function PreferredCast(data As Object) As GH_ModelLineWeight
      Return Nothing
    End Function

    Protected Overrides Function InstantiateT() As GH_ModelLineWeight
      ' Supplies a fresh GH_ModelLineWeight whenever the base needs a new instance.
      Return New GH_ModelLineWeight()
    End Function
    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelLineWeight) As GH_GetterResult
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelLineWeight)) As GH_GetterResult
      Return Nothing
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    ''' <summary>
    ''' With no body, the function returns False, the Boolean default.
    ''' </summary>
    Protected Overrides Function Prompt_ManageCollection(values As Kernel.Data.GH_Structure(Of GH_ModelLineWeight)) As Boolean
    End Function

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub

#End Region

  End Class
End Namespace
