' Declares a Grasshopper parameter that takes a whole data tree and rewrites its branch paths once
' data has been collected. Its attributes class draws it as a small blue capsule with a simplify
' tag, with an input grip and an output grip. When the tree has exactly one branch, all zero
' indices are removed from that branch's path. When it has several branches, the tree's built-in
' overlap-collapsing simplification runs instead. The parameter creates its attributes in
' CreateAttributes, and those attributes only handle layout and drawing.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Special
    Public Class GH_SuireStyleNodeAttributes
        Inherits GH_Attributes(Of GH_SuireSimplifyNode)

        ''' <summary>
        ''' A single tag instance is shared by every node, so Render must set Stage before each draw
        ''' to place the tag on the node being painted.
        ''' </summary>
        Private Shared ReadOnly _modifier As New GH_StateTag_Simplify()

        Public Sub New(ByVal owner As GH_SuireSimplifyNode)
            MyBase.New(owner)

        End Sub

        Protected Overrides Sub Layout()

            ' Snapping the pivot to whole pixels keeps the fixed 32 by 17 capsule from being drawn
            ' blurred on fractional coordinates.
            Pivot = GH_Convert.ToPoint(Pivot)
            Bounds = New RectangleF(Pivot, New SizeF(32F, 17F))
        End Sub
        Public Overrides ReadOnly Property HasInputGrip As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property HasOutputGrip As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property AllowMessageBalloon As Boolean
            Get
                Return False
            End Get
        End Property

        Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
            Select Case channel
                Case GH_CanvasChannel.Wires
                    ' Wires come from the owner's sources and end at this node's input grip.
                    Call RenderIncomingWires(canvas.Painter, Owner.Sources, GH_ParamWireDisplay.[default])
                    Exit Select
                Case GH_CanvasChannel.Objects
                    Dim capsule As GH_Capsule = GH_Capsule.CreateCapsule(Me.Bounds, GH_Palette.Blue)
                    capsule.AddInputGrip(InputGrip)
                    capsule.AddOutputGrip(OutputGrip)

                    ' The capsule is built anew on each paint and disposed straight after
                    ' rendering, so no graphics resources are held between frames.
                    capsule.Render(graphics, Selected, Owner.Locked, False)
                    capsule.Dispose()

                    ' The tag centre is the capsule centre, 16 across and 9 down. A pivot at (100,
                    ' 50) gives a centre of (116, 59) and a 16 by 16 tag from (108, 51) to (124,
                    ' 67).
                    Dim x As Int32 = Convert.ToInt32(Pivot.X + 16)
                    Dim y As Int32 = Convert.ToInt32(Pivot.Y + 9)
                    Dim tagTarget As Rectangle = Rectangle.FromLTRB(x - 8, y - 8, x + 8, y + 8)
                    _modifier.Stage = tagTarget
                    _modifier.Render(graphics)
                    Exit Select
            End Select
        End Sub

    End Class

    ''' <summary>
    ''' Parameter that simplifies the paths of a data tree.
    ''' </summary>
    Public Class GH_SuireSimplifyNode
        Inherits GH_Param(Of IGH_Goo)

#Region "Constructor"

        ''' <summary>
        ''' This fixed identifier is returned by ComponentGuid and must stay the same for saved
        ''' documents to find this type.
        ''' </summary>
        Private _ComponentGuid As Guid = New Guid("{5D4E1EEB-482E-42A7-AA2F-E5DEB8A1018E}")

        ''' <summary>
        ''' Initializes a new instance of the GH_SuireSimplifyNode class.
        ''' </summary>
        Public Sub New()
            ' Tree access delivers the whole tree at once, so the collection step can see every
            ' branch path together.
            MyBase.New("Suirify", "Suirify", "Suire-style simplification of data trees.", "Params", "Util", GH_ParamAccess.tree)
        End Sub

#End Region

        ''' <summary>
        ''' Creates the custom attributes for the parameter.
        ''' </summary>
        Public Overrides Sub CreateAttributes()
            m_attributes = New GH_SuireStyleNodeAttributes(Me)
        End Sub

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return _ComponentGuid
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.dropdown Or GH_Exposure.secondary
            End Get
        End Property

        Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
            Get
                ' The capsule gets a 1 pixel margin inside the 24 by 24 icon, and the tag is inset
                ' to a 16 by 16 square.
                Dim rec0 = New Rectangle(1, 1, 22, 22)
                Dim rec1 = New Rectangle(4, 4, 16, 16)

                Dim iTabIcon As Bitmap = New Bitmap(24, 24)
                Dim g As Graphics = Graphics.FromImage(iTabIcon)
                g.Clear(Color.Transparent)
                g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality

                Dim capsule As GH_Capsule = GH_Capsule.CreateCapsule(rec0, GH_Palette.Blue)
                capsule.Render(g, False, False, False)
                capsule.Dispose()

                Dim dImageTag = New GH_StateTag_Simplify()
                dImageTag.Stage = rec1
                dImageTag.Render(g)
                g.Dispose()

                Return iTabIcon
            End Get
        End Property

        Protected Overrides Function InstantiateT() As IGH_Goo
            Return New GH_ObjectWrapper()
        End Function

        Protected Overrides Sub OnVolatileDataCollected()

            ' An empty tree, or one without paths, is left unchanged.
            If VolatileData.IsEmpty OrElse VolatileData.PathCount = 0 Then Return

            ' We already know there is at least one branch
            If VolatileData.PathCount = 1 Then
                Dim path As GH_Path = VolatileData(0)

                Dim indices As New List(Of Integer)()
                ' Only non-zero indices are kept, so {0;3;0;2} becomes {3;2}. A path of only
                ' zeros, such as {0;0}, is left empty here and becomes {0} below.
                For Each index As Integer In path.Indices
                    If Not index = 0 Then
                        indices.Add(index)
                    End If
                Next

                If indices.Count = 0 Then
                    indices.Add(0)
                End If

                Dim clean_path As New GH_Path(indices.ToArray())

                ' The path is replaced only when removing zeros actually changed it.
                If clean_path <> path Then
                    VolatileData.ReplacePath(path, clean_path)
                    Return
                End If
            Else
                ' With more than one branch, removing zeros from each path could merge branches,
                ' so the tree's own simplification collapses the overlapping parts instead.
                VolatileData.Simplify(GH_SimplificationMode.CollapseAllOverlaps)
            End If
        End Sub

        Public Overrides Function AppendMenuItems(ByVal menu As ToolStripDropDown) As Boolean
            Return False
        End Function

    End Class

End Namespace
