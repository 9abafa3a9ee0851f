' The strongly-typed resource module of My/Resources/Resources.resx.
Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("SurfaceComponents.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property Default_24x24_AreaMoments() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_AreaMoments", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Default_24x24_AreaProperties() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_AreaProperties", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Default_24x24_BRepEdges() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_BRepEdges", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Default_24x24_BRepExplode() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_BRepExplode", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Default_24x24_BRepWireframe() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_BRepWireframe", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Default_24x24_BoundingBox() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_BoundingBox", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Default_24x24_Box2Pt() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_Box2Pt", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Default_24x24_BoxInterval() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_BoxInterval", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Default_24x24_CapPlanarHoles() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_CapPlanarHoles", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Default_24x24_ConeAR() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_ConeAR", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Default_24x24_Cylinder() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_Cylinder", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Default_24x24_DecomposeBox() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_DecomposeBox", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Default_24x24_EvaluateBox() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_EvaluateBox", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Default_24x24_MeshComponents() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_MeshComponents", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Default_24x24_MeshFaceCorners() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_MeshFaceCorners", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Default_24x24_MeshSurfaceUV() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_MeshSurfaceUV", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Default_24x24_PlanarSrf() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_PlanarSrf", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Default_24x24_PlaneBox() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_PlaneBox", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Default_24x24_PlaneSurface() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_PlaneSurface", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Default_24x24_PlaneThroughBox() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_PlaneThroughBox", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Default_24x24_SimpleMesh() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_SimpleMesh", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Default_24x24_Sphere4Pt() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_Sphere4Pt", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Default_24x24_SphereCR() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_SphereCR", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Default_24x24_SrfCorners() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_SrfCorners", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Default_24x24_SubSurface() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_SubSurface", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Default_24x24_SurfacePoints() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_SurfacePoints", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Default_24x24_Sweep2() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_Sweep2", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Default_24x24_VolumeMoments() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_VolumeMoments", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Default_24x24_VolumeProperties() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Default_24x24_VolumeProperties", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MeshCurveIntersect_24x24() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("MeshCurveIntersect_24x24", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MeshSettingsCustom_24x24() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("MeshSettingsCustom_24x24", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

    End Module
End Namespace
