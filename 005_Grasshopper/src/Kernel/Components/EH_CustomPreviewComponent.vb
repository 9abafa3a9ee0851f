' Collects each solved geometry item, paired with an optional shader colour, into a list on the
' component. It then draws that list through a bucket that is handed to the preview conduit.
' SolveInstance appends one item per valid input, and ClearData drops the list. BakePreview
' replaces the bucket, and the bucket reads the owner's live list instead of a copy. In the
' bucket, BeginMeshing adds meshes for brep items so they can be drawn in the face channel. Draw
' sends wire and face passes to each item, and Grow widens the clipping box by a cached union of
' the item boxes.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports RMA.OpenNURBS
Imports RMA.Rhino
Imports Grasshopper.Display

Namespace Grasshopper.Kernel.Components
''' <summary>
''' A custom preview component
''' </summary>
Public Class EH_CustomPreviewComponent
    Inherits EH_Component


#Region " Component Core "
    ''' <summary>
    ''' The bucket most recently given to a conduit. BakePreview marks it expired and replaces it
    ''' with a new one.
    ''' </summary>
    Protected m_bucket As EH_CustomPreviewBucket
    Sub New()
        MyBase.New("Custom Preview", _
                   "Preview", _
                   "Allows for customized geometry previews", _
                   "Params", "Special")
    End Sub
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            ' A new Guid is built from the same literal on each call, so every call returns an
            ' equal identifier.
            Return New Guid("{537B0419-BBC2-4ff4-BF08-AFE526367B2C}")
        End Get
    End Property
    Public Overrides ReadOnly Property Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_PreviewOverride
        End Get
    End Property
    Protected Overrides Sub RegisterInputParams(ByVal pManager As EH_Component.EH_InputParamManager)
        pManager.Register_GeometryParam("Geometry", "G", "Geometry to preview", False)
        ' Index 0 is the geometry input registered just above. Its own preview is switched off, so
        ' the shapes are drawn only by this component's bucket, with the override shader.
        pManager(0).PreviewGeometry = False

        Dim _shader As New Param_OGLShader
        ' Persistent data gives input 1 a default YellowGreen shader. SolveInstance therefore
        ' receives a shader even when nothing is connected.
        _shader.AddPersistentData(New EH_OGLShader(System.Drawing.Color.YellowGreen))
        pManager.RegisterParam(_shader, "Shader", "S", "The preview shader override")
    End Sub
    ''' <summary>
    ''' No outputs are registered; the component only produces a preview.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As EH_Component.EH_OutputParamManager)
    End Sub
    Public Overrides Sub BakePreview(ByVal iConduit As EH_Conduit)
        ' Nothing is baked without a conduit, with preview off, or when input 0 carries no
        ' volatile data. In those cases the previous bucket is left untouched.
        If iConduit Is Nothing = True Then Return
        If PreviewGeometry = False Then Return
        If Me.Params.Input(0).VolatileDataCount = 0 Then Return
        ' The old bucket is flagged expired before the new one is created, so two buckets for this
        ' component are not both left live in the conduit.
        If m_bucket Is Nothing = False Then
            m_bucket.Expired = True
            m_bucket = Nothing
        End If
        m_bucket = New EH_CustomPreviewBucket(Me)
        iConduit.AddBucket(m_bucket)
    End Sub

#End Region

#Region " Item Class "

    ''' <summary>
    ''' One preview item. SolveInstance sets one geometry field. For brep items, BeginMeshing later
    ''' fills m_mesh as well, so those items carry both a brep and a mesh.
    ''' </summary>
    Public Class EH_CustomPreviewItem
        Public m_col As OnColor = Nothing
        Public m_mat As EH_OGLShader = Nothing
        Public m_point As IOn3dPoint = Nothing
        Public m_plane As IOnPlane = Nothing
        Public m_curve As IOnCurve = Nothing
        Public m_brep As IOnBrep = Nothing
        Public m_mesh As IOnMesh = Nothing
        ''' <summary>
        ''' Checks point, plane, curve, mesh and brep in that order; the first one set wins. A plane
        ''' gets a box of its origin ±2 on each axis, so an origin at (1,0,0) yields
        ''' (-1,-2,-2)-(3,2,2). It returns Nothing when no field is set, and Grow skips such items.
        ''' </summary>
        Public Function BoundingBox() As OnBoundingBox
            If m_point Is Nothing = False Then
                Return New OnBoundingBox(m_point, m_point)
            End If
            If m_plane Is Nothing = False Then
                Return New OnBoundingBox(New On3dPoint(m_plane.origin) - New On3dVector(2, 2, 2), New On3dPoint(m_plane.origin) + New On3dVector(2, 2, 2))
            End If
            If m_curve Is Nothing = False Then
                Return m_curve.BoundingBox
            End If
            If m_mesh Is Nothing = False Then
                Return m_mesh.BoundingBox
            End If
            If m_brep Is Nothing = False Then
                Return m_brep.BoundingBox
            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' A single shared save slot for all items. Each SaveState must be followed by its
        ''' RestoreState around one draw call, without nesting.
        ''' </summary>
        Private Shared mat_current As MDisplayPipelineMaterial
        Private Shared col_current As OnColor
        Private Shared Sub SaveState(ByVal Conduit As EH_Conduit)
            mat_current = Conduit.CurrentMaterial
            col_current = Conduit.CurrentWireColour
        End Sub
        ''' <summary>
        ''' Only values that were non-null when saved are applied again.
        ''' </summary>
        Private Shared Sub RestoreState(ByVal Conduit As EH_Conduit)
            If mat_current Is Nothing = False Then
                Conduit.SetupAttributes(mat_current)
            End If
            If col_current Is Nothing = False Then
                Conduit.SetupAttributes(col_current)
            End If
        End Sub
        ''' <summary>
        ''' Draws only the first set field among point, plane, curve and brep; meshes belong to the
        ''' face channel. With a colour override, the conduit's previous material and wire colour
        ''' are restored afterwards, so the next item starts from the defaults.
        ''' </summary>
        Public Sub DrawWireChannel(ByVal Conduit As EH_Conduit)
            If m_point Is Nothing = False Then
                If m_col Is Nothing = True Then
                    Conduit.DrawPoint(m_point)
                Else
                    SaveState(Conduit)
                    Conduit.SetupAttributes(m_col)
                    Conduit.DrawPoint(m_point)
                    RestoreState(Conduit)
                End If
                Exit Sub
            End If
            If m_plane Is Nothing = False Then
                If m_col Is Nothing = True Then
                    Conduit.DrawPlane(m_plane)
                Else
                    SaveState(Conduit)
                    Conduit.SetupAttributes(m_col)
                    Conduit.DrawPlane(m_plane)
                    RestoreState(Conduit)
                End If
                Exit Sub
            End If
            If m_curve Is Nothing = False Then
                If m_col Is Nothing = True Then
                    Conduit.DrawCurve(m_curve)
                Else
                    SaveState(Conduit)
                    Conduit.SetupAttributes(m_col)
                    Conduit.DrawCurve(m_curve)
                    RestoreState(Conduit)
                End If
                Exit Sub
            End If
            If m_brep Is Nothing = False Then
                If m_col Is Nothing = True Then
                    Conduit.DrawBRep(m_brep, 0)
                Else
                    SaveState(Conduit)
                    Conduit.SetupAttributes(m_col)
                    Conduit.DrawBRep(m_brep, 0)
                    RestoreState(Conduit)
                End If
                Exit Sub
            End If
        End Sub
        ''' <summary>
        ''' Only items with a mesh draw anything here. A brep that BeginMeshing skipped has no face
        ''' preview.
        ''' </summary>
        Public Sub DrawFaceChannel(ByVal Conduit As EH_Conduit)
            If m_mesh Is Nothing = False Then
                ' A mesh built from a brep is shown only in shaded mode. Meshes supplied directly,
                ' which have no brep, are drawn in every mode.
                If m_brep Is Nothing = False AndAlso Conduit.Mode <> EH_ConduitMode.shaded Then
                    Exit Sub
                End If
                ' Without a shader the mesh uses whatever material Draw set up. SolveInstance sets
                ' m_col only together with m_mat.
                If m_mat Is Nothing = True Then
                    Conduit.DrawMesh(m_mesh)
                Else
                    SaveState(Conduit)
                    If m_mat Is Nothing = False Then
                        ' The shader's reference data is refreshed before it is wrapped in a
                        ' pipeline material.
                        m_mat.RefreshReferenceData()
                        Dim _mat As New MDisplayPipelineMaterial(m_mat)
                        Conduit.SetupAttributes(_mat)
                    End If
                    ' The colour is applied after the material, so it is set last before the mesh
                    ' is drawn.
                    If m_col Is Nothing = False Then
                        Conduit.SetupAttributes(m_col)
                    End If
                    Conduit.DrawMesh(m_mesh)
                    RestoreState(Conduit)
                End If
                Exit Sub
            End If

        End Sub
    End Class

#End Region

#Region " Geometry Evaluator "
    ''' <summary>
    ''' Grows by one item per successful SolveInstance call and is reset to Nothing by ClearData.
    ''' The bucket reads it directly through its owner.
    ''' </summary>
    Public m_items As List(Of EH_CustomPreviewItem)

    Protected Overrides Sub SolveInstance(ByVal Si As IEH_DataAccess)
        If m_items Is Nothing = True Then
            m_items = New List(Of EH_CustomPreviewItem)
        End If
        Dim _geo As IEH_GeometricGoo = Nothing
        Dim _shader_override As EH_OGLShader = Nothing
        ' When there is no geometry at index 0, no item is added for this iteration.
        If (Si.GetData(Of IEH_GeometricGoo)(0, _geo) = False) Then Exit Sub
        ' The result is ignored: if no shader is retrieved, _shader_override stays Nothing and the
        ' item gets no override.
        Si.GetData(Of EH_OGLShader)(1, _shader_override)

        If _geo.IsValid = False Then Exit Sub

        Dim _item As New EH_CustomPreviewItem
        If _shader_override Is Nothing = False Then
            _item.m_mat = _shader_override
            ' The shader's diffuse colour also becomes the wire colour for points, planes, curves
            ' and breps.
            _item.m_col = _shader_override.m_diffuse
        End If
        ' Points, planes and meshes are taken directly. Any other goo is tried as a curve
        ' conversion, then a brep conversion, then a direct curve cast, then a direct brep cast.
        ' The first success decides the item's field.
        If TypeOf _geo Is EH_Point Then
            _item.m_point = CType(_geo, EH_Point).Point
        ElseIf TypeOf _geo Is EH_Plane Then
            _item.m_plane = CType(_geo, EH_Plane)
        ElseIf TypeOf _geo Is EH_Mesh Then
            _item.m_mesh = CType(_geo, EH_Mesh).Mesh
        Else
            Dim _curve As IOnCurve = EH_Convert.ToOnCurve(_geo, EH_Conversion.Both)
            If _curve Is Nothing = False Then
                _item.m_curve = _curve
            Else
                Dim _brep As IOnBrep = EH_Convert.ToOnBrep(_geo, EH_Conversion.Both)
                If _brep Is Nothing = False Then
                    _item.m_brep = _brep
                Else
                    Dim _ocurve As OnCurve = Nothing
                    If _geo.CastTo(Of OnCurve)(_ocurve) = True Then
                        _item.m_curve = _ocurve
                    Else
                        Dim _obrep As OnBrep = Nothing
                        If _geo.CastTo(Of OnBrep)(_obrep) = True Then
                            _item.m_brep = _obrep
                        End If
                    End If
                End If
            End If
        End If

        ' The item is added even if every conversion failed. Such an item draws nothing, and its
        ' BoundingBox is Nothing.
        m_items.Add(_item)
    End Sub
#End Region


    Public Overrides Sub ClearData()
        MyBase.ClearData()
        ' The list is dropped so the next solution starts empty. Until then, the bucket's Draw and
        ' Grow return early.
        m_items = Nothing
    End Sub

    Public Class EH_CustomPreviewBucket
        Inherits EH_BasicBucket
        Implements IEH_BucketMesher

        ''' <summary>
        ''' Starts as null, becomes inprogress while BeginMeshing runs, and is set to completed on
        ''' every exit path, including the early ones.
        ''' </summary>
        Protected m_meshing_state As EH_BucketMesherState = EH_BucketMesherState.null
        ''' <summary>
        ''' Computed on the first Grow that finds items, then reused. A fresh bucket from
        ''' BakePreview starts without a cache.
        ''' </summary>
        Protected m_clipbox As OnBoundingBox = Nothing


        Public Sub New(ByVal owner As EH_CustomPreviewComponent)
            MyBase.New(owner)
        End Sub


        Public ReadOnly Property MeshingState() As EH_BucketMesherState Implements IEH_BucketMesher.MeshingState
            Get
                Return m_meshing_state
            End Get
        End Property

        Public Sub BeginMeshing(ByVal engine As EH_ThreadMesher) Implements IEH_BucketMesher.BeginMeshing
            m_meshing_state = EH_BucketMesherState.inprogress
            Dim _owner As EH_CustomPreviewComponent = m_owner
            If _owner.m_items Is Nothing = True Then
                m_meshing_state = EH_BucketMesherState.completed
                Exit Sub
            End If
            If _owner.m_items.Count = 0 Then
                m_meshing_state = EH_BucketMesherState.completed
                Exit Sub
            End If

            'Build override preview meshes where necessary
            For Each _item As EH_CustomPreviewComponent.EH_CustomPreviewItem In _owner.m_items
                ' Items without a brep, or whose mesh is already built, are skipped, so calling
                ' BeginMeshing again does no repeat work.
                If _item Is Nothing = True Then Continue For
                If _item.m_brep Is Nothing = True Then Continue For
                If _item.m_mesh Is Nothing = False Then Continue For

                ' Breps whose bounding diagonal exceeds 1,000,000 units are not meshed and get no
                ' face preview.
                If _item.m_brep.BoundingBox.Diagonal.Length > 1000000 Then Continue For

                Dim _meshes() As OnMesh = Nothing
                ' Uses the mesh settings shared on EH_ThreadMesher.
                _item.m_brep.CreateMesh(EH_ThreadMesher.MeshParams, _meshes)

                If _meshes Is Nothing = True Then Continue For
                Dim _mesh As New OnMesh
                ' The per-face meshes are appended into one mesh, so the face channel draws a
                ' single mesh per brep.
                For Each _m As OnMesh In _meshes
                    _mesh.Append(_m)
                Next
                _item.m_mesh = _mesh
            Next

            m_meshing_state = EH_BucketMesherState.completed
        End Sub
        Public Overrides Sub Draw(ByVal Conduit As EH_Conduit, ByVal Channel As EH_ConduitChannel)
            Dim _owner As EH_CustomPreviewComponent = m_owner
            If _owner.m_items Is Nothing = True Then
                Exit Sub
            End If
            If _owner.m_items.Count = 0 Then
                Exit Sub
            End If
            If Channel = EH_ConduitChannel.wires Then
                ' Defaults are set before looping, so items without overrides draw with the
                ' component's standard colour and material.
                Draw_SetupDefaultWireColour(Conduit)
                For Each _item As EH_CustomPreviewComponent.EH_CustomPreviewItem In _owner.m_items
                    _item.DrawWireChannel(Conduit)
                Next
            End If
            If Channel = EH_ConduitChannel.faces Then
                Draw_SetupDefaultWireColour(Conduit)
                Draw_SetupDefaultMaterial(Conduit)
                For Each _item As EH_CustomPreviewComponent.EH_CustomPreviewItem In _owner.m_items
                    _item.DrawFaceChannel(Conduit)
                Next
            End If
        End Sub
        Public Overrides Sub Grow(ByVal Conduit As IEH_ConduitClippingBox)
            If m_clipbox Is Nothing = True Then
                Dim _owner As EH_CustomPreviewComponent = m_owner
                If _owner.m_items Is Nothing = True Then
                    Exit Sub
                End If
                If _owner.m_items.Count = 0 Then
                    Exit Sub
                End If

                ' The current box is copied before Union so the conduit's own box is not changed
                ' in place. With no current box, the union starts from a point box at the origin:
                ' an item box (5,5,5)-(6,6,6) then gives (0,0,0)-(6,6,6).
                Dim _clip_box As OnBoundingBox = Conduit.CurrentBox
                If _clip_box Is Nothing = True Then
                    _clip_box = New OnBoundingBox(New On3dPoint(0, 0, 0), New On3dPoint(0, 0, 0))
                Else
                    _clip_box = New OnBoundingBox(_clip_box)
                End If

                For Each _item As EH_CustomPreviewComponent.EH_CustomPreviewItem In _owner.m_items
                    Dim _item_box As OnBoundingBox = _item.BoundingBox
                    If _item_box Is Nothing = False Then
                        _clip_box.Union(_item_box)
                    End If
                Next
                m_clipbox = _clip_box
            End If
            If m_clipbox Is Nothing = True Then Exit Sub
            ' The cached box is passed on every call, even after the items change, until
            ' BakePreview creates a new bucket.
            Conduit.GrowClippingBox(m_clipbox)
        End Sub

    End Class

End Class


End Namespace
