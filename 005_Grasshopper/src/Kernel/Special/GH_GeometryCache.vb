' Turns a named geometry parameter into a two-way link with the active Rhino document. Pushing
' bakes each non-null item as a document object. Each object gets a user string under the key
' "Cache(name)" that records the item's path and index. Objects already tagged with a matching key
' are replaced, and tagged objects that match no item are deleted. Pulling finds every object
' carrying the key, parses the path and index back out and holds the result in a pending
' structure, which the next solution merges into the parameter when nothing upstream supplied
' data. CurrentCacheAction decides which operation is available, and both the menu and the canvas
' button route through it.
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports GH_IO
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Special
Public Class GH_GeometryCache
    Inherits GH_Param(Of IGH_GeometricGoo)
    Implements IGH_PreviewObject

#Region "Basics"
    Public Sub New()
        MyBase.New(New GH_InstanceDescription("Geometry Cache", String.Empty, "Push or Pull geometry to and from the Rhino document", "Params", "Geometry"))
    End Sub
    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            Return GH_Exposure.septenary Or GH_Exposure.dropdown
        End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid As Guid
        Get
            Return New Guid("{F91778CA-2700-42fc-8EE6-74049A2292B5}")
        End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
        Get
            Return My.Resources.Res_ObjectIcons.Param_Cache_24x24
        End Get
    End Property
    Public Overrides ReadOnly Property IconCapableUI As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Blank items are wrappers; OnVolatileDataCollected swaps every wrapper it finds in the data
    ''' for its inner goo.
    ''' </summary>
    Protected Overrides Function InstantiateT() As IGH_GeometricGoo
        Return New GH_GeometricGooWrapper
    End Function
    ''' <summary>
    ''' Null input is returned as null without attempting any conversion.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As IGH_GeometricGoo
        If data Is Nothing Then Return Nothing
        Return GH_Convert.ToGeometricGoo(data)
    End Function
    ''' <summary>
    ''' Clearing the nickname when attributes are created means a new cache starts unnamed, so
    ''' CurrentCacheAction reports None and each solution raises an error until the user names it.
    ''' </summary>
    Public Overrides Sub CreateAttributes()
        If (m_attributes Is Nothing) Then
            Me.NickName = String.Empty
            Me.m_attributes = New GH_GeometryCacheAttributes(Me)
        End If
    End Sub
    Public Overrides ReadOnly Property TypeName As String
        Get
            Return "Geometry"
        End Get
    End Property

#End Region

#Region "Menu"
    Public Overrides Function AppendMenuItems(menu As ToolStripDropDown) As Boolean

        Menu_AppendObjectName(menu)
        Menu_AppendPreviewItem(menu)
        Menu_AppendEnableItem(menu)

        GH_DocumentObject.Menu_AppendSeparator(menu)

        Menu_AppendRuntimeMessages(menu)

        GH_DocumentObject.Menu_AppendSeparator(menu)

        Menu_AppendWireDisplay(menu)
        Menu_AppendDisconnectWires(menu)

        GH_DocumentObject.Menu_AppendSeparator(menu)

        Menu_AppendReverseParameter(menu)
        Menu_AppendFlattenParameter(menu)
        Menu_AppendGraftParameter(menu)

        GH_DocumentObject.Menu_AppendSeparator(menu)

        ' The fourth argument enables each item only while CurrentCacheAction matches it, so at
        ' most one of Push and Pull is usable at a time; Delete below is always enabled.
        Dim push_tsi As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Push Geometry", New EventHandler(AddressOf Menu_WriteGeometry), Me.CurrentCacheAction = CacheAction.Write, False)
        Dim pull_tsi As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Pull Geometry", New EventHandler(AddressOf Menu_ReadGeometry), Me.CurrentCacheAction = CacheAction.Read, False)
        push_tsi.Font = GH_FontServer.NewFont(push_tsi.Font.FontFamily, push_tsi.Font.SizeInPoints, FontStyle.Bold)
        pull_tsi.Font = GH_FontServer.NewFont(pull_tsi.Font.FontFamily, pull_tsi.Font.SizeInPoints, FontStyle.Bold)
        push_tsi.ToolTipText = "Push the geometry inside this object into the Rhino document"
        pull_tsi.ToolTipText = "Pull all relevant geometry from the Rhino document"

        Dim d_tsi As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Delete Geometry", New EventHandler(AddressOf Menu_DeleteGeometry))
        d_tsi.ToolTipText = "Delete all objects in the Rhino document that are linked with this cache"

        GH_DocumentObject.Menu_AppendSeparator(menu)
        Menu_AppendObjectHelp(menu)

        Return True
    End Function
    ''' <summary>
    ''' The action is checked again before acting. Pushing changes only the Rhino document, so
    ''' redrawing the canvas and viewport preview is enough and no new solution is started.
    ''' </summary>
    Private Sub Menu_WriteGeometry(sender As Object, e As EventArgs)
        If Me.CurrentCacheAction = CacheAction.Write Then
            Me.WriteGeometryCache()
            Me.OnDisplayExpired(True)
            Me.OnPreviewExpired(True)
        End If
    End Sub
    ''' <summary>
    ''' Reading only fills the pending structure; expiring the solution is what makes
    ''' OnVolatileDataCollected merge it into the parameter and send it downstream.
    ''' </summary>
    Private Sub Menu_ReadGeometry(sender As Object, e As EventArgs)
        If Me.CurrentCacheAction = CacheAction.Read Then
            Me.ReadGeometryCache()
            Me.ExpireSolution(True)
        End If
    End Sub
    ''' <summary>
    ''' Removes every tagged document object whatever the current cache action is.
    ''' </summary>
    Private Sub Menu_DeleteGeometry(sender As Object, e As EventArgs)
        Me.DestroyGeometryCaches()
        Me.OnDisplayExpired(True)
        Me.OnPreviewExpired(True)
    End Sub
    ''' <summary>
    ''' Toggles whether pulled items reference document objects or hold geometry copies, recording
    ''' an undo event before the change.
    ''' </summary>
    Private Sub Menu_MaintainReferences(sender As Object, e As EventArgs)
        RecordUndoEvent("Cache change")
        _maintainReferences = Not _maintainReferences
    End Sub
#End Region

#Region "Graphics"
    Private _Hidden As Boolean
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
        Get
            Return Me._Hidden
        End Get
        Set(value As Boolean)
            Me._Hidden = value
        End Set
    End Property
    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
        Get
            Return Me.Preview_ComputeClippingBox()
        End Get
    End Property
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
        Me.Preview_DrawMeshes(args)
    End Sub
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
        Me.Preview_DrawWires(args)
    End Sub
#End Region

#Region "Run-time"
    ''' <summary>
    ''' Checked in order: a locked or unnamed cache does nothing, one wired on both sides acts as a
    ''' plain geometry parameter, one with inputs pushes, and any other pulls. For example, a named,
    ''' unlocked cache with one source and no recipients yields Write; remove that wire and it
    ''' yields Read.
    ''' </summary>
    Friend ReadOnly Property CurrentCacheAction As CacheAction
        Get

            If (Me.Locked) Then
                Return GH_GeometryCache.CacheAction.None : End If
            If (Me.NickName.Length = 0) Then
                Return GH_GeometryCache.CacheAction.None : End If

            If (Me.SourceCount > 0 AndAlso Me.Recipients.Count > 0) Then
                Return GH_GeometryCache.CacheAction.None
            End If

            If (Me.Sources.Count > 0) Then
                Return CacheAction.Write : End If

            Return CacheAction.Read

        End Get
    End Property
    ''' <summary>
    ''' Runs after data has been collected for a solution; a naming error returns early, leaving the
    ''' collected data unmerged and unwrapped.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()

        If (Me.NickName.Length = 0) Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "You must supply a unique name for this object")
            Return
        End If

        If (Me.NickName.Contains("?")) Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Question marks (?) are not allowed in Geometry Cache names")
            Return
        End If
        If (Me.NickName.Contains("*")) Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Asterisks (*) are not allowed in Geometry Cache names")
            Return
        End If

        ' Upstream data takes precedence: once a source is connected, previously pulled data is
        ' discarded and must be pulled again.
        If (Me.SourceCount > 0) Then
            _loadedData = Nothing
        End If
        ' Pulled data is merged only into an empty parameter and is not cleared afterwards, so
        ' later solutions without sources keep producing it until another pull replaces it.
        If (_loadedData IsNot Nothing AndAlso Me.VolatileData.IsEmpty) Then
            Me.m_data.MergeStructure(_loadedData)
        End If

        ' Wrapper items are replaced in place by their inner goo; null branches and null items are
        ' left untouched.
        For p As Integer = 0 To m_data.PathCount - 1
            Dim branch As List(Of IGH_GeometricGoo) = m_data.Branches(p)

            If (branch Is Nothing) Then
                Continue For
            End If
            For i As Integer = 0 To branch.Count - 1
                Dim branchItem As IGH_Goo = branch(i)
                If (branchItem Is Nothing) Then
                    Continue For
                End If

                If (TypeOf branchItem Is GH_GeometricGooWrapper) Then
                    Dim branchWrapper As GH_GeometricGooWrapper = CType(branchItem, GH_GeometricGooWrapper)
                    branch(i) = branchWrapper.InternalGoo
                End If
            Next
        Next
    End Sub
#End Region

#Region "IO"
    ''' <summary>
    ''' None disables both push and pull; the menu, the canvas button, its icon and its highlight
    ''' all branch on these values.
    ''' </summary>
    Friend Enum CacheAction
        None = 0
        Write = 1
        Read = 2
    End Enum

    ''' <summary>
    ''' Only items that reference document objects are registered, mapping each referenced object id
    ''' to this parameter; null items are skipped.
    ''' </summary>
    Public Overrides Sub RegisterRemoteIDs(table As GH_GuidTable)
        For Each geo As IGH_GeometricGoo In Me.m_data
            If (geo Is Nothing) Then
                Continue For
            End If
            If (geo.IsReferencedGeometry) Then
                table.Add(geo.ReferenceID, Me)
            End If
        Next
    End Sub

    ''' <summary>
    ''' User-string key shared by all objects of this cache, e.g. nickname "Walls" gives
    ''' "Cache(Walls)". It is null when unnamed, and push and pull then do nothing.
    ''' </summary>
    Private ReadOnly Property CacheTag As String
        Get

            If (Me.NickName.Length = 0) Then
                Return Nothing : End If

            Return String.Format("Cache({0})", Me.NickName)

        End Get
    End Property
    ''' <summary>
    ''' The value pattern "*" accepts any stored index string, so every object with this cache's key
    ''' is returned whatever its path and index. Null and empty results both come back as Nothing,
    ''' so callers need only a null check.
    ''' </summary>
    Private Function CachedObjects() As RhinoObject()

        Dim tag As String = Me.CacheTag
        If (String.IsNullOrEmpty(tag)) Then
            Return Nothing : End If

        Dim doc As RhinoDoc = Instances.ActiveRhinoDoc
        If (doc Is Nothing) Then
            Return Nothing : End If

        Dim objs As RhinoObject() = doc.Objects.FindByUserString(tag, "*", False, False, True, ObjectType.AnyObject)
        If (objs Is Nothing) Then
            Return Nothing
        ElseIf (objs.Length = 0) Then
            Return Nothing
        Else
            Return objs
        End If

    End Function

    ''' <summary>
    ''' All deletions share one undo record, so a single undo restores the whole cache; nothing
    ''' happens without an active document or tagged objects.
    ''' </summary>
    Friend Sub DestroyGeometryCaches()

        Dim doc As RhinoDoc = Instances.ActiveRhinoDoc
        If (doc Is Nothing) Then
            Return : End If

        Dim objs As RhinoObject() = Me.CachedObjects
        If (objs Is Nothing) Then
            Return : End If

        Using url As New RhinoDocUndoRecord(doc, "Delete Cache")
            For Each obj As RhinoObject In objs
                doc.Objects.Delete(obj, True)
            Next
        End Using

    End Sub
    ''' <summary>
    ''' Synchronises the document with the current data in three passes under one undo record. First
    ''' it indexes existing tagged objects by their stored key. Then, for each item, it replaces the
    ''' matching object or bakes a new one. Last, it deletes the tagged objects left unmatched.
    ''' </summary>
    Public Sub WriteGeometryCache()

        Dim doc As RhinoDoc = Instances.ActiveRhinoDoc
        If (doc Is Nothing) Then
            Return : End If

        Dim tag As String = Me.CacheTag
        If (String.IsNullOrEmpty(tag)) Then
            Return : End If

        Dim table As New SortedList(Of String, RhinoObject)

        Using url As New RhinoDocUndoRecord(doc, "Delete Cache")

            Dim objs As RhinoObject() = Me.CachedObjects
            If Not (objs Is Nothing) Then

                ' Only the first object found for a key enters the table; later duplicates raise a
                ' warning and are neither replaced nor deleted by this pass.
                For Each obj As RhinoObject In objs
                    Dim id As String = obj.Attributes.GetUserString(tag)
                    If (table.ContainsKey(id)) Then
                        Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "A non-unique data index has been found: " & id)
                    Else
                        table.Add(id, obj)
                    End If
                Next

            End If

            For p As Integer = 0 To m_data.PathCount - 1
                Dim branch As List(Of IGH_GeometricGoo) = m_data.Branches(p)

                For i As Integer = 0 To branch.Count - 1
                    If (branch(i) Is Nothing) Then
                        Continue For
                    End If

                    ' The key uses the format ReadGeometryCache parses, e.g. path {0;1} and index
                    ' 3 give "{0;1}(3)".
                    Dim key As String = m_data.Path(p).ToString & "(" & i.ToString & ")"

                    ' A successful replacement sets the entry to Nothing so the final pass keeps
                    ' that object. If replacement returns False or throws, the old object stays in
                    ' the table and is deleted below, while the item is baked afresh.
                    If (table.ContainsKey(key)) Then
                        Try
                            If (Me.ReplaceGeometry(doc, table(key), branch(i))) Then
                                table(key) = Nothing
                                Continue For
                            End If
                        Catch ex As Exception
                        End Try
                    End If

                    ' Items that cannot bake themselves are skipped and leave no object. New
                    ' objects carry the tag with this item's key so later pushes and pulls find
                    ' them.
                    Dim bad As IGH_BakeAwareData = TryCast(branch(i), IGH_BakeAwareData)
                    If (bad IsNot Nothing) Then
                        Dim att As New ObjectAttributes
                        att.SetUserString(tag, key)
                        Dim id As Guid
                        bad.BakeGeometry(doc, att, id)
                    End If
                Next
            Next

            ' Entries still holding an object matched no current item, e.g. an index past the end
            ' of a shortened list, and are removed.
            For Each obj As RhinoObject In table.Values
                If (obj Is Nothing) Then
                    Continue For : End If
                doc.Objects.Delete(obj, True)
            Next

        End Using

    End Sub
    ''' <summary>
    ''' Known value types are replaced in place under the existing object id, which keeps its
    ''' attributes and tag; rectangles go in as polylines and boxes as breps. Invalid or null values
    ''' and other types fall back to baking with the old object's attributes, which copies the tag,
    ''' and then deleting the old object. Returns False when neither route succeeds, leaving the old
    ''' object for the caller to delete.
    ''' </summary>
    Private Function ReplaceGeometry(doc As RhinoDoc, obj As RhinoObject, geo As IGH_GeometricGoo) As Boolean

        Select Case GetTypeId(geo.GetType())

            Case GH_TypeLib.id_gh_point
                Dim pt As Point3d = CType(geo, GH_Point).Value
                If Not (pt.IsValid) Then
                    Exit Select
                End If
                Return doc.Objects.Replace(obj.Id, pt)
            Case GH_TypeLib.id_gh_line
                Dim line As Line = CType(geo, GH_Line).Value
                If Not (line.IsValid) Then
                    Exit Select
                End If
                Return doc.Objects.Replace(obj.Id, line)
            Case GH_TypeLib.id_gh_rectangle
                Dim rect As Rectangle3d = CType(geo, GH_Rectangle).Value
                If Not (rect.IsValid) Then
                    Exit Select
                End If
                Return doc.Objects.Replace(obj.Id, rect.ToPolyline)
            Case GH_TypeLib.id_gh_circle
                Dim cir As Circle = CType(geo, GH_Circle).Value
                If Not (cir.IsValid) Then
                    Exit Select
                End If
                Return doc.Objects.Replace(obj.Id, cir)
            Case GH_TypeLib.id_gh_arc
                Dim arc As Arc = CType(geo, GH_Arc).Value
                If Not (arc.IsValid) Then
                    Exit Select
                End If
                Return doc.Objects.Replace(obj.Id, arc)
            Case GH_TypeLib.id_gh_curve
                Dim crv As Rhino.Geometry.Curve = CType(geo, GH_Curve).Value
                If Not (crv IsNot Nothing) Then
                    Exit Select
                End If
                Return doc.Objects.Replace(obj.Id, crv)
            Case GH_TypeLib.id_gh_box
                Dim box As Box = CType(geo, GH_Box).Value
                If Not (box.IsValid) Then
                    Exit Select
                End If
                Return doc.Objects.Replace(obj.Id, box.ToBrep)
            Case GH_TypeLib.id_gh_surface
                Dim srf As Brep = CType(geo, GH_Surface).Value
                If Not (srf IsNot Nothing) Then
                    Exit Select
                End If
                Return doc.Objects.Replace(obj.Id, srf)
            Case GH_TypeLib.id_gh_brep
                Dim bre As Brep = CType(geo, GH_Brep).Value
                If Not (bre IsNot Nothing) Then
                    Exit Select
                End If
                Return doc.Objects.Replace(obj.Id, bre)
            Case GH_TypeLib.id_gh_mesh
                Dim msh As Mesh = CType(geo, GH_Mesh).Value
                If (msh IsNot Nothing) Then
                    Return doc.Objects.Replace(obj.Id, msh)
                End If
        End Select

        Dim bad As IGH_BakeAwareData = TryCast(geo, IGH_BakeAwareData)
        If (bad Is Nothing) Then
            Return False
        End If

        Dim id As Guid
        If (bad.BakeGeometry(doc, obj.Attributes, id)) Then
            doc.Objects.Delete(obj, True)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Saved with the file; when True, pulled items reference document objects by id instead of
    ''' holding copied geometry.
    ''' </summary>
    Private _maintainReferences As Boolean = False
    ''' <summary>
    ''' Result of the last pull, waiting to be merged in OnVolatileDataCollected; discarded once a
    ''' source is connected.
    ''' </summary>
    Private _loadedData As GH_Structure(Of IGH_GeometricGoo)
    ''' <summary>
    ''' The pending structure is reset before any check, so a pull that finds no name or no objects
    ''' leaves it empty and the next solution produces no pulled data.
    ''' </summary>
    Public Sub ReadGeometryCache()

        _loadedData = New GH_Structure(Of IGH_GeometricGoo)

        Dim tag As String = Me.CacheTag
        If (tag Is Nothing) Then
            Return : End If

        Dim objs As RhinoObject() = Me.CachedObjects
        If (objs Is Nothing) Then
            Return : End If

        For Each obj As RhinoObject In objs

            ' Failures are caught per object, so one malformed object does not stop the others
            ' from loading.
            Try

                Dim key As String = obj.Attributes.GetUserString(tag)
                If (key Is Nothing) Then
                    Continue For : End If
                If (key.Length = 0) Then
                    Continue For : End If

                ' Parses keys such as "{0;2}(5)": the brace pair gives the path text "{0;2}" and
                ' the parentheses after it give the index "5". Each delimiter is searched for
                ' after the previous one, and any missing piece skips the object.
                Dim pivot As Integer = key.IndexOf("{"c)
                If (pivot < 0) Then
                    Continue For : End If
                Dim endpivot As Integer = key.IndexOf("}"c, pivot + 1)
                If (endpivot < 0) Then
                    Continue For : End If
                Dim index As Integer = key.IndexOf("("c, endpivot + 1)
                If (index < 0) Then
                    Continue For : End If
                Dim endindex As Integer = key.IndexOf(")"c, index + 1)
                If (endindex < 0) Then
                    Continue For : End If

                Dim str_path As String = key.Substring(pivot, endpivot - pivot + 1)
                Dim str_index As String = key.Substring(index + 1, endindex - index - 1)

                Dim path As New GH_Path
                Dim i As Integer = 0
                If Not (path.FromString(str_path)) Then
                    Continue For : End If
                If Not (Integer.TryParse(str_index, i)) Then
                    Continue For : End If

                Dim geo As IGH_GeometricGoo
                If (_maintainReferences) Then
                    geo = GH_Convert.ToGeometricGoo(obj.Id)
                Else
                    geo = GH_Convert.ToGeometricGoo(obj.Geometry)
                End If

                ' Inserting by index puts each item at its stored position whatever order the
                ' document returns the objects in.
                _loadedData.Insert(geo, path, i)

            Catch ex As Exception
            End Try

        Next

    End Sub

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
        writer.SetBoolean("MaintainReferences", _maintainReferences)
        Return MyBase.Write(writer)
    End Function
    ''' <summary>
    ''' The flag is reset first so files saved without this entry load with references off.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IReader) As Boolean
        _maintainReferences = False
        reader.TryGetBoolean("MaintainReferences", _maintainReferences)
        Return MyBase.Read(reader)
    End Function
#End Region
End Class

End Namespace
