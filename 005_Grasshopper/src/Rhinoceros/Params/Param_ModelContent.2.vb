' Defines a hidden parameter for generic model content that gains values only by conversion. The
' shared ModelCast turns attributes, wrapped attributes, Guids and geometry into referenced model
' data, and PreferredCast uses it directly. Every prompt and menu entry is disabled.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports Rhino
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Params

  Public Class Param_ModelContent
    Inherits GH_ModelContentParam(Of IGH_ReferencedData)

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{39304976-7D5B-4DBC-B913-147BC3340E32}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelComponent_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Content", "Content", "Contains a collection of model content elements", "Rhino", "Content"))
    End Sub

    Protected Overrides Function PreferredCast(ByVal data As Object) As IGH_ReferencedData
      Return ModelCast(data)
    End Function

    ''' <summary>
    ''' Tried in order: a GH_ModelContent.Attributes instance, the same held in a GH_ObjectWrapper,
    ''' a GH_Guid looked up in the active document, then geometric goo. Referenced geometry becomes
    ''' a GH_ModelObject built from its ReferenceID, is loaded at once, and is returned without
    ''' going through attributes. Unreferenced geometry is wrapped in new model object attributes.
    ''' Any attributes found are converted with ToGoo, and null or unmatched input gives Nothing.
    ''' </summary>
    Friend Shared Function ModelCast(ByVal data As Object) As IGH_ReferencedData
      If data Is Nothing Then Return Nothing
      Dim attr As GH_ModelContent.Attributes = TryCast(data, GH_ModelContent.Attributes)
      Dim wrap As Types.GH_ObjectWrapper = TryCast(data, Types.GH_ObjectWrapper)
      ' When data is a wrapper, attr is taken only from the wrapper's Value.
      If wrap IsNot Nothing Then attr = TryCast(wrap.Value, GH_ModelContent.Attributes)
      If attr Is Nothing Then
        Dim t As Type = data.GetType()
        If GetType(Types.GH_Guid).IsAssignableFrom(t) Then
          attr = GH_ModelContent.Attributes.FromId(Instances.ActiveRhinoDoc, DirectCast(data, Types.GH_Guid).Value)
        ElseIf GetType(Types.IGH_GeometricGoo).IsAssignableFrom(t) Then
          Dim geo As Types.IGH_GeometricGoo = DirectCast(data, Types.IGH_GeometricGoo)
          If geo.IsReferencedGeometry Then
            Dim obj As New Rhinoceros.Model.GH_ModelObject(geo.ReferenceID)
            DirectCast(obj, Types.IGH_ReferencedData).LoadReferencedData()
            Return obj
          Else
            attr = New Rhinoceros.Model.GH_ModelObject.Attributes() With {.Geometry = geo}
          End If
        End If
      End If
      If attr IsNot Nothing Then
        Return DirectCast(attr.ToGoo(), Types.IGH_ReferencedData)
      End If
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As IGH_ReferencedData) As GH_GetterResult
      ' No prompting: both prompts cancel, and the three menu overrides below are empty, which
      ' hides those entries.
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of IGH_ReferencedData)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
    End Sub
    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
    End Sub
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub
  End Class

End Namespace
