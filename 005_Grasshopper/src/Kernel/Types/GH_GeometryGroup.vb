Imports System.Collections.Generic
Imports Grasshopper.Kernel.Data
Imports GH_IO.Serialization
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Render

Namespace Grasshopper.Kernel.Types
    ''' <summary>
    ''' GeometryGroup represents a group of Geometry objects.
    ''' </summary>
    Public Class GH_GeometryGroup
        Inherits Object
        Implements IGH_GeometricGoo, IGH_BakeAwareData, IGH_RenderAwareData, IGH_PreviewData

        ''' <summary>
        ''' Entries may be Nothing. Every loop below either skips a null entry or carries it over as
        ''' Nothing, so positions stay aligned across copies.
        ''' </summary>
        Private ReadOnly _objects As New List(Of IGH_GeometricGoo)

        Private _name As String
        ''' <summary>
        ''' Creates a duplicate of the geometry group object.
        ''' </summary>
        ''' <returns>A duplicate of this object.</returns>
        Public Function Duplicate() As IGH_Goo Implements IGH_Goo.Duplicate
            ' This is a deep copy: each member is duplicated through DuplicateGeometry.
            Return DuplicateGeometry()
        End Function

        ''' <summary>
        ''' Creates a duplicate of the geometry.
        ''' </summary>
        ''' <returns>A duplicate of this object.</returns>
        Public Function DuplicateGeometry() As IGH_GeometricGoo Implements IGH_GeometricGoo.DuplicateGeometry
            ' Only the members are carried over. Name is not assigned, so the copy starts unnamed.
            Dim geo As New GH_GeometryGroup()
            For Each obj As IGH_GeometricGoo In _objects
                If (obj Is Nothing) Then
                    ' The null slot is kept so that index i in the copy matches index i in the
                    ' source.
                    geo._objects.Add(Nothing)
                Else
                    geo._objects.Add(obj.DuplicateGeometry())
                End If
            Next

            Return geo
        End Function

        ''' <summary>
        ''' Create a proxy for this IGH_Goo.
        ''' </summary>
        Public Function EmitProxy() As IGH_GooProxy Implements IGH_Goo.EmitProxy
            Return New GH_GeometryGroupProxy(Me)
        End Function

        ''' <summary>
        ''' Gets a reference to the list of geometry objects that
        ''' are contained by this geometry group.
        ''' </summary>
        Public ReadOnly Property Objects() As List(Of IGH_GeometricGoo)
            Get
                ' This is the live list, not a copy. Changes made through it change the group
                ' directly.
                Return _objects
            End Get
        End Property

        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
            End Set
        End Property

        ''' <summary>
        ''' Boolean value used to indicate whether or not a Geometry group is valid.
        ''' A geometry group is considered valid if all its members are valid.
        ''' </summary>
        Public ReadOnly Property IsValid() As Boolean Implements IGH_Goo.IsValid
            Get
                ' Null members are ignored, so an empty group, or one holding only Nothing, counts
                ' as valid.
                For Each geo As IGH_GeometricGoo In _objects
                    If (geo IsNot Nothing) Then
                        If (Not geo.IsValid) Then Return False
                    End If
                Next geo
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Indicates whether an instance is valid or invalid, and if invalid, why.
        ''' </summary>
        Public ReadOnly Property IsValidWhyNot() As String Implements IGH_Goo.IsValidWhyNot
            Get
                ' A valid group reports an empty string.
                If Me.IsValid Then Return String.Empty

                For Each geo As IGH_GeometricGoo In _objects
                    If geo IsNot Nothing Then
                        Dim reason As String = geo.IsValidWhyNot

                        If Not String.IsNullOrEmpty(reason) Then Return reason
                    End If
                Next geo

                ' Reached when a member is invalid but its IsValidWhyNot gives no text.
                Return "This group is not valid, but I don't know why."
            End Get
        End Property

        ''' <summary>
        ''' Get the combined bounding box of all the members in this group.
        ''' The bounding box can be transformed by the xform parameter.
        ''' </summary>
        ''' <param name="xform">Transformation matrix. No need to transfom, just pass Rhino.Geometry.Transform.Identity.</param>
        ''' <returns>Bounding box of collection that was passed as a parameter.</returns>
        Public Function GetBoundingBox(ByVal xform As Transform) As BoundingBox Implements IGH_GeometricGoo.GetBoundingBox
            ' An empty group, or one holding only null members, returns BoundingBox.Empty.
            Dim bb As BoundingBox = BoundingBox.Empty

            For Each geo As IGH_GeometricGoo In _objects
                If geo IsNot Nothing Then
                    bb.Union(geo.GetBoundingBox(xform))
                End If
            Next geo

            Return bb
        End Function


        ''' <summary>
        ''' Gets the bounding box of the object in world coordinates.
        ''' </summary>
        ''' <value>
        ''' Equivalent to <see cref="GetBoundingBox"/>(<see cref="Transform.Identity"/>).
        ''' </value>
        Public ReadOnly Property Boundingbox() As BoundingBox Implements IGH_GeometricGoo.Boundingbox
            Get
                Dim bb As BoundingBox = BoundingBox.Empty
                For Each geo As IGH_GeometricGoo In _objects
                    If geo IsNot Nothing Then
                        bb.Union(geo.Boundingbox)
                    End If
                Next geo
                Return bb
            End Get
        End Property

        ''' <summary>
        ''' Get a bounding box that encloses every drawn aspect of this object.
        ''' </summary>
        Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewData.ClippingBox
            Get
                Dim bb As BoundingBox = BoundingBox.Empty
                For Each geo As IGH_GeometricGoo In _objects
                    ' Only members that implement IGH_PreviewData contribute, so this box can
                    ' differ from Boundingbox.
                    If geo IsNot Nothing AndAlso TypeOf geo Is IGH_PreviewData Then
                        bb.Union(DirectCast(geo, IGH_PreviewData).ClippingBox)
                    End If
                Next geo
                Return bb
            End Get
        End Property

        Public ReadOnly Property IsGeometryLoaded() As Boolean Implements IGH_GeometricGoo.IsGeometryLoaded
            Get
                For Each geo As IGH_GeometricGoo In _objects
                    ' Null members count as loaded. An empty group reports True.
                    If geo IsNot Nothing AndAlso Not geo.IsGeometryLoaded Then Return False
                Next geo
                Return True
            End Get
        End Property

        Public ReadOnly Property IsReferencedGeometry() As Boolean Implements IGH_GeometricGoo.IsReferencedGeometry
            Get
                ' The group itself never points at a document object. Its members may, and they
                ' keep their own ReferenceID.
                Return False
            End Get
        End Property

        Public Property ReferenceID() As System.Guid Implements IGH_GeometricGoo.ReferenceID
            Get
                ' The setter below ignores its value, so this always reads Guid.Empty.
                Return Guid.Empty
            End Get
            Set(ByVal value As System.Guid)
                'Do nothing.
            End Set
        End Property

        Public ReadOnly Property TypeName() As String Implements IGH_Goo.TypeName
            Get
                Return "Group"
            End Get
        End Property

        Public ReadOnly Property TypeDescription() As String Implements IGH_Goo.TypeDescription
            Get
                Return "A collection of objects"
            End Get
        End Property

        Public Overrides Function ToString() As String Implements IGH_Goo.ToString
            If Not String.IsNullOrEmpty(Name) Then
                ' With a name, the name is shown in brackets. Note that the placeholders are
                ' swapped in the last case: {1} is the name and {0} is the count.
                Select Case _objects.Count
                    Case 0 : Return String.Format("Empty Group ({0})", Name)
                    Case 1 : Return String.Format("Group ({0}) with 1 object", Name)
                    Case Else : Return String.Format("Group ({1}) with {0} objects", _objects.Count, Name)
                End Select
            End If
            Select Case _objects.Count
                Case 0 : Return "Empty Group"
                Case 1 : Return "Group with 1 object"
                Case Else : Return String.Format("Group with {0} objects", _objects.Count)
            End Select
        End Function

        Public Sub ClearCaches() Implements IGH_GeometricGoo.ClearCaches
            For Each geo As IGH_GeometricGoo In _objects
                If geo IsNot Nothing Then
                    geo.ClearCaches()
                End If
            Next geo
        End Sub

        Public Function LoadGeometry() As Boolean Implements IGH_GeometricGoo.LoadGeometry
            Dim success As Boolean = True
            For Each geo As IGH_GeometricGoo In _objects
                If geo IsNot Nothing Then
                    ' This uses And rather than AndAlso, so every member is still asked to load
                    ' after an earlier failure. The result is True only if all of them succeed.
                    success = success And geo.LoadGeometry()
                End If
            Next geo
            Return success
        End Function

        Public Function LoadGeometry(doc As RhinoDoc) As Boolean Implements IGH_GeometricGoo.LoadGeometry
            Dim success As Boolean = True
            For Each geo As IGH_GeometricGoo In _objects
                If geo IsNot Nothing Then
                    ' This has the same all-members rule as above, passing the given document to
                    ' each member.
                    success = success And geo.LoadGeometry(doc)
                End If
            Next geo
            Return success
        End Function


        ''' <summary>
        ''' Transform the geometry (non-destructively).
        ''' </summary>
        ''' <param name="xform">Transformation matrix.</param>
        ''' <returns>Transformed geometry.</returns>
        Public Function Transform(ByVal xform As Transform) As IGH_GeometricGoo Implements IGH_GeometricGoo.Transform
            ' A new group is built from each member's own Transform result. Null slots are kept
            ' and Name is not carried over.
            Dim geo As New GH_GeometryGroup()
            For Each obj As IGH_GeometricGoo In _objects
                If (obj Is Nothing) Then
                    geo._objects.Add(Nothing)
                Else
                    geo._objects.Add(obj.Transform(xform))
                End If
            Next obj
            Return geo
        End Function

        Public Function Morph(ByVal xmorph As SpaceMorph) As IGH_GeometricGoo Implements IGH_GeometricGoo.Morph
            ' Each member is morphed through its own Morph. Null slots and positions are
            ' preserved, and Name is not carried over.
            Dim geo As New GH_GeometryGroup()
            For Each obj As IGH_GeometricGoo In _objects
                If (obj Is Nothing) Then
                    geo._objects.Add(Nothing)
                Else
                    geo._objects.Add(obj.Morph(xmorph))
                End If
            Next obj
            Return geo
        End Function

        Public Function ScriptVariable() As Object Implements IGH_Goo.ScriptVariable
            ' Scripts receive a plain List(Of Object), one entry per member, with Nothing where a
            ' member is null.
            Dim ret As New List(Of Object)
            For Each obj As IGH_GeometricGoo In _objects
                If (obj Is Nothing) Then
                    ret.Add(Nothing)
                Else
                    ret.Add(obj.ScriptVariable())
                End If
            Next obj
            Return ret
        End Function

        Public Function CastFrom(source As Object) As Boolean Implements IGH_Goo.CastFrom
            ' The list is cleared before any checks, so a failed cast leaves the group empty
            ' rather than unchanged.
            _objects.Clear()

            If (source Is Nothing) Then
                Return False
            End If

            If TypeOf source Is GH_GeometryGroup Then
                ' This shares the source group's member instances instead of duplicating them. The
                ' source's Name is not copied.
                _objects.AddRange(DirectCast(source, GH_GeometryGroup).Objects)
                Return True
            ElseIf TypeOf source Is IGH_GeometricGoo Then
                _objects.Add(DirectCast(source, IGH_GeometricGoo))
                Return True
            Else
                ' A single convertible object is tried before treating the source as a collection.
                Dim geo As IGH_GeometricGoo = GH_Convert.ToGeometricGoo(source)
                If geo IsNot Nothing Then
                    _objects.Add(geo)
                    Return True
                Else
                    If Not TypeOf source Is IEnumerable Then Return False

                    For Each item As Object In DirectCast(source, IEnumerable)
                        ' Null items are kept as null slots. Items that fail conversion are
                        ' dropped without error.
                        If item Is Nothing Then
                            _objects.Add(Nothing)
                        ElseIf TypeOf item Is IGH_GeometricGoo Then
                            _objects.Add(DirectCast(item, IGH_GeometricGoo))
                        Else
                            geo = GH_Convert.ToGeometricGoo(item)
                            If geo IsNot Nothing Then
                                _objects.Add(geo)
                            End If
                        End If
                    Next item

                    ' Null slots count here, so a collection holding only Nothing still returns
                    ' True.
                    Return (_objects.Count > 0)
                End If
            End If
        End Function

        Public Function CastTo(Of T)(ByRef target As T) As Boolean Implements IGH_Goo.CastTo
            ' No conversions out of a group are offered.
            Return False
        End Function

        ''' <summary>
        ''' The DrawViewportWires function requests that the IGH_PreviewData implements
        ''' a method that shows custom wires and curves inside the Rhino ViewportArgs.
        ''' This information can be used by the Grasshopper previewer to draw on top
        ''' of Rhino's regular geometry previewer.
        ''' </summary>
        ''' <param name="args">Provides access to the Rhino 3D Geometry drawing component.</param>
        Public Sub DrawViewportWires(ByVal args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
            For Each geo As IGH_GeometricGoo In _objects
                If geo IsNot Nothing AndAlso TypeOf geo Is IGH_PreviewData Then
                    DirectCast(geo, IGH_PreviewData).DrawViewportWires(args)
                End If
            Next geo
        End Sub

        ''' <summary>
        ''' The DrawViewportMeshes function requests that the IGH_PreviewData implements
        ''' a method that shows custom mesh information inside a Rhino ViewportArgs.
        ''' This information is used by the Grasshopper previewer, which draws on top of
        ''' Rhino's previewer.
        ''' </summary>
        ''' <param name="args">Provides access to the Rhino 3D Preview Mesh drawing component.</param>
        Public Sub DrawViewportMeshes(ByVal args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
            For Each geo As IGH_GeometricGoo In _objects
                If geo IsNot Nothing AndAlso TypeOf geo Is IGH_PreviewData Then
                    DirectCast(geo, IGH_PreviewData).DrawViewportMeshes(args)
                End If
            Next geo
        End Sub

        ''' <summary>
        ''' Convert this instance to a set of native Rhino file objects and
        ''' add them to the Rhino document.
        ''' </summary>
        ''' <param name="doc">RhinoDoc to bake into.</param>
        ''' <param name="att">Attributes to apply to the baked object.
        ''' If no specific attributes are required, then either pass Nothing
        ''' or create attributes by calling doc.CreateDefaultAttributes()</param>
        ''' <param name="obj_guid">Not assigned by a group.</param>
        ''' <returns>True if object was successfully baked, False on error.</returns>
        Public Function BakeGeometry(doc As RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
            ' An empty group reports success without creating a document group.
            If _objects.Count <= 0 Then Return True

            ' Duplicate attributes else the Me.Groups.Add() call below
            ' overwrites current attribute groups (if any).
            If att Is Nothing Then att = doc.CreateDefaultAttributes() Else att = att.Duplicate

            Dim group_index As Integer
            If Not String.IsNullOrWhiteSpace(Name) Then
                ' Doc expects group names are not case sensitive.
                Dim existing As Group = doc.Groups.FindName(Name)
                ' An existing group of the same name is reused, so repeated bakes of a named group
                ' land in one document group.
                If existing Is Nothing Then
                    group_index = doc.Groups.Add(Name)
                Else
                    group_index = existing.Index
                End If
            Else
                ' An unnamed group creates a new document group on every bake.
                group_index = doc.Groups.Add()
            End If

            ' The incoming memberships are saved, cleared and then re-added after the new group.
            ' This leaves the new group first in the attribute's group list.
            Dim groups As Integer() = att.GetGroupList()
            If groups Is Nothing Then groups = System.Array.Empty(Of Integer)
            att.RemoveFromAllGroups()
            att.AddToGroup(group_index)
            For Each i As Integer In groups
                att.AddToGroup(i)
            Next

            For Each geo As IGH_GeometricGoo In _objects
                If geo IsNot Nothing AndAlso TypeOf geo Is IGH_BakeAwareData Then
                    Dim id = Guid.Empty
                    ' Each member bakes with its own attribute copy, so changes one member makes
                    ' to its attributes do not reach the next.
                    Dim ga = att.Duplicate()
                    ' The member's id and return value are discarded. obj_guid is never assigned,
                    ' and the method returns True whatever the members report.
                    DirectCast(geo, IGH_BakeAwareData).BakeGeometry(doc, ga, id)
                End If
            Next geo

            Return True
        End Function

        Public Sub AppendRenderGeometry(args As GH_RenderArgs, material As RenderMaterial) Implements IGH_RenderAwareData.AppendRenderGeometry
            For Each geo As IGH_GeometricGoo In _objects
                If geo IsNot Nothing AndAlso TypeOf geo Is IGH_RenderAwareData Then
                    DirectCast(geo, IGH_RenderAwareData).AppendRenderGeometry(args, material)
                End If
            Next geo
        End Sub

        Public Function Write(ByVal writer As GH_IWriter) As Boolean Implements IGH_Goo.Write
            ' A blank or whitespace name is not written.
            If Not String.IsNullOrWhiteSpace(Name) Then
                writer.SetString("GroupName", Me.Name)
            End If

            Dim sc As New GH_Structure(Of IGH_GeometricGoo)
            ' All members go into the single branch {0}. Read takes back only that first branch.
            sc.AppendRange(_objects, New GH_Path(0))
            Return sc.Write(writer.CreateChunk("Elements"))
        End Function

        Public Function Read(ByVal reader As GH_IReader) As Boolean Implements IGH_Goo.Read
            reader.TryGetString("GroupName", Me.Name)

            ' The list is cleared first, so a missing or unreadable Elements chunk leaves the
            ' group empty.
            _objects.Clear()

            Dim r As GH_IReader = reader.FindChunk("Elements")
            If r IsNot Nothing Then
                Dim sc As New GH_Structure(Of IGH_GeometricGoo)
                If sc.Read(r) Then
                    _objects.AddRange(sc.Branches(0))
                End If
            End If

            ' This reports success even when no elements could be read.
            Return True

        End Function


        ''' <summary>
        ''' This adds no editable properties beyond those of GH_GooProxy.
        ''' </summary>
        Public Class GH_GeometryGroupProxy
            Inherits GH_GooProxy(Of GH_GeometryGroup)

            Public Sub New(ByVal owner As GH_GeometryGroup)
                MyBase.New(owner)
            End Sub
        End Class

    End Class

End Namespace
