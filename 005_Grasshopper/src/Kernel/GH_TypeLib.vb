' Gives each .NET, System.Drawing, Grasshopper and RhinoCommon type listed here a Type field and a
' matching Guid field, and gives any other type an id on request. Every id comes from GetTypeId,
' which looks the Type up in m_typeIds. On a miss, MakeTypeId takes the type's own GUID, or, when
' that is empty, builds one from an MD5 hash of the assembly-qualified name. The module's fields
' initialise in declaration order the first time any member is touched. So m_typeIds has to be
' created before the first id field runs, and each t_ field has to come before the id field that
' reads it.
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Module members are shared. Reading any field or calling GetTypeId first runs every field
  ''' initializer below, top to bottom, including the GetType lookups of the Grasshopper and
  ''' RhinoCommon types.
  ''' </summary>
  Public Module GH_TypeLib

    ''' <summary>The ids GetTypeId has made, one per type; it runs for every converted value.</summary>
    Private ReadOnly m_typeIds As New Concurrent.ConcurrentDictionary(Of Type, Guid)

#Region "standard types"
    ''' <summary>
    ''' The id fields below read these Type fields, so each t_ field must stay above its id_ field.
    ''' Otherwise GetTypeId receives Nothing, which ConcurrentDictionary rejects as a key with
    ''' ArgumentNullException.
    ''' </summary>
    Public t_bool As Type        = GetType(System.Boolean)
    Public t_byte As Type        = GetType(System.Byte)
    Public t_int16 As Type       = GetType(System.Int16)
    Public t_int32 As Type       = GetType(System.Int32)
    Public t_int64 As Type       = GetType(System.Int64)
    Public t_uint16 As Type      = GetType(System.UInt16)
    Public t_uint32 As Type      = GetType(System.UInt32)
    Public t_uint64 As Type      = GetType(System.UInt64)
    Public t_time As Type        = GetType(System.DateTime)
    Public t_single As Type      = GetType(System.Single)
    Public t_double As Type      = GetType(System.Double)
    Public t_decimal As Type     = GetType(System.Decimal)
    Public t_guid As Type        = GetType(System.Guid)
    Public t_char As Type        = GetType(System.Char)
    Public t_string As Type      = GetType(System.String)
    Public t_color As Type       = GetType(System.Drawing.Color)
    Public t_size As Type        = GetType(System.Drawing.Size)
    Public t_sizef As Type       = GetType(System.Drawing.SizeF)
    Public t_point As Type       = GetType(System.Drawing.Point)
    Public t_pointf As Type      = GetType(System.Drawing.PointF)
    Public t_rectangle As Type   = GetType(System.Drawing.Rectangle)
    Public t_rectanglef As Type  = GetType(System.Drawing.RectangleF)
    Public t_object As Type      = GetType(System.Object)

    ''' <summary>
    ''' Each id is computed once, while the module initialises, and stored in its field. Assigning a
    ''' different Type to a t_ field afterwards leaves the matching id_ field as it was. These calls
    ''' are the first to fill m_typeIds, which is why that dictionary is declared above every
    ''' region.
    ''' </summary>
    Public id_bool As Guid       = GetTypeId(t_bool)
    Public id_byte As Guid       = GetTypeId(t_byte)
    Public id_int16 As Guid      = GetTypeId(t_int16)
    Public id_int32 As Guid      = GetTypeId(t_int32)
    Public id_int64 As Guid      = GetTypeId(t_int64)
    Public id_uint16 As Guid     = GetTypeId(t_uint16)
    Public id_uint32 As Guid     = GetTypeId(t_uint32)
    Public id_uint64 As Guid     = GetTypeId(t_uint64)
    Public id_time As Guid       = GetTypeId(t_time)
    Public id_single As Guid     = GetTypeId(t_single)
    Public id_double As Guid     = GetTypeId(t_double)
    Public id_decimal As Guid    = GetTypeId(t_decimal)
    Public id_guid As Guid       = GetTypeId(t_guid)
    Public id_char As Guid       = GetTypeId(t_char)
    Public id_string As Guid     = GetTypeId(t_string)
    Public id_color As Guid      = GetTypeId(t_color)
    Public id_size As Guid       = GetTypeId(t_size)
    Public id_sizef As Guid      = GetTypeId(t_sizef)
    Public id_point As Guid      = GetTypeId(t_point)
    Public id_pointf As Guid     = GetTypeId(t_pointf)
    Public id_rectangle As Guid  = GetTypeId(t_rectangle)
    Public id_rectanglef As Guid = GetTypeId(t_rectanglef)
    Public id_object As Guid     = GetTypeId(t_object)
#End Region

#Region "Grasshopper"
    ''' <summary>
    ''' t_gh_goo holds an interface type, and GetTypeId handles it like any class. MakeTypeId needs
    ''' only a Type with a GUID or an assembly-qualified name.
    ''' </summary>
    Public t_gh_goo As Type               = GetType(Grasshopper.Kernel.Types.IGH_Goo)
    Public t_gh_objwrapper As Type        = GetType(GH_ObjectWrapper)
    Public t_gh_bool As Type              = GetType(GH_Boolean)
    Public t_gh_int As Type               = GetType(GH_Integer)
    Public t_gh_number As Type            = GetType(GH_Number)
    Public t_gh_complex As Type           = GetType(Grasshopper.Kernel.Types.Complex)
    Public t_gh_complexnumber As Type     = GetType(GH_ComplexNumber)
    Public t_gh_guid As Type              = GetType(GH_Guid)
    Public t_gh_matrix As Type            = GetType(GH_Matrix)
    Public t_gh_transform As Type         = GetType(GH_Transform)
    Public t_gh_string As Type            = GetType(GH_String)
    Public t_gh_colour As Type            = GetType(GH_Colour)
    Public t_gh_time As Type              = GetType(GH_Time)
    Public t_gh_path As Type              = GetType(GH_Path)
    Public t_gh_structpath As Type        = GetType(GH_StructurePath)
    Public t_gh_material As Type          = GetType(GH_Material)
    Public t_gh_interval2D As Type        = GetType(GH_Interval2D)
    Public t_gh_uvinterval As Type        = GetType(UVInterval)
    Public t_gh_interval As Type          = GetType(GH_Interval)
    Public t_gh_vector As Type            = GetType(GH_Vector)
    Public t_gh_point As Type             = GetType(GH_Point)
    Public t_gh_plane As Type             = GetType(GH_Plane)
    Public t_gh_arc As Type               = GetType(GH_Arc)
    Public t_gh_line As Type              = GetType(GH_Line)
    Public t_gh_curve As Type             = GetType(GH_Curve)
    Public t_gh_circle As Type            = GetType(GH_Circle)
    Public t_gh_rectangle As Type         = GetType(GH_Rectangle)
    Public t_gh_box As Type               = GetType(GH_Box)
    Public t_gh_brep As Type              = GetType(GH_Brep)
    Public t_gh_subd As Type              = GetType(GH_SubD)
    Public t_gh_surface As Type           = GetType(GH_Surface)
    Public t_gh_extrusion As Type         = GetType(GH_Extrusion)
    Public t_gh_mesh As Type              = GetType(GH_Mesh)
    Public t_gh_meshface As Type          = GetType(GH_MeshFace)
    Public t_gh_pointcloud As Type        = GetType(GH_PointCloud)
#If MODEL_CONTENT Then
    ''' <summary>
    ''' These fields exist only when the MODEL_CONTENT compilation constant is defined. Any code
    ''' that reads them, or the ids made from them further down, needs the same #If around it to
    ''' compile in a build without the constant.
    ''' </summary>
    Public t_gh_hatch As Type             = GetType(GH_Hatch)
    Public t_gh_textdot As Type           = GetType(GH_TextDot)
    Public t_gh_clippingplane As Type     = GetType(GH_ClippingPlane)
    Public t_gh_annotationbase As Type    = GetType(GH_AnnotationBase)
    Public t_gh_textentity As Type        = GetType(GH_TextEntity)
    Public t_gh_leader As Type            = GetType(GH_Leader)
    Public t_gh_dimension As Type         = GetType(GH_Dimension)
    Public t_gh_lineardimension As Type   = GetType(GH_LinearDimension)
    Public t_gh_ordinatedimension As Type = GetType(GH_OrdinateDimension)
    Public t_gh_radialdimension As Type   = GetType(GH_RadialDimension)
    Public t_gh_angulardimension As Type  = GetType(GH_AngularDimension)
    Public t_gh_centermark As Type        = GetType(GH_Centermark)
    Public t_gh_instancereference As Type = GetType(GH_InstanceReference)
    Public t_gh_detailview As Type        = GetType(GH_DetailView)
#End If
    ''' <summary>
    ''' t_gh_light sits outside the MODEL_CONTENT blocks, so it and id_gh_light exist in every
    ''' build.
    ''' </summary>
    Public t_gh_light As Type             = GetType(GH_Light)
#If MODEL_CONTENT Then
    Public t_gh_modelobject As Type       = GetType(Grasshopper.Rhinoceros.Model.ModelObject)
#End If


    ''' <summary>
    ''' GetTypeId returns the stored id for a type already in m_typeIds. Calling
    ''' GetTypeId(GetType(GH_Point)) later therefore gives exactly the value held in id_gh_point.
    ''' </summary>
    Public id_gh_goo As Guid               = GetTypeId(t_gh_goo)
    Public id_gh_objwrapper As Guid        = GetTypeId(t_gh_objwrapper)
    Public id_gh_bool As Guid              = GetTypeId(t_gh_bool)
    Public id_gh_int As Guid               = GetTypeId(t_gh_int)
    Public id_gh_number As Guid            = GetTypeId(t_gh_number)
    Public id_gh_complex As Guid           = GetTypeId(t_gh_complex)
    Public id_gh_complexnumber As Guid     = GetTypeId(t_gh_complexnumber)
    Public id_gh_guid As Guid              = GetTypeId(t_gh_guid)
    Public id_gh_matrix As Guid            = GetTypeId(t_gh_matrix)
    Public id_gh_transform As Guid         = GetTypeId(t_gh_transform)
    Public id_gh_string As Guid            = GetTypeId(t_gh_string)
    Public id_gh_colour As Guid            = GetTypeId(t_gh_colour)
    Public id_gh_time As Guid              = GetTypeId(t_gh_time)
    Public id_gh_path As Guid              = GetTypeId(t_gh_path)
    Public id_gh_structpath As Guid        = GetTypeId(t_gh_structpath)
    Public id_gh_material As Guid          = GetTypeId(t_gh_material)
    Public id_gh_interval2D As Guid        = GetTypeId(t_gh_interval2D)
    Public id_gh_uvinterval As Guid        = GetTypeId(t_gh_uvinterval)
    Public id_gh_interval As Guid          = GetTypeId(t_gh_interval)
    Public id_gh_vector As Guid            = GetTypeId(t_gh_vector)
    Public id_gh_point As Guid             = GetTypeId(t_gh_point)
    Public id_gh_plane As Guid             = GetTypeId(t_gh_plane)
    Public id_gh_arc As Guid               = GetTypeId(t_gh_arc)
    Public id_gh_line As Guid              = GetTypeId(t_gh_line)
    Public id_gh_curve As Guid             = GetTypeId(t_gh_curve)
    Public id_gh_circle As Guid            = GetTypeId(t_gh_circle)
    Public id_gh_rectangle As Guid         = GetTypeId(t_gh_rectangle)
    Public id_gh_box As Guid               = GetTypeId(t_gh_box)
    Public id_gh_brep As Guid              = GetTypeId(t_gh_brep)
    Public id_gh_subd As Guid              = GetTypeId(t_gh_subd)
    Public id_gh_surface As Guid           = GetTypeId(t_gh_surface)
    Public id_gh_extrusion As Guid         = GetTypeId(t_gh_extrusion)
    Public id_gh_mesh As Guid              = GetTypeId(t_gh_mesh)
    Public id_gh_meshface As Guid          = GetTypeId(t_gh_meshface)
    Public id_gh_pointcloud As Guid        = GetTypeId(t_gh_pointcloud)
#If MODEL_CONTENT Then
    ''' <summary>
    ''' These ids are guarded the same way as their t_ fields. Their order inside the block differs
    ''' from the t_ block, which has no effect because every t_ field is assigned before the first
    ''' id here.
    ''' </summary>
    Public id_gh_hatch As Guid             = GetTypeId(t_gh_hatch)
    Public id_gh_clippingplane As Guid     = GetTypeId(t_gh_clippingplane)
    Public id_gh_textentity As Guid        = GetTypeId(t_gh_textentity)
    Public id_gh_textdot As Guid           = GetTypeId(t_gh_textdot)
    Public id_gh_leader As Guid            = GetTypeId(t_gh_leader)
    Public id_gh_dimension As Guid         = GetTypeId(t_gh_dimension)
    Public id_gh_lineardimension As Guid   = GetTypeId(t_gh_lineardimension)
    Public id_gh_ordinatedimension As Guid = GetTypeId(t_gh_ordinatedimension)
    Public id_gh_radialdimension As Guid   = GetTypeId(t_gh_radialdimension)
    Public id_gh_angulardimension As Guid  = GetTypeId(t_gh_angulardimension)
    Public id_gh_centermark As Guid        = GetTypeId(t_gh_centermark)
    Public id_gh_instancereference As Guid = GetTypeId(t_gh_instancereference)
    Public id_gh_detailview As Guid        = GetTypeId(t_gh_detailview)
#End If
    Public id_gh_light As Guid             = GetTypeId(t_gh_light)
#If MODEL_CONTENT Then
    Public id_gh_modelobject As Guid       = GetTypeId(t_gh_modelobject)
#End If
#End Region

#Region "ambiguous Rhino Common types"
    ''' <summary>
    ''' Unlike the Grasshopper wrapper types above, these RhinoCommon types are not behind
    ''' MODEL_CONTENT, so they are resolved in every build. That includes hatch, text, dimension,
    ''' instance-reference and detail-view geometry.
    ''' </summary>
    Public t_rc_plane As Type               = GetType(Rhino.Geometry.Plane)
    Public t_rc_point3d As Type             = GetType(Rhino.Geometry.Point3d)
    Public t_rc_point3f As Type             = GetType(Rhino.Geometry.Point3f)
    Public t_rc_vector3d As Type            = GetType(Rhino.Geometry.Vector3d)
    Public t_rc_vector3f As Type            = GetType(Rhino.Geometry.Vector3f)
    Public t_rc_transform As Type           = GetType(Rhino.Geometry.Transform)
    Public t_rc_interval As Type            = GetType(Rhino.Geometry.Interval)
    Public t_rc_matrix As Type              = GetType(Rhino.Geometry.Matrix)
    Public t_rc_line As Type                = GetType(Rhino.Geometry.Line)
    Public t_rc_rectangle As Type           = GetType(Rhino.Geometry.Rectangle3d)
    Public t_rc_arc As Type                 = GetType(Rhino.Geometry.Arc)
    Public t_rc_circle As Type              = GetType(Rhino.Geometry.Circle)
    Public t_rc_ellipse As Type             = GetType(Rhino.Geometry.Ellipse)
    Public t_rc_polyline As Type            = GetType(Rhino.Geometry.Polyline)
    Public t_rc_box As Type                 = GetType(Rhino.Geometry.Box)
    Public t_rc_boundingbox As Type         = GetType(Rhino.Geometry.BoundingBox)
    Public t_rc_sphere As Type              = GetType(Rhino.Geometry.Sphere)
    Public t_rc_cone As Type                = GetType(Rhino.Geometry.Cone)
    Public t_rc_cylinder As Type            = GetType(Rhino.Geometry.Cylinder)
    Public t_rc_torus As Type               = GetType(Rhino.Geometry.Torus)

    ''' <summary>
    ''' Curve and its subclasses each get their own entry. GetTypeId keys on the exact Type, so
    ''' id_rc_nurbscurve differs from id_rc_curve even though NurbsCurve derives from Curve.
    ''' </summary>
    Public t_rc_curve As Type               = GetType(Rhino.Geometry.Curve)
    Public t_rc_linecurve As Type           = GetType(Rhino.Geometry.LineCurve)
    Public t_rc_polylinecurve As Type       = GetType(Rhino.Geometry.PolylineCurve)
    Public t_rc_arccurve As Type            = GetType(Rhino.Geometry.ArcCurve)
    Public t_rc_nurbscurve As Type          = GetType(Rhino.Geometry.NurbsCurve)
    Public t_rc_polycurve As Type           = GetType(Rhino.Geometry.PolyCurve)

    Public t_rc_surface As Type             = GetType(Rhino.Geometry.Surface)
    Public t_rc_sumsurface As Type          = GetType(Rhino.Geometry.SumSurface)
    Public t_rc_revsurface As Type          = GetType(Rhino.Geometry.RevSurface)
    Public t_rc_nurbssurface As Type        = GetType(Rhino.Geometry.NurbsSurface)
    Public t_rc_planesurface As Type        = GetType(Rhino.Geometry.PlaneSurface)

    Public t_rc_brep As Type                = GetType(Rhino.Geometry.Brep)
    Public t_rc_brepface As Type            = GetType(Rhino.Geometry.BrepFace)
    Public t_rc_brepedge As Type            = GetType(Rhino.Geometry.BrepEdge)
    Public t_rc_subd As Type                = GetType(Rhino.Geometry.SubD)
    Public t_rc_extrusion As Type           = GetType(Rhino.Geometry.Extrusion)
    Public t_rc_mesh As Type                = GetType(Rhino.Geometry.Mesh)
    Public t_rc_meshface As Type            = GetType(Rhino.Geometry.MeshFace)
    Public t_rc_point As Type               = GetType(Rhino.Geometry.Point)
    Public t_rc_pointcloud As Type          = GetType(Rhino.Geometry.PointCloud)
    Public t_rc_hatch As Type               = GetType(Rhino.Geometry.Hatch)
    Public t_rc_textdot As Type             = GetType(Rhino.Geometry.TextDot)
    Public t_rc_clippingplane As Type       = GetType(Rhino.Geometry.ClippingPlaneSurface)
    Public t_rc_annotationbase As Type      = GetType(Rhino.Geometry.AnnotationBase)
    Public t_rc_textentity As Type          = GetType(Rhino.Geometry.TextEntity)
    Public t_rc_leader As Type              = GetType(Rhino.Geometry.Leader)
    Public t_rc_dimension As Type           = GetType(Rhino.Geometry.Dimension)
    Public t_rc_lineardimension As Type     = GetType(Rhino.Geometry.LinearDimension)
    Public t_rc_ordinatedimension As Type   = GetType(Rhino.Geometry.OrdinateDimension)
    Public t_rc_radialdimension As Type     = GetType(Rhino.Geometry.RadialDimension)
    Public t_rc_angulardimension As Type    = GetType(Rhino.Geometry.AngularDimension)
    Public t_rc_centermark As Type          = GetType(Rhino.Geometry.Centermark)
    Public t_rc_instancereference As Type   = GetType(Rhino.Geometry.InstanceReferenceGeometry)
    Public t_rc_detailview As Type          = GetType(Rhino.Geometry.DetailView)
    Public t_rc_light As Type               = GetType(Rhino.Geometry.Light)


    ''' <summary>
    ''' Like the other id blocks, this one must stay below all the t_rc_ fields. Its order differs
    ''' from theirs (extrusion comes before brep here) without effect, since each lookup stands
    ''' alone.
    ''' </summary>
    Public id_rc_plane As Guid               = GetTypeId(t_rc_plane)
    Public id_rc_point3d As Guid             = GetTypeId(t_rc_point3d)
    Public id_rc_point3f As Guid             = GetTypeId(t_rc_point3f)
    Public id_rc_vector3d As Guid            = GetTypeId(t_rc_vector3d)
    Public id_rc_vector3f As Guid            = GetTypeId(t_rc_vector3f)
    Public id_rc_transform As Guid           = GetTypeId(t_rc_transform)
    Public id_rc_interval As Guid            = GetTypeId(t_rc_interval)
    Public id_rc_matrix As Guid              = GetTypeId(t_rc_matrix)
    Public id_rc_line As Guid                = GetTypeId(t_rc_line)
    Public id_rc_rectangle As Guid           = GetTypeId(t_rc_rectangle)
    Public id_rc_arc As Guid                 = GetTypeId(t_rc_arc)
    Public id_rc_circle As Guid              = GetTypeId(t_rc_circle)
    Public id_rc_ellipse As Guid             = GetTypeId(t_rc_ellipse)
    Public id_rc_polyline As Guid            = GetTypeId(t_rc_polyline)
    Public id_rc_box As Guid                 = GetTypeId(t_rc_box)
    Public id_rc_boundingbox As Guid         = GetTypeId(t_rc_boundingbox)
    Public id_rc_sphere As Guid              = GetTypeId(t_rc_sphere)
    Public id_rc_cone As Guid                = GetTypeId(t_rc_cone)
    Public id_rc_cylinder As Guid            = GetTypeId(t_rc_cylinder)
    Public id_rc_torus As Guid               = GetTypeId(t_rc_torus)

    Public id_rc_curve As Guid               = GetTypeId(t_rc_curve)
    Public id_rc_linecurve As Guid           = GetTypeId(t_rc_linecurve)
    Public id_rc_polylinecurve As Guid       = GetTypeId(t_rc_polylinecurve)
    Public id_rc_arccurve As Guid            = GetTypeId(t_rc_arccurve)
    Public id_rc_nurbscurve As Guid          = GetTypeId(t_rc_nurbscurve)
    Public id_rc_polycurve As Guid           = GetTypeId(t_rc_polycurve)

    Public id_rc_surface As Guid             = GetTypeId(t_rc_surface)
    Public id_rc_sumsurface As Guid          = GetTypeId(t_rc_sumsurface)
    Public id_rc_revsurface As Guid          = GetTypeId(t_rc_revsurface)
    Public id_rc_nurbssurface As Guid        = GetTypeId(t_rc_nurbssurface)
    Public id_rc_planesurface As Guid        = GetTypeId(t_rc_planesurface)

    Public id_rc_extrusion As Guid           = GetTypeId(t_rc_extrusion)
    Public id_rc_brep As Guid                = GetTypeId(t_rc_brep)
    Public id_rc_brepface As Guid            = GetTypeId(t_rc_brepface)
    Public id_rc_brepedge As Guid            = GetTypeId(t_rc_brepedge)
    Public id_rc_subd As Guid                = GetTypeId(t_rc_subd)
    Public id_rc_mesh As Guid                = GetTypeId(t_rc_mesh)
    Public id_rc_meshface As Guid            = GetTypeId(t_rc_meshface)
    Public id_rc_point As Guid               = GetTypeId(t_rc_point)
    Public id_rc_pointcloud As Guid          = GetTypeId(t_rc_pointcloud)
    Public id_rc_hatch As Guid               = GetTypeId(t_rc_hatch)
    Public id_rc_textentity As Guid          = GetTypeId(t_rc_textentity)
    Public id_rc_textdot As Guid             = GetTypeId(t_rc_textdot)
    Public id_rc_leader As Guid              = GetTypeId(t_rc_leader)
    Public id_rc_dimension As Guid           = GetTypeId(t_rc_dimension)
    Public id_rc_lineardimension As Guid     = GetTypeId(t_rc_lineardimension)
    Public id_rc_ordinatedimension As Guid   = GetTypeId(t_rc_ordinatedimension)
    Public id_rc_radialdimension As Guid     = GetTypeId(t_rc_radialdimension)
    Public id_rc_angulardimension As Guid    = GetTypeId(t_rc_angulardimension)
    Public id_rc_centermark As Guid          = GetTypeId(t_rc_centermark)
    Public id_rc_instancereference As Guid   = GetTypeId(t_rc_instancereference)
    Public id_rc_light As Guid               = GetTypeId(t_rc_light)
    Public id_rc_clippingplane As Guid       = GetTypeId(t_rc_clippingplane)
    Public id_rc_detailview As Guid          = GetTypeId(t_rc_detailview)
#End Region

    ''' <summary>
    ''' The id of a type. Where the runtime gives Type.GUID only from a GuidAttribute (and an empty
    ''' id for every other type), the id is made from the type's assembly-qualified name.
    ''' </summary>
    Public Function GetTypeId(ByVal t As Type) As Guid
      ' GetOrAdd runs MakeTypeId only on a miss. If two threads miss on the same type at once,
      ' MakeTypeId may run on both, but only one result is stored and both callers get that one.
      ' MakeTypeId yields the same Guid for the same Type every time, so the two results agree
      ' anyway.
      Return m_typeIds.GetOrAdd(t, AddressOf MakeTypeId)
    End Function

    ''' <summary>
    ''' Works in two steps: keep a non-empty Type.GUID as it is, otherwise derive a Guid from the
    ''' type's assembly-qualified name. Results are cached by GetTypeId, so this runs about once per
    ''' type.
    ''' </summary>
    Private Function MakeTypeId(ByVal t As Type) As Guid
      Dim id As Guid = t.GUID
      ' An empty GUID is treated as no GUID. Returning it would give every such type the same id
      ' and make them indistinguishable, so those types go on to the hash.
      If id <> Guid.Empty Then Return id
      ' A new MD5 instance is made and disposed on each call because hash algorithm instances are
      ' not meant to be shared between threads, and GetOrAdd may call this from several threads at
      ' once.
      Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
        ' MD5 yields exactly 16 bytes, the length the Guid(Byte()) constructor needs. The
        ' constructor reads bytes 0-3, 4-5 and 6-7 as little-endian integers and takes bytes 8-15
        ' in order, so a digest d0..d15 prints as d3d2d1d0-d5d4-d7d6-d8d9-d10..d15. The
        ' assembly-qualified name includes the assembly's version, culture and public key token,
        ' so the same type from an assembly with a new version gets a new id. A type whose
        ' AssemblyQualifiedName is Nothing, such as a generic type parameter, makes GetBytes
        ' throw.
        Return New Guid(md5.ComputeHash(Text.Encoding.UTF8.GetBytes(t.AssemblyQualifiedName)))
      End Using
    End Function

  End Module
End Namespace
