' Provides a persistent geometry parameter for leader annotations: leaders are picked in Rhino
' through GH_LeaderGetter, previewed as wires with the base drawing helpers, and baked item by
' item into a Rhino document. The bake pass walks the stored data, asks each leader to bake itself
' and collects the ids of those bakes that report success.
Imports System.Collections.Generic
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Rhino.DocObjects
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Annotations.Params

    Public Class Param_Leader
        Inherits GH_PersistentGeometryParam(Of GH_Leader)
        Implements IGH_PreviewObject, IGH_BakeAwareObject

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Leader", "Leader", "Contains a collection of leaders", "Params", "Geometry"))
        End Sub

        Protected Overrides Function InstantiateT() As GH_Leader
            Return New GH_Leader()
        End Function

        ''' <summary>
        ''' Accepts only GH_Leader; the result is a new GH_Leader around the incoming Value, not the
        ''' incoming wrapper, and anything else gives Nothing.
        ''' </summary>
        Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Leader
            Dim en As GH_Leader = TryCast(data, GH_Leader)
            If en IsNot Nothing Then
                Return New GH_Leader(DirectCast(en.Value, Rhino.Geometry.Leader))
            Else
                Return Nothing
            End If
        End Function

        Protected Overrides Function Prompt_Singular(ByRef value As GH_Leader) As GH_GetterResult
            value = Grasshopper.Getters.GH_LeaderGetter.GetLeader()
            ' Nothing from the getter means the pick was aborted.
            If value Is Nothing Then
                Return GH_GetterResult.cancel
            End If
            Return GH_GetterResult.success
        End Function

        Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Leader)) As GH_GetterResult
            values = Grasshopper.Getters.GH_LeaderGetter.GetLeaders
            ' Both a null result and an empty list cancel, so success guarantees at least one
            ' leader.
            If values Is Nothing OrElse values.Count = 0 Then
                Return GH_GetterResult.cancel
            End If
            Return GH_GetterResult.success
        End Function

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{445f328a-45b3-4c67-a784-dc354a8992cd}")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                ' Fourth toolbar section, inside a dropdown.
                Return GH_Exposure.quarternary Or GH_Exposure.dropdown
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Leader_24x24
            End Get
        End Property

        Protected Friend Overrides Function HtmlHelp_Source() As String

            Dim f As New GUI.HTML.GH_HtmlFormatter(Me) With {
                .Title = "Leader parameter",
                .Description = "Represents a collection of leaders.",
                .ContactURI = "https://forum.example/"
            }

            Return f.HtmlFormat()

        End Function

        Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
            ' Only forwards to the base; no extra state such as the hidden flag is read.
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
                ' Derived by the base from the current data each time it is read.
                Return Preview_ComputeClippingBox()
            End Get
        End Property

        Public Overloads Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
            ' Nothing to draw.
        End Sub

        Public Overloads Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires

            ' Wires are drawn in both wireframe and shaded modes; leaders get no mesh preview, and
            ' other modes draw nothing.
            Select Case args.Document.PreviewMode

                Case GH_PreviewMode.Wireframe

                    Preview_DrawWires(args)

                Case GH_PreviewMode.Shaded

                    Preview_DrawWires(args)

            End Select

        End Sub

        Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
            Get
                ' Reports baking as available whenever the data tree is not empty.
                Return Not m_data.IsEmpty
            End Get
        End Property

        Public Overloads Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            ' Passes Nothing for attributes; each leader's BakeGeometry handles that case.
            BakeGeometry(doc, Nothing, obj_ids)
        End Sub

        ''' <summary>
        ''' obj_ids must be a non-null list; items are visited in data-tree order and null entries
        ''' are skipped.
        ''' </summary>
        Public Overloads Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As ObjectAttributes, ByVal obj_ids As List(Of Guid))

            If m_data Is Nothing Then Return

            For Each d As Object In m_data

                If d Is Nothing Then
                    Continue For
                End If

                Dim bake As GH_Leader = d
                ' Starts at Guid.Empty for every item.
                Dim obj_guid As Guid = System.Guid.Empty

                If bake IsNot Nothing Then
                    ' The id is added only when the item's BakeGeometry returns True, so a failed
                    ' bake leaves obj_ids unchanged.
                    If bake.BakeGeometry(doc, att, obj_guid) Then
                        obj_ids.Add(obj_guid)
                    End If
                End If
            Next
        End Sub

#End Region
    End Class

End Namespace
