' Defines a persistent geometry parameter that holds text dots, which it gets from data conversion
' or from interactive Rhino getters. It draws them in the viewport and can bake them into a Rhino
' document. Preview is on by default, and the wire pass is the only one that draws anything.
' Baking walks the stored data and collects the id of each object that bakes successfully.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Imports GH_IO.Serialization

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Getters
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Collections
Imports Rhino.Display

Namespace Grasshopper.Rhinoceros.Drafting.Params

    Public Class Param_TextDot
        Inherits GH_PersistentGeometryParam(Of GH_TextDot)
        Implements IGH_PreviewObject
        Implements IGH_BakeAwareObject

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Annotation Dot", "Annotation Dot", "Contains a collection of annotation dots", "Params", "Geometry"))
            ' Preview starts visible; the backing field is declared further down with the preview
            ' members.
            _hidden = False
        End Sub

        Protected Overrides Function InstantiateT() As GH_TextDot
            Return New GH_TextDot
        End Function

        ''' <summary>
        ''' A GH_TextDot input gives a new GH_TextDot built from it, a raw Rhino TextDot is wrapped
        ''' in a new GH_TextDot, and any other input gives Nothing.
        ''' </summary>
        Protected Overrides Function PreferredCast(data As Object) As GH_TextDot
            If TypeOf data Is GH_TextDot Then
                Return New GH_TextDot(CType(data, GH_TextDot))
            ElseIf TypeOf data Is TextDot Then
                Return New GH_TextDot(CType(data, TextDot))
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' The getter returning Nothing, as when the user leaves without picking, is reported as
        ''' cancel.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As GH_TextDot) As GH_GetterResult
            value = GH_TextDotGetter.GetTextDot()
            If value Is Nothing Then
                Return GH_GetterResult.cancel
            Else
                Return GH_GetterResult.success
            End If
        End Function

        ''' <summary>
        ''' Both a Nothing result and an empty list count as cancel.
        ''' </summary>
        Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_TextDot)) As GH_GetterResult
            values = GH_TextDotGetter.GetTextDots()
            If values Is Nothing OrElse values.Count = 0 Then
                Return GH_GetterResult.cancel
            Else
                Return GH_GetterResult.success
            End If
        End Function

        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("2773c606-0a71-46d2-9921-e63e22e09e3b")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.quarternary Or GH_Exposure.dropdown
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_TextDot_24x24
            End Get
        End Property

        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim h = New Grasshopper.GUI.HTML.GH_HtmlFormatter(Me)
            h.Title = "Text Dot parameter"
            h.Description = "Represents a collection of Text Dots."
            h.ContactURI = "https://discourse.example/"
            Return h.HtmlFormat()
        End Function

        ''' <summary>
        ''' Reading defers wholly to the base class.
        ''' </summary>
        Public Overrides Function Read(reader As GH_IReader) As Boolean
            Return MyBase.Read(reader)
        End Function

#Region "IGH_PreviewObject Members"

        Dim _hidden As Boolean
        Public Property Hidden As Boolean Implements Grasshopper.Kernel.IGH_PreviewObject.Hidden
            Get
                Return _hidden
            End Get
            Set(value As Boolean)
                _hidden = value
            End Set
        End Property

        Public ReadOnly Property IsPreviewCapable As Boolean Implements Grasshopper.Kernel.IGH_PreviewObject.IsPreviewCapable
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The clipping box comes from the base class preview routine.
        ''' </summary>
        Public ReadOnly Property ClippingBox As BoundingBox Implements Grasshopper.Kernel.IGH_PreviewObject.ClippingBox
            Get
                Return Me.Preview_ComputeClippingBox
            End Get
        End Property

        ''' <summary>
        ''' Dots are drawn only in the wire pass below, so this mesh pass stays empty.
        ''' </summary>
        Public Sub DrawViewportMeshes(args As Grasshopper.Kernel.IGH_PreviewArgs) Implements Grasshopper.Kernel.IGH_PreviewObject.DrawViewportMeshes
        End Sub

        Public Sub DrawViewportWires(args As Grasshopper.Kernel.IGH_PreviewArgs) Implements Grasshopper.Kernel.IGH_PreviewObject.DrawViewportWires
            ' Wireframe and shaded modes both draw wires only; any other preview mode draws
            ' nothing.
            Select Case args.Document.PreviewMode
                Case GH_PreviewMode.Wireframe
                    Me.Preview_DrawWires(args)
                Case GH_PreviewMode.Shaded
                    Me.Preview_DrawWires(args)
            End Select
        End Sub

#End Region

#Region "IGH_BakeAwareObject Members"

        ''' <summary>
        ''' Baking is offered whenever the stored data holds any item.
        ''' </summary>
        Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
            Get
                Return Not m_data.IsEmpty
            End Get
        End Property

        ''' <summary>
        ''' This shorter overload bakes with Nothing as the attributes.
        ''' </summary>
        Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            BakeGeometry(doc, Nothing, obj_ids)
        End Sub

        ''' <summary>
        ''' Each non-null item bakes itself through IGH_BakeAwareData. An id is appended to obj_ids
        ''' only when that bake reports success, so an item that fails adds no entry. The caller
        ''' must supply the obj_ids list.
        ''' </summary>
        Public Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            If m_data IsNot Nothing Then
                For Each obj As Object In m_data

                    If obj Is Nothing Then Continue For

                    Dim id As Guid = Guid.Empty
                    If TryCast(obj, IGH_BakeAwareData).BakeGeometry(doc, att, id) Then
                        obj_ids.Add(id)
                    End If
                Next
            End If
        End Sub

#End Region

    End Class

End Namespace
