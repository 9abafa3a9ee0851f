' Holds curves that arrive from upstream or are referenced through the curve getters, and can
' force every collected curve onto the unit domain. The m_UnitDomain flag is toggled from the
' context menu, shown as a state tag, and saved and loaded with the parameter.
' OnVolatileDataCollected applies the flag by replacing each curve whose domain is not 0 to 1 with
' a reparameterized duplicate. The class also implements preview and bake itself: drawing and
' clipping are delegated to base helpers, and its data is baked through GH_BakeUtility.
Imports Grasshopper.Kernel
Imports System.Windows.Forms
Imports Grasshopper.GUI.Canvas
Imports GH_IO.Serialization
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports GH_Types = Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters

    Public Class Param_Curve
        Inherits Grasshopper.Kernel.GH_PersistentGeometryParam(Of Grasshopper.Kernel.Types.GH_Curve)
        Implements IGH_PreviewObject
        Implements IGH_BakeAwareObject

        ''' <summary>
        ''' Backing field for Reparameterize; it is False by default, so curves keep their own
        ''' domains until the option is switched on.
        ''' </summary>
        Protected m_UnitDomain As Boolean = False
        ''' <summary>
        ''' Whether every collected curve is given the domain 0 to 1 (the menu's Reparameterize).
        ''' </summary>
        Public Property Reparameterize As Boolean
            Get
                Return m_UnitDomain
            End Get
            Set(value As Boolean)
                m_UnitDomain = value
            End Set
        End Property

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Curve", "Crv", "Represents a list of 3D Curves", "Params", "Geometry"))
        End Sub

        Protected Overrides Function InstantiateT() As GH_Types.GH_Curve
            Return New GH_Types.GH_Curve
        End Function

        Protected Overrides Function Prompt_Singular(ByRef value As GH_Types.GH_Curve) As GH_GetterResult
            ' A Nothing result from the getter is treated as cancel.
            value = Getters.GH_CurveGetter.GetCurve()
            If value Is Nothing Then Return GH_GetterResult.cancel
            Return GH_GetterResult.success
        End Function

        Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Types.GH_Curve)) As GH_GetterResult
            ' The getter's list replaces values rather than being appended to it; a Nothing or
            ' empty list is reported as cancel.
            values = Getters.GH_CurveGetter.GetCurves()
            If values Is Nothing Then Return GH_GetterResult.cancel
            If values.Count = 0 Then Return GH_GetterResult.cancel
            Return GH_GetterResult.success
        End Function

        Public Overrides ReadOnly Property TypeName() As String
            Get
                Return "Curve"
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure() As Kernel.GH_Exposure
            Get
                Return GH_Exposure.secondary
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Curve_24x24
            End Get
        End Property

        Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
            Get
                Return True
            End Get
        End Property

        Public Overrides Sub AppendAdditionalMenuItems(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
            MyBase.AppendAdditionalMenuItems(iMenu)

            ' Output parameters get no Reparameterize item; the last argument shows the item as
            ' checked while the option is on.
            If Kind = GH_ParamKind.output Then Return

            GH_DocumentObject.Menu_AppendSeparator(iMenu)
            GH_DocumentObject.Menu_AppendItem(iMenu, "Reparameterize", AddressOf Menu_ReparameterizeClicked, My.Resources.Res_ContextMenu.Modifier_Normalise_16x16, True, m_UnitDomain)
        End Sub

        Public Overrides ReadOnly Property StateTags As GH_StateTagList
            Get
                Dim tags As GH_StateTagList = MyBase.StateTags
                ' Starts from the base tags and adds the reparameterize tag only while the option
                ' is on.
                If m_UnitDomain Then tags.Add(New GH_StateTag_Reparameterize())
                Return tags
            End Get
        End Property

        Private Sub Menu_ReparameterizeClicked(ByVal sender As Object, ByVal e As System.EventArgs)
            ' The undo event is recorded before the flag flips, so undoing restores the previous
            ' setting.
            RecordUndoEvent("Reparameterize")

            m_UnitDomain = Not m_UnitDomain
            ' Expiring the solution makes the parameter recompute its data under the new setting.
            ExpireSolution(True)
        End Sub

        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim html As New GUI.HTML.GH_HtmlFormatter(Me)
            html.Title = "Curve parameter"
            html.Description = "Represents a list of Curve geometry. Curve geometry is the common denominator of all curve types in Grasshopper."
            html.ContactURI = "support@plugin.example"

            html.AddRemark("Curve data can either be inherited from other components inside the Grasshopper Network, or they can be referenced objects in the Rhino model. If you reference an existing curve or edge object, this Grasshopper Network becomes dependent to your current Rhino model.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            html.AddRemark("Curve geometry can have any intrinsic parameter domain, depending on what subtype of curve is represented and the method of creation that was used. However, by enabling the 'Reparameterize' option in Parameter menu, all local curves will be forced unit domains (0.0 ~ 1.0).", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            html.AddRemark("Curve geometry can instantiate itself from all other curve types such as Lines, Polylines, Circles and Arcs (incomplete list)", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)

            Return html.HtmlFormat
        End Function

        Protected Overrides Sub OnVolatileDataCollected()
            MyBase.OnVolatileDataCollected()

            ' With the option off, the collected data is left exactly as the base produced it.
            If Me.m_UnitDomain = False Then Return

            For Each branch As List(Of GH_Types.GH_Curve) In Me.m_data.Branches
                For i As Integer = 0 To branch.Count - 1
                    Dim crv As GH_Types.GH_Curve = branch(i)
                    ' Null entries and curves whose geometry cannot be loaded stay in their slots
                    ' unchanged.
                    If crv Is Nothing Then Continue For
                    If crv.LoadGeometry() = False Then Continue For

                    ' Curves already on 0 to 1 are kept as they are; only curves with other
                    ' domains are replaced.
                    If crv.Value.Domain.Min = 0 AndAlso crv.Value.Domain.Max = 1 Then Continue For

                    ' A duplicate is changed and stored back in the branch, so crv itself keeps
                    ' its domain. For a curve with domain 2.5 to 7, the slot ends up holding a
                    ' copy whose domain is 0 to 1.
                    Dim crv2 As GH_Types.GH_Curve = crv.DuplicateCurve
                    crv2.Value.Domain = New Interval(0, 1)

                    branch(i) = crv2
                Next
            Next
        End Sub

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{D5967B9F-E8EE-436b-A8AD-29FDCECF32D5}")
            End Get
        End Property

        Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
            ' The base data is written first and the flag is added under the key UnitizeStream;
            ' the returned result is the base's alone.
            Dim rc As Boolean = MyBase.Write(writer)

            ' Save custom instance data
            writer.SetBoolean("UnitizeStream", m_UnitDomain)

            Return rc
        End Function
        Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
            ' Read mirrors Write, restoring the flag from the same key after the base data has
            ' been read.
            Dim rc As Boolean = MyBase.Read(reader)

            ' Read custom instance data
            m_UnitDomain = reader.GetBoolean("UnitizeStream")

            Return rc
        End Function

#Region "preview and bake"
        ''' <summary>
        ''' Preview visibility flag exposed through Hidden; it is False by default, so the curves
        ''' are drawn.
        ''' </summary>
        Private m_hidden As Boolean = False
        Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
            Get
                Return m_hidden
            End Get
            Set(value As Boolean)
                m_hidden = value
            End Set
        End Property
        Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
            Get
                ' Computed by the base helper on every access rather than stored.
                Return Preview_ComputeClippingBox()
            End Get
        End Property
        ''' <summary>
        ''' Nothing is drawn in the mesh pass; curves are drawn only in DrawViewportWires.
        ''' </summary>
        Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
        End Sub
        Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
            Preview_DrawWires(args)
        End Sub

        Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
            Get
                ' Baking is offered only while the parameter holds data.
                Return Not m_data.IsEmpty
            End Get
        End Property
        Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            ' Without attributes, Nothing is passed on to the overload that takes attributes.
            BakeGeometry(doc, Nothing, obj_ids)
        End Sub
        Public Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            ' The utility is tied to the document that owns this parameter; it bakes all of m_data
            ' with the given attributes, and the ids it created are appended to the caller's list.
            Dim bake_utility As New GH_BakeUtility(OnPingDocument())
            bake_utility.BakeObjects(m_data, att, doc)
            obj_ids.AddRange(bake_utility.BakedIds)
        End Sub
#End Region
    End Class

End Namespace
