' Holds hatch geometry in a persistent parameter that users can fill by picking hatches in Rhino,
' previews them as wires and bakes them back into a Rhino document. PreferredCast and the two
' Prompt methods are the entry points for data. Preview and bake both read the parameter's data
' tree m_data. The Hidden property, whose backing field the constructor sets, controls whether
' preview is shown.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Special
Namespace Grasshopper.Rhinoceros.Drafting.Params
  Public Class Param_Hatch
    Inherits GH_PersistentGeometryParam(Of GH_Hatch)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject


    ' === Methods === 
    Protected Overrides Function InstantiateT() As GH_Hatch
      Return New GH_Hatch()
    End Function

    ''' <summary>
    ''' Only a raw Rhino.Geometry.Hatch is wrapped here; any other input returns Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_Hatch
      If TypeOf data Is Rhino.Geometry.Hatch Then
        Return New GH_Hatch(DirectCast(data, Rhino.Geometry.Hatch))
      End If
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Hatch) As GH_GetterResult
      ' The getter returning Nothing, for example when the user escapes, is reported as cancel.
      value = Getters.GH_HatchGetter.GetHatch()
      Return If(value IsNot Nothing, GH_GetterResult.success, GH_GetterResult.cancel)
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Hatch)) As GH_GetterResult
      values = Getters.GH_HatchGetter.GetHatches()
      ' A null list and an empty list both count as cancel, so success always carries at least one
      ' hatch.
      Return If(values IsNot Nothing AndAlso values.Count > 0, GH_GetterResult.success, GH_GetterResult.cancel)
    End Function

    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    ''' <summary>
    ''' Left empty because hatches are drawn only as wires in DrawViewportWires.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub

    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Wireframe and shaded modes both draw wires. Any other preview mode draws nothing.
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Wireframe
          Preview_DrawWires(args)
        Case GH_PreviewMode.Shaded
          Preview_DrawWires(args)
      End Select
    End Sub


    ' === Properties === 
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered only when the data tree holds something.
        Return Not m_data.IsEmpty
      End Get
    End Property

    ' === Methods === 
    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Passes Nothing for the attributes and leaves their handling to the three-argument
      ' overload.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If (Me.m_data IsNot Nothing) Then
        ' The bake utility receives a duplicate of the data tree rather than m_data itself.
        Dim dataTree As Grasshopper.Kernel.Data.GH_Structure(Of GH_Hatch) = m_data.Duplicate()
        Dim bakeUtility As New GH_BakeUtility(OnPingDocument())
        bakeUtility.BakeObjects(dataTree, att, doc)
        ' Baked ids are added after any ids already in the caller's list.
        obj_ids.AddRange(bakeUtility.BakedIds)
      End If
    End Sub


    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Hatch", "Hatch", "Contains a collection of hatches", "Params", "Geometry"))
      ' _hidden is the backing field of the auto-implemented Hidden property, so a new parameter
      ' starts with preview visible.
      _hidden = False
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' The parameter type is identified by this fixed Guid, which must stay the same between
        ' sessions.
        Return New Guid("{a4bfb03e-700d-4517-8c6b-1e88b466a781}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Flags are combined with Or, placing the parameter in the quarternary section of its
        ' panel as a dropdown entry.
        Return GH_Exposure.quarternary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Hatch_24x24
      End Get
    End Property

   Protected Friend Overrides Function HtmlHelp_Source() As String
       Dim fmt As GH_HtmlFormatter = New GH_HtmlFormatter(Me)
      fmt.Title = "Hatch parameter"
      fmt.Description = "Represents a collection of hatches."
      fmt.ContactURI = "https://forum.example/"
      Return fmt.HtmlFormat()
   End Function

    Public Overrides Function [Read](ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return MyBase.Read(reader)
  End Function

  ' === Properties === 
  Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden

End Class
End Namespace
