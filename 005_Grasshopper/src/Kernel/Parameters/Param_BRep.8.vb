' Defines a geometry parameter holding BRep goo that the user fills by referencing Rhino objects,
' and that can preview what it holds. Prompt_Singular and Prompt_Plural both call GH_Brep.GetBRep
' and turn the returned list into a command result. The singular prompt keeps only a single pick,
' and the plural one appends every pick to the caller's list. CreatePreviewBucket reads the
' collected volatile data and hands the usable BReps to a GH_BRepBucket for drawing. The remaining
' members return fixed metadata: exposure, icon, help text and a component id.
Imports Grasshopper.Kernel
Imports System.Collections.Generic
Imports System.Design
Imports RMA.Rhino
Imports RMA.OpenNURBS
Imports GH_Types = Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters

    Public Class Param_BRep
        Inherits Grasshopper.Kernel.GH_PersistentGeometryParam(Of Grasshopper.Kernel.Types.GH_Brep)

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("BRep", "BRep", "Represents a list of 3D Boundary Representations (polysurfaces)", "Params", "Geometry"), False)
        End Sub

        Protected Overrides Function InstantiateT() As GH_Types.GH_Brep
            Return New GH_Types.GH_Brep
        End Function

        Protected Overrides Function Prompt_Singular(ByRef value As GH_Types.GH_Brep) As IRhinoCommand.result
            ' A Nothing list maps to cancel; the plural prompt makes the same call with its last
            ' Boolean argument set to True.
            Dim ids As List(Of GH_Types.GH_Brep) = Types.GH_Brep.GetBRep("BRep object to reference", False, False)
            If ids Is Nothing Then Return IRhinoCommand.result.cancel
            ' Only exactly one picked object is accepted; an empty list or a list of two or more
            ' falls through to failure and leaves value unchanged.
            If ids.Count = 1 Then
                value = ids(0)
                Return IRhinoCommand.result.success
            End If

            Return IRhinoCommand.result.failure
        End Function

        Protected Overrides Function Prompt_Plural(ByVal value As System.Collections.Generic.List(Of GH_Types.GH_Brep)) As IRhinoCommand.result
            Dim ids As List(Of GH_Types.GH_Brep) = Types.GH_Brep.GetBRep("BRep objects to reference", False, True)
            If ids Is Nothing Then Return IRhinoCommand.result.cancel
            ' An empty selection is reported as cancel rather than failure, so the caller's list
            ' is touched only when at least one BRep came back.
            If ids.Count = 0 Then Return IRhinoCommand.result.cancel
            ' Picks are appended, so entries already in value are kept.
            value.AddRange(ids)

            Return IRhinoCommand.result.success
        End Function

        Public Overrides ReadOnly Property IsPreviewCapable() As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Function CreatePreviewBucket() As Grasshopper.Display.IGH_ConduitBucket
            Dim breps As New List(Of OnBrep)

            ' Null goo entries and goo without a BRep are skipped, so the bucket receives only
            ' drawable geometry, possibly an empty list.
            For Each brep As GH_Types.GH_Brep In m_VolatileData
                If brep Is Nothing Then Continue For
                If brep.BRep Is Nothing Then Continue For
                breps.Add(brep.BRep)
            Next

            ' A new bucket is built on every call, unlike the circle parameter, which caches its
            ' bucket.
            Dim bucket As New Grasshopper.Display.GH_BRepBucket(Me, breps)
            Return bucket
        End Function

        Public Overrides ReadOnly Property Exposure() As Kernel.GH_Exposure
            Get
                Return GH_Exposure.tertiary
            End Get
        End Property

        Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_BRepParameter
            End Get
        End Property

        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim html As New GUI.HTML.GH_HtmlFormatter(Me)
            html.Title = "BRep parameter"
            html.Description = "Represents a list of <a/ href=""http://en.wikipedia.org/wiki/Boundary_representation"" target=""_blank"">BRep geometry</a>. BRep stands for 'Boundary REPresentation' and all surfaces and polysurfaces in Rhino are BReps. If a BRep has only one face, it is considered a surface in Grasshopper."
            html.ContactURI = "support@plugin.example"

            html.AddRemark("BRep data can either be inherited from other components inside the Grasshopper Network, or they can be referenced objects in the Rhino model. If you reference an existing (Poly)Surface, this Grasshopper Network becomes dependent to your current Rhino model.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            html.AddRemark("BRep geometry can instantiate itself from other BReps, Surfaces, Spheres and Boxes.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)

            Return html.HtmlFormat
        End Function

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{919E146F-30AE-4aae-BE34-4D72F555E7DA}")
            End Get
        End Property
    End Class

End Namespace
