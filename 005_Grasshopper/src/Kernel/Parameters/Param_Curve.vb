Imports Grasshopper.Kernel
Imports System.Windows.Forms
Imports Grasshopper.GUI.Canvas
Imports GH_IO.Serialization
Imports RMA.Rhino
Imports RMA.OpenNURBS
Imports GH_Types = Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters

    Public Class Param_Curve
        Inherits Grasshopper.Kernel.GH_PersistentGeometryParam(Of Grasshopper.Kernel.Types.GH_Curve)

        ''' <summary>
        ''' When True, every collected curve is given the domain 0 to 1. Toggled from the menu and
        ''' saved under "UnitizeStream".
        ''' </summary>
        Protected m_UnitDomain As Boolean = False

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Curve", "Crv", "Represents a list of 3D Curves", "Params", "Geometry"), False)
        End Sub

        Protected Overrides Function InstantiateT() As GH_Types.GH_Curve
            Return New GH_Types.GH_Curve
        End Function

        Protected Overrides Function Prompt_Singular(ByRef value As GH_Types.GH_Curve) As IRhinoCommand.result
            Dim ids As List(Of GH_Types.GH_Curve) = Types.GH_Curve.GetCurve("Curve object to reference", False, False)
            If ids Is Nothing Then Return IRhinoCommand.result.cancel
            If ids.Count = 1 Then
                value = ids(0)
                Return IRhinoCommand.result.success
            End If

            Return IRhinoCommand.result.failure
        End Function

        Protected Overrides Function Prompt_Plural(ByVal value As System.Collections.Generic.List(Of GH_Types.GH_Curve)) As IRhinoCommand.result
            Dim ids As List(Of GH_Types.GH_Curve) = Types.GH_Curve.GetCurve("Curve objects to reference", False, True)
            If ids Is Nothing Then Return IRhinoCommand.result.cancel
            If ids.Count = 0 Then Return IRhinoCommand.result.cancel
            value.AddRange(ids)

            Return IRhinoCommand.result.success
        End Function

        Protected Overrides Function CreatePreviewBucket() As Grasshopper.Display.IGH_ConduitBucket
            Dim crvs As New List(Of OnCurve)

            For Each crv As GH_Types.GH_Curve In m_VolatileData
                If crv Is Nothing Then Continue For
                If crv.Curve Is Nothing Then Continue For
                crvs.Add(crv.Curve)
            Next

            Dim bucket As New Grasshopper.Display.GH_CurveBucket(Me, crvs)

            Return bucket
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

        Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_CurveParameter
            End Get
        End Property

        Public Overrides ReadOnly Property IsPreviewCapable() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Sub Menu_AppendDerivedItems(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
            MyBase.Menu_AppendDerivedItems(iMenu)

            ' Reparameterize is only offered on inputs; output parameters return here after the
            ' base items.
            If Kind = GH_ParamKind.output Then Return

            GH_DocumentObject.Menu_AppendSeparator(iMenu)
            GH_DocumentObject.Menu_AppendGenericMenuItem(iMenu, "Reparameterize", AddressOf Menu_ReparameterizeClicked, Nothing, Nothing, True, m_UnitDomain)
        End Sub

        Private Sub Menu_ReparameterizeClicked(ByVal sender As Object, ByVal e As System.EventArgs)
            ' The undo record is taken before the flag flips, so undoing restores the previous
            ' setting.
            RecordGenericObjectUndoEvent("Reparameterize")

            m_UnitDomain = Not m_UnitDomain
            ' Expiring the solution recollects the data, so OnVolatileDataCollected applies or
            ' drops the unit domain on the new data.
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

        ''' <summary>
        ''' Runs after the base class has collected the data; with the flag off, the curves are left
        ''' as they came.
        ''' </summary>
        Protected Overrides Sub OnVolatileDataCollected()
            MyBase.OnVolatileDataCollected()

            If Me.m_UnitDomain = False Then Return

            For Each branch As List(Of GH_Types.GH_Curve) In Me.m_VolatileData.Branches
                ' An indexed loop lets items be replaced in the branch while iterating over it.
                For i As Integer = 0 To branch.Count - 1
                    Dim crv As GH_Types.GH_Curve = branch(i)
                    If crv Is Nothing Then Continue For
                    ' Curves whose geometry cannot be loaded are left in place unchanged.
                    If crv.LoadGeometry() = False Then Continue For

                    ' Curves already at exactly 0 to 1 are kept as they are. A curve with domain 0
                    ' to 2π, for example, is rescaled so that its midpoint parameter π becomes
                    ' 0.5.
                    If crv.Curve.Domain().m_t(0) = 0 AndAlso crv.Curve.Domain().m_t(1) = 1 Then Continue For

                    ' The domain is set on the result of DuplicateCurve, never on crv itself, and
                    ' that result takes crv's place in the branch.
                    Dim crv2 As GH_Types.GH_Curve = crv.DuplicateCurve
                    crv2.Curve.SetDomain(0, 1)

                    branch(i) = crv2
                Next
            Next
        End Sub

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{D5967B9F-E8EE-436b-A8AD-29FDCECF32D5}")
            End Get
        End Property

        ''' <summary>
        ''' Base data is written first, and the flag key must match the one read back in Read. The
        ''' return value comes from the base write only.
        ''' </summary>
        Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
            Dim rc As Boolean = MyBase.Write(writer)

            ' Save custom instance data
            writer.SetBoolean("UnitizeStream", m_UnitDomain)

            Return rc
        End Function
        ''' <summary>
        ''' The flag is read after the base data, under the same key used in Write.
        ''' </summary>
        Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
            Dim rc As Boolean = MyBase.Read(reader)

            ' Read custom instance data
            m_UnitDomain = reader.GetBoolean("UnitizeStream")

            Return rc
        End Function
    End Class

End Namespace
