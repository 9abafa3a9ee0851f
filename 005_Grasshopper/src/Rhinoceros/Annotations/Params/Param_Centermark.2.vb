' Provides a persistent geometry parameter for centermark annotations that can be picked from
' Rhino, previewed as wires and baked back into a document. Picking goes through
' GH_CentermarkGetter, while the preview and clipping box come from base helpers working on the
' stored data. Baking walks the stored data tree, hands each item to its own BakeGeometry and
' collects the returned object ids.
Imports System.Collections.Generic
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Rhino.DocObjects
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Annotations.Params

    Public Class Param_Centermark
        Inherits GH_PersistentGeometryParam(Of GH_Centermark)
        Implements IGH_PreviewObject, IGH_BakeAwareObject

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Centermark", "Centermark", "Contains a collection of centermarks", "Params", "Geometry"))
        End Sub

        Protected Overrides Function InstantiateT() As GH_Centermark
            Return New GH_Centermark()
        End Function

        ''' <summary>
        ''' Only GH_Centermark input is accepted; a new GH_Centermark is built around its Value, so
        ''' the parameter holds its own wrapper rather than the incoming one, and any other type
        ''' returns Nothing.
        ''' </summary>
        Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Centermark
            Dim en As GH_Centermark = TryCast(data, GH_Centermark)
            If en IsNot Nothing Then
                Return New GH_Centermark(DirectCast(en.Value, Rhino.Geometry.Centermark))
            Else
                Return Nothing
            End If
        End Function

        Protected Overrides Function Prompt_Singular(ByRef value As GH_Centermark) As GH_GetterResult
            value = Grasshopper.Getters.GH_CentermarkGetter.GetCentermark()
            ' The getter returns Nothing when the pick is aborted, which is reported as a cancel.
            If value Is Nothing Then
                Return GH_GetterResult.cancel
            End If
            Return GH_GetterResult.success
        End Function

        Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Centermark)) As GH_GetterResult
            values = Grasshopper.Getters.GH_CentermarkGetter.GetCentermarks
            ' A null list and an empty selection both count as a cancel, so success always means
            ' at least one centermark.
            If values Is Nothing OrElse values.Count = 0 Then
                Return GH_GetterResult.cancel
            End If
            Return GH_GetterResult.success
        End Function

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{71dfdc22-9723-4c6a-a541-a7b25c66b1a2}")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                ' Flags combine: the fourth toolbar section, grouped in a dropdown.
                Return GH_Exposure.quarternary Or GH_Exposure.dropdown
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Centermark_24x24
            End Get
        End Property

        Protected Friend Overrides Function HtmlHelp_Source() As String

            Dim f As New GUI.HTML.GH_HtmlFormatter(Me) With {
                .Title = "Centermark parameter",
                .Description = "Represents a collection of centermarks.",
                .ContactURI = "https://forum.example/"
            }

            Return f.HtmlFormat()

        End Function

        Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
            ' Adds nothing to the base read, so the _hidden flag is not read here.
            Return MyBase.Read(reader)
        End Function

#Region "Other Inherited Properties"

        ''' <summary>
        ''' Preview visibility flag, false by default.
        ''' </summary>
        Private _hidden As Boolean = False

        Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
            Get
                Return _hidden
            End Get
            Set(ByVal Value As Boolean)
                _hidden = Value
            End Set
        End Property

        Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
            Get
                ' Computed by the base class from the stored geometry on each query.
                Return Preview_ComputeClippingBox()
            End Get
        End Property

        Public Overloads Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
            ' Nothing to draw.
        End Sub

        Public Overloads Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires

            ' Wireframe and shaded modes both draw wires only; any other preview mode draws
            ' nothing.
            Select Case args.Document.PreviewMode

                Case GH_PreviewMode.Wireframe

                    Preview_DrawWires(args)

                Case GH_PreviewMode.Shaded

                    Preview_DrawWires(args)

            End Select

        End Sub

        Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
            Get
                ' True as soon as the data tree holds any item.
                Return Not m_data.IsEmpty
            End Get
        End Property

        Public Overloads Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            ' Bakes with Nothing attributes, leaving the handling of attributes to each item's
            ' BakeGeometry.
            BakeGeometry(doc, Nothing, obj_ids)
        End Sub

        ''' <summary>
        ''' obj_ids must be non-null; one id is appended per non-null item, in data-tree order.
        ''' </summary>
        Public Overloads Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As ObjectAttributes, ByVal obj_ids As List(Of Guid))

            ' Returning here leaves obj_ids untouched.
            If m_data Is Nothing Then
                Return
            End If

            Dim bake_count As Integer = 0
            For Each d As Object In m_data
                If d Is Nothing Then
                    Continue For
                End If

                Dim bake As GH_Centermark = d
                ' Reset per item so each bake starts from Guid.Empty; whatever BakeGeometry leaves
                ' in it is appended.
                Dim obj_guid As Guid = System.Guid.Empty

                If bake IsNot Nothing Then
                    bake.BakeGeometry(doc, att, obj_guid)
                    obj_ids.Add(obj_guid)
                    bake_count += 1
                End If
            Next
        End Sub

#End Region
    End Class

End Namespace
