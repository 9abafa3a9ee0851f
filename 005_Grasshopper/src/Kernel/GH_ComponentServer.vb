' Collects Grasshopper library files, loads them and keeps registries of what they provide:
' document-object proxies, graph types, upgraders, type hints, setting categories and frontends,
' along with library records, aliases and category icons. The public LoadExternalFiles drives the
' main path. ExternalFiles finds and de-duplicates candidate files, and the private overload then
' loads assemblies, user objects and clusters, in that order. Each assembly passes through
' LoadExternalFile, LoadGHA, LoadAssemblyMechanism, LoadPluginAssembly and ParseGHA, whose Load*
' helpers fill the Guid-keyed sorted lists. Errors from these steps gather in one shared list that
' is cleared when a full load starts and reported when it ends. After that first load, an idle
' handler and a folder watcher send newly installed plug-ins and changed user-object files through
' the same helpers and then rebuild the ribbon.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Reflection.Metadata
Imports System.Reflection.PortableExecutable
Imports System.Text
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Graphs
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Ribbon
Imports Rhino
Imports Rhino.Runtime
Imports Rhino.PlugIns

Namespace Grasshopper.Kernel

''' <summary>
''' GH_ComponentServer maintains a list of all assemblies and objects available
''' in the Grasshopper framework.
''' </summary>
Public NotInheritable Class GH_ComponentServer


#Region "library ids"
  ''' <summary>
  ''' The id of the library an assembly is: its Guid attribute, else one derived from its location.
  ''' </summary>
  Public Shared Function Assembly2Guid(ByVal assembly As Assembly) As Guid
    ' The Guid attribute wins only when it is present and its text parses as a Guid; a missing or
    ' malformed attribute falls through to hashing the file location, so such an assembly gets a
    ' different id whenever it is loaded from a different path.
    Dim attribute As System.Runtime.InteropServices.GuidAttribute = assembly.GetCustomAttribute(Of System.Runtime.InteropServices.GuidAttribute)()
    Dim parsed As Guid
    If attribute IsNot Nothing AndAlso Guid.TryParse(attribute.Value, parsed) Then Return parsed
    ' An assembly whose Location is empty ends up with Guid.Empty here, because String2Guid maps
    ' empty text to Guid.Empty.
    Return String2Guid(assembly.Location)
  End Function
  ''' <summary>
  ''' An id derived from a text, the same for the same text (case ignored).
  ''' </summary>
  Public Shared Function String2Guid(ByVal text As String) As Guid
    ' Null and empty text share the single id Guid.Empty rather than a hash, so callers cannot
    ' tell them apart from each other.
    If String.IsNullOrEmpty(text) Then Return Guid.Empty
    Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
      ' MD5 yields exactly 16 bytes, which is the length the Guid byte-array constructor requires.
      ' Upper-casing first makes "c:\lib\a.gha" and "C:\LIB\A.GHA" produce the same id, while any
      ' other difference in the text, such as a different separator, gives a different id.
      Return New Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(text.ToUpperInvariant())))
    End Using
  End Function
#End Region

#Region "instance fields"
  ''' <summary>
  ''' Graph proxies keyed by each graph's GraphTypeID; LoadGraphObject never overwrites an existing
  ''' key, so the first assembly to register a graph id keeps it.
  ''' </summary>
  Private ReadOnly _graphs As New SortedList(Of Guid, GH_GraphProxy)()
  ''' <summary>
  ''' Object proxies keyed by proxy Guid. SortedList keeps the keys ordered, so every enumeration of
  ''' the values runs in Guid order, and IndexOfKey lookups are binary searches. AddProxy replaces
  ''' an entry with the same key, LoadGHUSER refuses one, and LoadDocObject asks the user.
  ''' </summary>
  Private ReadOnly _proxies As New SortedList(Of Guid, IGH_ObjectProxy)()
  ''' <summary>
  ''' Upgraders keyed by the Guid they upgrade from, not by their own id; LoadUpgradeObject keeps at
  ''' most one per source Guid, the one with the highest Version.
  ''' </summary>
  Private ReadOnly _upgraders As New SortedList(Of Guid, IGH_UpgradeObject)()
  ''' <summary>
  ''' Registered libraries in registration order. There is no key, so FindAssembly scans linearly
  ''' and the first record with a matching id wins. AddProxyLibraryInfo rejects duplicate ids, but
  ''' registration through ParseGHA does not check for them.
  ''' </summary>
  Private ReadOnly _assemblies As New List(Of GH_AssemblyInfo)()
  ''' <summary>
  ''' Type hint types are appended as each assembly is parsed and are not de-duplicated. TypeHints
  ''' hands this same list out to callers.
  ''' </summary>
  Private ReadOnly _hints As New List(Of Type)()

  ''' <summary>
  ''' Counts duplicate component Guids met by LoadDocObject. Only Clear resets it, so without a
  ''' Clear it accumulates across loads and reloads.
  ''' </summary>
  Private _discarded As Integer = 0

  ''' <summary>
  ''' Holds a collection of Setting categories which should appear in the settings dialog
  ''' </summary>
  Private _SettingCategories As New List(Of IGH_SettingCategory)()

    ''' <summary>
    ''' Holds a collection of Setting frontends which should appear in the settings dialog
    ''' </summary>
    Private _SettingFrontends As New List(Of IGH_SettingFrontend)()

    ''' <summary>
    ''' Collection of all Rhino PlugIn package identifiers. Updated whenever a Rhino package is installed.
    ''' </summary>
  Private ReadOnly InstalledRhinoPlugIns As New HashSet(Of Guid)()

  ''' <summary>
  ''' Watcher on the default user-object folder. CreateUserDirectoryWatcher disposes any previous
  ''' one first, so at most one exists at a time, and the field is Nothing when the folder did not
  ''' exist.
  ''' </summary>
  Private _userFolderWatcher As GH_FileWatcher

#End Region

#Region "construction"
  ''' <summary>
  ''' Aliases are read from the settings file as soon as the server exists, before any library
  ''' loads. The skin is loaded only when its standard palette is still Nothing, so a second server
  ''' does not reload it.
  ''' </summary>
  Public Sub New()
    Me.LoadAliases()
    If GH_Skin.palette_normal_standard Is Nothing Then
      GH_Skin.LoadSkin()
    End If
  End Sub

  ''' <summary>
  ''' Clears the search results collections.
  ''' </summary>
  Public Sub Clear()
    ' Only the graph, proxy and hint registries and the discard counter are reset; libraries,
    ' upgraders, setting categories, frontends and aliases keep their contents.
    _graphs.Clear()
    _proxies.Clear()
    _hints.Clear()
    _discarded = 0
  End Sub

  ''' <summary>
  ''' Every new library invalidates GH_TypeCache, so cached type lookups made before the assembly
  ''' arrived are rebuilt and can see its types.
  ''' </summary>
  Private Sub AddAssembly(ByVal item As GH_AssemblyInfo)
    _assemblies.Add(item)
    GH_TypeCache.Clear()
  End Sub

#End Region

#Region "standard search functionality"
  ''' <summary>
  ''' Gets the assemblies which contain the majority of Grasshopper objects.
  ''' This list is read-only and can only be updated by adding a grasshopper library
  ''' or GH_AssemblyPriority object.
  ''' </summary>
  Public ReadOnly Property Libraries As ReadOnlyCollection(Of GH_AssemblyInfo)
    Get
      ' The read-only wrapper is a view over the live list rather than a snapshot, so libraries
      ' added later show up through a wrapper obtained earlier.
      Return _assemblies.AsReadOnly()
    End Get
  End Property

  ''' <summary>
  ''' Finds a GH_AssemblyInfo class by its GUID.
  ''' </summary>
  ''' <param name="libraryId"></param>
  ''' <returns></returns>
  Public Function FindAssembly(libraryId As Guid) As GH_AssemblyInfo
    ' Linear scan in registration order; if two records share an id, the earlier one is returned.
    For Each item As GH_AssemblyInfo In _assemblies
      If (item.Id = libraryId) Then Return item
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Obtains a GH_AssemblyInfo object from an ObjectProxy.
  ''' </summary>
  ''' <param name="object"></param>
  ''' <returns></returns>
  Public Function FindAssemblyByObject([object] As IGH_DocumentObject) As GH_AssemblyInfo
    ' A null object gives Nothing; otherwise the search goes from the object's ComponentGuid to
    ' its proxy, then from the proxy's LibraryGuid to the library record.
    If (Not [object] Is Nothing) Then Return Me.FindAssemblyByObject([object].ComponentGuid)
    Return Nothing
  End Function

  ''' <summary>
  ''' Obtains a GH_AssemblyInfo object from an ObjectProxy.
  ''' </summary>
  ''' <param name="objectId"></param>
  ''' <returns></returns>
  Public Function FindAssemblyByObject(objectId As Guid) As GH_AssemblyInfo
    ' Any missing link ends in Nothing: an unregistered component Guid here, or a library id with
    ' no record in FindAssembly.
    Dim proxy As IGH_ObjectProxy = Me.EmitObjectProxy(objectId)
    If (proxy Is Nothing) Then Return Nothing
    Return Me.FindAssembly(proxy.LibraryGuid)
  End Function

  ''' <summary>
  ''' Gets an autocomplete collection with the names of all the visible components in this
  ''' component server.
  ''' </summary>
  Public ReadOnly Property ObjectProxyNames As AutoCompleteStringCollection
    Get
      ' A new collection is built on every read. Hidden proxies are left out, and two proxies with
      ' the same name both add that name.
      Dim Collection As New AutoCompleteStringCollection()
      For Each Proxy As IGH_ObjectProxy In Me._proxies.Values
        If Proxy.Exposure = GH_Exposure.hidden Then Continue For
        Collection.Add(Proxy.Desc.Name)
      Next
      Return Collection
    End Get
  End Property

  ''' <summary>
  ''' Gets a list with all recognised IGH_Object proxies.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  Public ReadOnly Property ObjectProxies As IList(Of IGH_ObjectProxy)
    Get
      ' Copies the values into a new list in Guid key order, so callers can change the list
      ' without touching the registry.
      Dim proxies As New List(Of IGH_ObjectProxy)()
      proxies.AddRange(_proxies.Values)
      Return proxies
    End Get
  End Property

  ''' <summary>
  ''' Gets a list with all recognised IGH_Graph proxies.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  Public ReadOnly Property GraphProxies As IList(Of GH_GraphProxy)
    Get
      Dim proxies As New List(Of GH_GraphProxy)()
      proxies.AddRange(_graphs.Values)
      ' The copy is ordered by GH_GraphProxy's own comparison rather than by graph id.
      proxies.Sort()
      Return proxies
    End Get
  End Property

  ''' <summary>
  ''' Gets a list with all recognised type hints. The hints stored here can be applied to
  ''' all Params in the document.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  Public ReadOnly Property TypeHints As IList(Of Type)
    Get
      ' Hands out the live hint list, so additions or removals made by a caller change what the
      ' server holds.
      Return _hints
    End Get
  End Property

#End Region

#Region "upgrade objects search functionality"
  ''' <summary>
  ''' Gets a list with all recognised IGH_UpgradeObject objects.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  Public ReadOnly Property Upgraders As IList(Of IGH_UpgradeObject)
    Get
      ' Snapshot copy in source-Guid order; changing it does not affect the registered upgraders.
      Dim proxies As New List(Of IGH_UpgradeObject)()
      proxies.AddRange(_upgraders.Values)
      Return proxies
    End Get
  End Property

  ''' <summary>
  ''' Tests if any of the objects in a list of objects is serviced by an upgrader.
  ''' </summary>
  ''' <param name="objs">A list of objects to inspect.</param>
  ''' <returns>True if one of the objects is serviced by an upgrader. False if all objects are stable.</returns>
  Public Function IsUpgrader([objs] As IEnumerable(Of IGH_DocumentObject)) As Boolean
    ' Stops at the first object whose ComponentGuid is a registered upgrade source; an empty
    ' sequence gives False, and each element must be non-null because its ComponentGuid is read.
    For Each obj As IGH_DocumentObject In [objs]
      If _upgraders.ContainsKey(obj.ComponentGuid) Then Return True
    Next
    Return False
  End Function

  ''' <summary>
  ''' Finds an Upgrader based on how a single object proxy.
  ''' </summary>
  ''' <returns>An IGH_UpgradeObject if the object requires upgrading or Nothing if the object is at the very latest version.</returns>
  Public Function FindUpgrader(target As Guid) As IGH_UpgradeObject
    ' One binary search gives the index, which then reads the value directly instead of doing a
    ' second keyed lookup.
    Dim index As Integer = _upgraders.IndexOfKey(target)
    If (index < 0) Then Return Nothing
    Return _upgraders.Values.Item(index)
  End Function

#End Region

#Region "caching"
  ''' <summary>
  ''' Gets the number of GH_ObjectProxies which were discarded during the most recent acquire.
  ''' This happens when two or more libraries register a component with the same Guid.
  ''' </summary>
  Public ReadOnly Property DiscardedProxies As Integer
    Get
      Return _discarded
    End Get
  End Property

  ''' <summary>
  ''' Tests if a certain proxy is in the cache.
  ''' </summary>
  ''' <param name="id">Guid of object proxy to look for.</param>
  ''' <returns>True if the requested proxy is loaded, False otherwise.</returns>
  Public Function IsObjectCached(ByVal id As Guid) As Boolean
    Return _proxies.ContainsKey(id)
  End Function

  ''' <summary>
  ''' Tests if a certain proxy is in the cache.
  ''' </summary>
  ''' <param name="id">Guid of object proxy to look for.</param>
  ''' <returns>True if the requested proxy is loaded, False otherwise.</returns>
  Public Function IsGraphCached(ByVal id As Guid) As Boolean
    Return _graphs.ContainsKey(id)
  End Function

  ''' <summary>
  ''' Tests and removes a proxy with the specified guid from the cache.
  ''' </summary>
  ''' <returns>True if the proxy was found and removed, False if there was no such
  ''' proxy in the cache.</returns>
  Public Function RemoveCachedObject(ByVal id As Guid) As Boolean
    ' SortedList.Remove returns False for an unknown id, which becomes this method's result.
    Return (_proxies.Remove(id))
  End Function

  ''' <summary>
  ''' Removes a proxy with the specified user object file path from the cache.
  ''' </summary>
  Public Function RemoveCachedObject(ByVal userObjectFilePath As String) As Boolean
    ' Stops at the first user-object proxy whose Location matches case-insensitively, so at most
    ' one entry is removed per call. Because the method returns right after RemoveAt, the index
    ' shift that removal causes is never observed.
    For i As Integer = 0 To _proxies.Count - 1
      Dim proxy As IGH_ObjectProxy = _proxies.Values(i)
      If proxy.Kind = GH_ObjectType.UserObject AndAlso proxy.Location.Equals(userObjectFilePath, StringComparison.OrdinalIgnoreCase) Then
        _proxies.RemoveAt(i)
        Return True
      End If
    Next
    Return False
  End Function

  ''' <summary>
  ''' Removes all user object proxies whose underlying GHUser files have been removed.
  ''' </summary>
  Public Sub ClearStaleUserObjects()
    ' Ids are gathered first and removed afterwards; removing inside the indexed loop would shift
    ' later entries down and skip some of them.
    Dim staleObjects As New List(Of Guid)()

    For i As Integer = 0 To _proxies.Count - 1
      Dim proxy As IGH_ObjectProxy = _proxies.Values(i)
      ' File.Exists is also False when the path cannot be checked, for example for lack of
      ' permission, so such proxies are treated as stale too.
      If proxy.Kind = GH_ObjectType.UserObject AndAlso Not File.Exists(proxy.Location) Then staleObjects.Add(proxy.Guid)
    Next

    For Each id As Guid In staleObjects
      _proxies.Remove(id)
    Next
  End Sub

  ''' <summary>
  ''' Tests and removes a graph with the specified guid from the cache.
  ''' </summary>
  ''' <returns>True if the graph was found and removed, False if there was no such
  ''' graph in the cache.</returns>
  Public Function RemoveCachedGraph(ByVal id As Guid) As Boolean
    Return (_graphs.Remove(id))
  End Function

  ''' <summary>
  ''' Gets a collection of this GH_ComponentServer Setting Categories
  ''' </summary>
  Friend ReadOnly Property SettingCategories() As List(Of IGH_SettingCategory)
    Get
      Return _SettingCategories
    End Get
  End Property

  ''' <summary>
  ''' Gets a collection of this GH_ComponentServer settings frontends
  ''' </summary>
  Friend ReadOnly Property SettingFrontends() As List(Of IGH_SettingFrontend)
    Get
      Return _SettingFrontends
    End Get
  End Property


#End Region

#Region "Instantiation methods"
  ''' <summary>
  ''' Creates a new Grasshopper object of a specific Guid.
  ''' </summary>
  ''' <param name="id"></param>
  ''' <returns>An instance of a GH_Component object or any other IGH_* object.</returns>
  Public Function EmitObjectProxy(id As Guid) As IGH_ObjectProxy
    ' Returns the registered proxy itself, not a new document object. An unknown id gives Nothing.
    Dim index As Integer = _proxies.IndexOfKey(id)
    If (index < 0) Then Return Nothing
    Return _proxies.Values(index)
  End Function

  ''' <summary>
  ''' Gets an object icon from a specific proxy.
  ''' </summary>
  Public Function EmitObjectIcon(id As Guid) As Bitmap
    ' The icon is read from the proxy on each call; an unregistered id gives Nothing.
    Dim index As Integer = _proxies.IndexOfKey(id)
    If (index < 0) Then Return Nothing
    Return _proxies.Values(index).Icon
  End Function

  ''' <summary>
  ''' Creates a new Grasshopper object of a specific Guid.
  ''' </summary>
  ''' <param name="id"></param>
  ''' <returns>An instance of an IGH_* object.</returns>
  Public Function EmitObject(id As Guid) As IGH_DocumentObject
    If _proxies.ContainsKey(id) Then
      ' Each call asks the proxy for a fresh instance, so two calls with the same id return two
      ' separate objects.
      Return _proxies(id).CreateInstance()
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' Creates a new Grasshopper graph object.
  ''' </summary>
  ''' <returns>An instance of a brand new IGH_Graph object.</returns>
  Public Function EmitGraph(id As Guid) As IGH_Graph
    If _graphs.ContainsKey(id) Then
      ' Creates the graph through the stored Type's public parameterless constructor, which
      ' IsPotentialGraphObject required before the type was registered.
      Return Activator.CreateInstance(_graphs(id).Type)
    End If
    Return Nothing
  End Function
#End Region

#Region "User Objects"
  ''' <summary>
  ''' Creates a new user object from template information provided.
  ''' </summary>
  ''' <param name="obj"></param>
  ''' <returns></returns>
  Public Shared Function NewUserObject(ByVal obj As IGH_DocumentObject) As Boolean
    ' Settings under this key remember the choices from the previous user object, so the dialog
    ' opens with the same category, sub-category and flags as last time.
    Dim sets As New GH_SettingsServer("grasshopper_userobject")

    Dim dialog As New GH_UserObjectProperties()
    GH_WindowsFormUtil.CenterFormOnCursor(dialog, True)
    dialog.ObjectIcon = obj.Icon_24x24
    dialog.txtName.Text = obj.Name
    dialog.txtNickName.Text = obj.NickName
    dialog.txtDescription.Text = obj.Description
    ' The literals "User" and "Default" only apply the first time, before any value has been
    ' saved.
    dialog.cmbCategory.Text = sets.GetValue("DefaultCategory", "User")
    dialog.cmbSubCategory.Text = sets.GetValue("DefaultSubCategory", "Default")
    dialog.chkHidden.Checked = sets.GetValue("DefaultHidden", False)
    dialog.chkDropDown.Checked = sets.GetValue("DefaultDropDown", False)

    ' The stored section is clamped to the slider's range of 1 to 7: a stored 0 becomes 1 and a
    ' stored 9 becomes 7.
    Dim section As Integer = sets.GetValue("DefaultSection", 1)
    section = Math.Max(section, 1)
    section = Math.Min(section, 7)
    dialog.SliderSection.Value = section


    ' Show the dialog.
    Dim rc As DialogResult = dialog.ShowDialog(Instances.DocumentEditor)
    ' Anything other than OK returns before any setting is saved or any file written.
    If (rc <> System.Windows.Forms.DialogResult.OK) Then Return False

    ' Defaults are written only after confirmation, so a cancelled dialog leaves the previous
    ' defaults in place.
    sets.SetValue("DefaultCategory", dialog.cmbCategory.Text)
    sets.SetValue("DefaultSubCategory", dialog.cmbSubCategory.Text)
    sets.SetValue("DefaultHidden", dialog.chkHidden.Checked)
    sets.SetValue("DefaultDropDown", dialog.chkDropDown.Checked)
    sets.SetValue("DefaultSection", Convert.ToInt32(dialog.SliderSection.Value))
    sets.WritePersistentSettings()

    ' The new object refers back to its source through BaseGuid, which is the source's
    ' ComponentGuid. Its path is prepared before SetDataFromObject and SaveToFile, so the save has
    ' a destination.
    Dim uo As New GH_UserObject
    uo.Icon = dialog.ObjectIcon
    uo.Exposure = dialog.Exposure
    uo.BaseGuid = obj.ComponentGuid
    uo.Description.CopyFrom(dialog.InstanceDescription)
    uo.CreateDefaultPath(True)
    uo.SetDataFromObject(obj)
    uo.SaveToFile()
    Return True
  End Function
#End Region

#Region "sorting"
  ''' <summary>
  ''' Compares two <see cref="IGH_ObjectProxy"/> instances, 
  ''' taking Exposure into account and using Category, SubCategory and Name
  ''' as fallback.
  ''' </summary>
  Public Shared Function CompareProxies(A As IGH_ObjectProxy, B As IGH_ObjectProxy) As Integer

    ' Nothing sorts before every proxy, and two Nothing values compare equal, which keeps the
    ' ordering consistent for list sorts.
    If (A Is Nothing) Then
      If (B Is Nothing) Then Return 0
      Return -1
    Else
      If (B Is Nothing) Then Return +1
    End If

    ' Hidden proxies go after all visible ones; among themselves they are ordered by name only.
    If (A.Exposure = GH_Exposure.hidden) Then
      If (B.Exposure = GH_Exposure.hidden) Then
        Return A.Desc.Name.CompareTo(B.Desc.Name)
      Else
        Return +1
      End If
    Else
      If (B.Exposure = GH_Exposure.hidden) Then Return -1
    End If

    ' The mask clears the single bit with value &H10000 and keeps all others, so two exposures
    ' that differ only in that bit get the same alignment.
    Dim AlignmentA As Integer = CType(A.Exposure, Integer) And &HFFFEFFFF

    Dim AlignmentB As Integer = CType(B.Exposure, Integer) And &HFFFEFFFF
    Dim HasDropDownA As Boolean = ((A.Exposure And GH_Exposure.dropdown) = GH_Exposure.dropdown)

    Dim HasDropDownB As Boolean = ((B.Exposure And GH_Exposure.dropdown) = GH_Exposure.dropdown)
    ' An alignment of zero becomes 256, so a proxy with no remaining exposure bits sorts after any
    ' alignment below 256; for example, alignments 0 and 2 become 256 and 2, and the second proxy
    ' comes first.
    If (AlignmentA = 0) Then AlignmentA = 256

    If (AlignmentB = 0) Then AlignmentB = 256

    ' With equal alignments, proxies without the dropdown flag come first; when both or neither
    ' have it, the names decide through String.CompareTo, which is culture-sensitive.
    Dim align As Integer = AlignmentA.CompareTo(AlignmentB)
    If (align = 0) Then
      If Not HasDropDownA And HasDropDownB Then
        Return -1
      ElseIf HasDropDownA And Not HasDropDownB Then
        Return +1
      Else
        Return A.Desc.Name.CompareTo(B.Desc.Name)
      End If
    Else
      Return align
    End If

  End Function
#End Region

#Region "rhino plugins"

  Private Sub CreatePlugInWatcher()
    ' Only load all the PlugInInfo record once, then compare with
    ' subsequently installed packages.
    InstalledRhinoPlugIns.UnionWith(Global.Rhino.PlugIns.PlugIn.GetInstalledPlugIns.Keys)
    ' The handler runs on every Rhino idle event from now on, so its first test has to be cheap.
    AddHandler RhinoApp.Idle, AddressOf LoadInstalledPlugIns
  End Sub

  Private Sub LoadInstalledPlugIns(sender As Object, e As EventArgs)

    ' When the installed count equals the number of ids seen, nothing is scanned; only a count
    ' change triggers the full walk.
    If Global.Rhino.PlugIns.PlugIn.InstalledPlugInCount = InstalledRhinoPlugIns.Count Then Return

    Dim contentChanged As Boolean = False

    For Each kvp As KeyValuePair(Of Guid, String) In Global.Rhino.PlugIns.PlugIn.GetInstalledPlugIns
      ' HashSet.Add returns False for an id already seen, so each new plug-in is examined once,
      ' even if a later check in this loop rejects it.
      If Not InstalledRhinoPlugIns.Add(kvp.Key) Then Continue For

      Dim path As String = Global.Rhino.PlugIns.PlugIn.PathFromId(kvp.Key)
      If String.IsNullOrEmpty(path) Then Continue For

      Dim info As PlugInInfo = Global.Rhino.PlugIns.PlugIn.GetPlugInInfo(kvp.Key)
      If info Is Nothing Then Continue For
      If Not info.IsDotNet Then Continue For

      Dim loadLpOk As Boolean = True
      ' Proceeds only when IsLoadProtected returns True with a True out value, as in the
      ' startup scan in ExternalFiles.
      If Not info.IsLoadProtected(loadLpOk) OrElse Not loadLpOk Then Continue For

      ' TryGetBool leaves the value False when the key is missing, so plug-ins with no recorded
      ' Grasshopper reference are skipped.
      Dim dependsOnGH As Boolean = False
      Dim settings As PersistentSettings = PersistentSettings.FromPlugInId(kvp.Key)
      If settings IsNot Nothing Then settings.TryGetBool("AssemblyReference.Grasshopper", dependsOnGH)

      If dependsOnGH = True Then
        ' Or, not OrElse, so each qualifying plug-in is loaded even after an earlier one has
        ' already set the flag. Passing False for one-by-one loading sends it through the
        ' crash-tracking prompt instead.
        contentChanged = contentChanged Or LoadExternalFile(New GH_ExternalFile(path), False)
      End If
    Next

    ' The ribbon is rebuilt once, after all new plug-ins have been processed, and only if at least
    ' one load reported success.
    If contentChanged Then UpdateRibbonUI()
  End Sub
#End Region

#Region "user objects"
  Private Sub CreateUserDirectoryWatcher()

    ' Any existing watcher is disposed first, so repeated calls never leave two watchers raising
    ' events for the same folder.
    DestroyUserDirectoryWatcher()

    Dim uo_dir As String = Folders.DefaultUserObjectFolder
    ' When the folder does not exist, no watcher is created and the field stays Nothing after the
    ' Destroy call above.
    If Not Directory.Exists(uo_dir) Then Return
    ' Only .ghuser files are watched, and every change type goes to UserDirectoryFileEvent.
    _userFolderWatcher = GH_FileWatcher.CreateDirectoryWatcher(uo_dir, "*.ghuser", GH_FileWatcherEvents.All, AddressOf UserDirectoryFileEvent)

  End Sub

  Private Sub DestroyUserDirectoryWatcher()
    ' Returns early when no watcher exists, so Destroy can be called any number of times.
    If _userFolderWatcher Is Nothing Then Return
    _userFolderWatcher.Dispose()
    _userFolderWatcher = Nothing
  End Sub

  Private Sub UserDirectoryFileEvent(ByVal sender As GH_FileWatcher, ByVal path As String, ByVal e As System.IO.WatcherChangeTypes)
    Try
      Select Case (e)
        Case WatcherChangeTypes.Created
          RhinoApp.WriteLine("Grasshopper User Object created: {0}", path)
          ' The file is read before anything is removed, so a file that cannot be read throws into
          ' the Catch below and leaves the existing cache untouched.
          Dim uo As New GH_UserObject(path)
          Dim uop As New GH_UserObjectProxy(uo)

          ' The proxy with the same path is dropped and proxies whose files are gone are cleared.
          ' AddProxy then replaces any entry that still shares the new proxy's Guid.
          RemoveCachedObject(path)
          ClearStaleUserObjects()
          AddProxy(uop)
          UpdateRibbonUI()

        Case WatcherChangeTypes.Deleted
          RhinoApp.WriteLine("Grasshopper User Object removed: {0}", path)
          ' A deletion only removes proxies; there is nothing to add, but the ribbon is still
          ' refreshed so the entry disappears.
          RemoveCachedObject(path)
          ClearStaleUserObjects()
          UpdateRibbonUI()

        Case WatcherChangeTypes.Renamed
          ' A rename is reported with the new path only. Re-running the Created branch adds the
          ' new file, and ClearStaleUserObjects drops the proxy of the old path because that file
          ' no longer exists.
          UserDirectoryFileEvent(sender, path, WatcherChangeTypes.Created)

        Case WatcherChangeTypes.Changed
          ' A content change is handled as a fresh creation, so the proxy is rebuilt from the
          ' rewritten file.
          UserDirectoryFileEvent(sender, path, WatcherChangeTypes.Created)
      End Select
    Catch ex As Exception
      ' The whole exception chain is written to the command line and nothing is rethrown, so a bad
      ' file never propagates an exception back into the watcher.
      RhinoApp.WriteLine("Grasshopper User Object handling threw an exception for: {0}", path)
      Do While ex IsNot Nothing
        RhinoApp.WriteLine("  GH_UserObject exception: {0}", ex.Message)
        ex = ex.InnerException
      Loop
    End Try
  End Sub


#End Region

#Region "Loading of components and data"

#Region "rhino and file path utilities"

  Private Shared ReadOnly Property SchemeName As String
    Get
      Dim scheme_name As String = RhinoApp.SchemeName
      ' Only scheme names carrying the "Scheme: " prefix count. For example, "Scheme: Work" gives
      ' "-Work", while "Scheme: Default" or text without the prefix gives an empty suffix.
      If Not scheme_name.StartsWith("Scheme: ") Then Return String.Empty
      scheme_name = scheme_name.Substring("Scheme: ".Length)
      If scheme_name = "Default" Then Return String.Empty
      Return String.Format("-{0}", scheme_name)
    End Get
  End Property

  Public Shared ReadOnly Property NoLoadExtension() As String
    Get
      ' Dots in the scheme suffix become underscores, so Path.ChangeExtension treats the whole
      ' marker as one extension. For example, ExeVersion 8 with scheme "My.Set" gives
      ' ".no8-My_Set".
      Return String.Format(".no{0}{1}", RhinoApp.ExeVersion, SchemeName.Replace("."c, "_"c))
    End Get
  End Property



#End Region

  Friend Shared Sub SetExternalGHAs(ByVal names As IEnumerable(Of String))
    ' The list is shared by all servers; once set, ExternalFiles keeps only assembly candidates
    ' matching these names.
    _externalGHAPaths = New List(Of String)(names)
  End Sub

#Region "external file loading"
  ''' <summary>
  ''' Nothing means no restriction. SetExternalGHAs replaces the whole list with a copy of the names
  ''' given.
  ''' </summary>
  Private Shared _externalGHAPaths As List(Of String)

  Public Shared Function ExternalFiles(testGrasshopperCollisions As Boolean, ByVal testExternalCollisions As Boolean) As List(Of GH_ExternalFile)

    ' Candidate paths in discovery order; this order becomes the load order of assemblies within
    ' their type pass.
    Dim lFiles As New List(Of String)
    ' All duplicate checks on candidate paths go through this comparer, so they follow its notion
    ' of path equality rather than plain string equality.
    Dim pc As GH_FilePathUtils.FilePathComparer = GH_FilePathUtils.PathComparer


    'Find all addons and check what "load_" extensions are being used.
    Dim PathGhPython As String = Nothing
    Dim PathVRayForGrasshopper As String = Nothing
    ' First source: installed Rhino plug-ins. Each must report load-protection state, be a .NET
    ' plug-in and have persistent settings recording a Grasshopper reference set to True.
    For Each kvp As KeyValuePair(Of Guid, String) In Global.Rhino.PlugIns.PlugIn.GetInstalledPlugIns()
      Dim npi As PlugInInfo = Global.Rhino.PlugIns.PlugIn.GetPlugInInfo(kvp.Key)
      If npi Is Nothing Then Continue For

      Dim load_lp As Boolean = True
      ' IsLoadProtected must succeed and report True through its argument; a plug-in that fails
      ' either test is not a candidate.
      If Not npi.IsLoadProtected(load_lp) Then Continue For
      If Not load_lp Then Continue For

      If Not npi.IsDotNet Then Continue For

      Dim settings As PersistentSettings = PersistentSettings.FromPlugInId(kvp.Key)
      If settings Is Nothing Then Continue For

      Dim dependsOnGH As Boolean = False
      If Not settings.TryGetBool("AssemblyReference.Grasshopper", dependsOnGH) Then Continue For
      If Not dependsOnGH Then Continue For

      ' The plug-in's own file name is used as the path, and it is added only once.
      If lFiles.Contains(npi.FileName, pc) Then Continue For
      lFiles.Add(npi.FileName)
    Next

    'Find all Gha files contained in the folders.
    Dim lFolder As List(Of GH_AssemblyFolderInfo) = Folders.AssemblyFolders
    For Each folder As GH_AssemblyFolderInfo In lFolder
      If Not (Directory.Exists(folder.Folder)) Then Continue For
      ' Second source: .gha files in every configured assembly folder, using each folder's own
      ' search option, so some folders are searched recursively and others are not.
      Dim files As String() = Directory.GetFiles(folder.Folder, "*.gha", folder.SearchOption)
      If (files IsNot Nothing) Then
        For Each file As String In files

          ' One fixed file name is never loaded from the assembly folders, whatever folder it sits
          ' in.
          If pc.Equals(Path.GetFileName(file), "Kangaroo2.gha") Then Continue For

          ' A sibling marker file blocks loading. For "Foo.gha", either "Foo.no8" (with ExeVersion
          ' 8) or "Foo" plus NoLoadExtension does so; the "never" choice in LoadGhaViaTrackingUi
          ' writes the second form.
          If IO.File.Exists(Path.ChangeExtension(file, String.Format(".no{0}", RhinoApp.ExeVersion))) Then Continue For
          If IO.File.Exists(Path.ChangeExtension(file, NoLoadExtension)) Then Continue For

          Dim assembly As AssemblyName = Nothing
          Try
            ' GetAssemblyName reads metadata without loading the assembly and throws for files
            ' that are not valid assemblies; such files are reported as corrupted and skipped.
            assembly = AssemblyName.GetAssemblyName(file)
            ' One assembly name is remembered only when it comes from a user folder, and the last
            ' such copy wins. Copies from other folder types are dropped. The remembered path is
            ' appended after the folder scans.
            If assembly.Name.Equals("GhPython", StringComparison.OrdinalIgnoreCase) Then
              If (folder.Type = GH_AssemblyFolderType.UserFolder) Then PathGhPython = file
              Continue For
            End If
          Catch ex As Exception
            RhinoApp.WriteLine("Grasshopper plugin " & Path.GetFileName(file) & " has been corrupted and cannot be loaded.")
            Continue For
          End Try
          ' Another assembly name is remembered from any folder type, last copy wins, and is
          ' likewise appended after the scans rather than in discovery order.
          If assembly.Name.Equals("VRayForGrasshopper", StringComparison.OrdinalIgnoreCase) Then
            PathVRayForGrasshopper = file
          ElseIf Not lFiles.Contains(file, pc) Then
            lFiles.Add(file)
          End If
        Next
      End If
      ' The search for stray Grasshopper.dll copies runs only when the caller asks for collision
      ' testing, and it runs per assembly folder.
      If Not testGrasshopperCollisions Then Continue For

      Dim lGrasshopper As String() = Directory.GetFiles(folder.Folder, "Grasshopper.dll", folder.SearchOption)
      If lGrasshopper Is Nothing Then Continue For
      If lGrasshopper.Length = 0 Then Continue For

      ' Any Grasshopper.dll whose path differs from the calling assembly's location shows one
      ' modal warning per copy; the copies are reported but not removed.
      Dim pathGH As String = Assembly.GetCallingAssembly().Location
      For Each G As String In lGrasshopper
        If G.Equals(pathGH, StringComparison.OrdinalIgnoreCase) Then Continue For
        Dim df As New GH_KernelAssemblyCopyLocalWarning()
        GH_WindowsFormUtil.CenterFormOnScreen(df, True)
        df.txtFilePath.Text = G
        df.ShowDialog(Win32.MainRhinoWindow())
      Next
    Next


    ' The two remembered paths go after all folder results, so they load after every other
    ' assembly found in the folders.
    If PathGhPython IsNot Nothing Then
      lFiles.Add(PathGhPython)
    End If

    If (PathVRayForGrasshopper IsNot Nothing) Then
      lFiles.Add(PathVRayForGrasshopper)
    End If



    ' With an explicit list, candidates are rebuilt in list order, taking for each name the first
    ' path that ends with it, case-insensitively. For example, names {"A.gha"} and paths
    ' {"x\A.gha", "y\A.gha"} keep only "x\A.gha"; unmatched names add nothing.
    If _externalGHAPaths IsNot Nothing Then
      Dim lExternals As List(Of String) = lFiles
      lFiles = New List(Of String)
      For Each candidate As String In _externalGHAPaths
        For Each f As String In lExternals
          If Not f.EndsWith(candidate, StringComparison.OrdinalIgnoreCase) Then Continue For
          lFiles.Add(f)
          Exit For
        Next
      Next
    End If

    ' Paths from the GRASSHOPPER_PLUGINS variable are split on ';', and only existing files not
    ' already listed are added. Since this happens after the explicit-list filter, these paths are
    ' never removed by it.
    Dim grasshopperPluginsEnvar = Environment.GetEnvironmentVariable("GRASSHOPPER_PLUGINS")
    If Not String.IsNullOrEmpty(grasshopperPluginsEnvar) Then
      For Each path In grasshopperPluginsEnvar.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
        If File.Exists(path) AndAlso Not lFiles.Contains(path, pc) Then lFiles.Add(path)
      Next
    End If

    ' User objects are found recursively in every user-object folder and are also added after the
    ' filter above.
    Dim lUser As List(Of String) = Folders.UserObjectFolders
    For Each folder As String In lUser
      If Not (Directory.Exists(folder)) Then Continue For
      Dim files As String() = Directory.GetFiles(folder, "*.ghuser", SearchOption.AllDirectories)
      If ((files Is Nothing)) Then Continue For
      For Each file As String In files
        If lFiles.Contains(file, pc) Then Continue For
        lFiles.Add(file)
      Next
    Next

    ' Cluster files are gathered the same way, recursively and without duplicates.
    Dim lCluster As List(Of String) = Folders.ClusterFolders
    For Each folder As String In lCluster
      If Not (Directory.Exists(folder)) Then Continue For
      Dim files As String() = Directory.GetFiles(folder, "*.ghcluster", SearchOption.AllDirectories)
      If ((files Is Nothing)) Then Continue For
      For Each file As String In files
        If lFiles.Contains(file, pc) Then Continue For
        lFiles.Add(file)
      Next
    Next

    ' A non-public static method on the Rhino PlugIn type is found by reflection and invoked with
    ' no target object.
    Dim lMakeFile = GetType(Global.Rhino.PlugIns.PlugIn).GetMethod("GetMultiTargetPath", BindingFlags.NonPublic Or BindingFlags.Static)
    Dim lExternalFiles As New List(Of GH_ExternalFile)
    For Each file As String In lFiles
      Dim mf As String = CType(lMakeFile.Invoke(Nothing, New Object() {file}), String)
      ' A file is kept only when the method returns Nothing or the same path; any different path
      ' means the file is skipped.
      If mf IsNot Nothing AndAlso mf <> file Then Continue For
      lExternalFiles.Add(New GH_ExternalFile(file))
    Next
    For i As Integer = 0 To lExternalFiles.Count - 1
      ' Only the first file whose path contains the fixed fragment and lies outside the plugin
      ' folder is removed; Exit For stops after one removal.
      If Not lExternalFiles(i).FilePath.Contains("ShapeMap") Then Continue For
      If lExternalFiles(i).FilePath.StartsWith(Folders.PluginFolder) Then Continue For
      lExternalFiles.RemoveAt(i)
      Exit For
    Next


    ' Without collision testing, the list is returned exactly as discovered.
    If Not testExternalCollisions Then
      Return lExternalFiles
    End If

    ' n is the last valid index and shrinks as entries are removed. The For bounds below are fixed
    ' when each loop starts, so the guards inside check n again to stop early.
    Dim n As Integer = lExternalFiles.Count - 1

    'First, test against identical files, i.e. autocad mapped network share.
    'Not fool proof, but it will get most coincidentally loaded files.
    For i As Integer = 0 To n - 1

      If i >= n Then Exit For

      For q As Integer = i + 1 To n

        If q > n Then Exit For

        ' Byte-identical files, for example the same file reached through two mapped paths,
        ' trigger a dialog. Code 1 keeps the first file, code 2 keeps the second, and any other
        ' code drops both.
        If lExternalFiles(i).IsIdenticalTo(lExternalFiles(q)) Then
          Dim cdf As New GH_ExternalFileConflictDialog()

          cdf.InfoLabel.Text = "Grasshopper has found two identical files. Only one of these can be loaded. " &
                            "You can either choose to load one of these files this time and be confronted with this message again the " &
                            "next time Grasshopper starts, or you can choose to delete one of them now."
          cdf.FilePathA = lExternalFiles(i).FilePath
          cdf.FilePathB = lExternalFiles(q).FilePath
          GH_WindowsFormUtil.CenterFormOnScreen(cdf, True)
          cdf.ShowDialog(Win32.MainRhinoWindow())
          Select Case cdf.LoadFileCode
            Case 1
              lExternalFiles.RemoveAt(q)
              n -= 1
            Case 2
              lExternalFiles.RemoveAt(i)
              n -= 1
            Case Else
              ' Index q is removed before i; since q is greater than i, removing it first leaves i
              ' pointing at the same entry.
              lExternalFiles.RemoveAt(q)
              lExternalFiles.RemoveAt(i)
              n -= 2
          End Select
        End If
      Next
    Next

    ' The current-user and all-users package install folders, used below to recognise copies that
    ' came from packages.
    Dim pkf_user As String = HostUtils.AutoInstallPlugInFolder(True)
    Dim pkf_allUsers As String = HostUtils.AutoInstallPlugInFolder(False)

    n = lExternalFiles.Count - 1
    For i As Integer = 0 To n - 1
      If i >= n Then Exit For
      ' The second pass compares only assemblies, and only those whose file names match ordinally,
      ' so differences in case count as different names.
      If lExternalFiles(i).FileType <> GH_ExternalFileType.Assembly Then Continue For
      For q As Integer = i + 1 To n
        If q > n Then Exit For
        If lExternalFiles(q).FileType <> GH_ExternalFileType.Assembly Then Continue For

        Dim fnA As String = lExternalFiles(i).FileName
        Dim fnB As String = lExternalFiles(q).FileName
        If fnA.Equals(fnB, StringComparison.Ordinal) Then

          Dim test As Integer = 1
          ' A copy counts as a package copy when its path starts with either install folder, and
          ' as a default-folder copy when it lies in the default assembly folder.
          Dim sourceA As Boolean = lExternalFiles(i).FilePath.StartsWith(pkf_user) Or lExternalFiles(i).FilePath.StartsWith(pkf_allUsers)
          Dim sourceB As Boolean = lExternalFiles(q).FilePath.StartsWith(pkf_user) Or lExternalFiles(q).FilePath.StartsWith(pkf_allUsers)

          Dim IsGhA As Boolean = lExternalFiles(i).FilePath.StartsWith(Folders.DefaultAssemblyFolder)
          Dim IsGhB As Boolean = lExternalFiles(q).FilePath.StartsWith(Folders.DefaultAssemblyFolder)
          ' When one copy is a package copy and the other is in the default folder, the package
          ' copy is kept: test 1 keeps the first and 2 keeps the second.
          If (sourceA And IsGhB) Or (sourceB And IsGhA) Then
            If sourceB Then test = 2
          ElseIf RhinoApp.IsRunningHeadless Then
            Dim fiA As FileVersionInfo = FileVersionInfo.GetVersionInfo(lExternalFiles(i).FilePath)
            Dim fiB As FileVersionInfo = FileVersionInfo.GetVersionInfo(lExternalFiles(q).FilePath)
            If fiA.FileVersion.Equals(fiB.FileVersion) Then
              Dim dA As Date = File.GetLastWriteTime(lExternalFiles(i).FilePath)
              Dim dB As Date = File.GetLastWriteTime(lExternalFiles(q).FilePath)
              If dA.CompareTo(dB) < 0 Then
                test = 2
              End If
            Else
              Dim vA As Version = New Version(fiA.FileVersion)
              Dim vB As Version = New Version(fiB.FileVersion)
              If vA.CompareTo(vB) < 0 Then
                test = 2
              End If
            End If
          Else
            ' Interactive runs let the user choose with the same three codes as the identical-file
            ' dialog.
            Dim cdf As New GH_ExternalFileConflictDialog()
            cdf.InfoLabel.Text = "Grasshopper has found two different files with" &
                                 " the same name. It is technically possible that they represent " &
                                 "two different files entirely but it is more likely they are " &
                                 "two different versions of the same file."
            cdf.FilePathA = lExternalFiles(i).FilePath
            cdf.FilePathB = lExternalFiles(q).FilePath
            GH_WindowsFormUtil.CenterFormOnScreen(cdf, True)
            cdf.ShowDialog(Win32.MainRhinoWindow())
            test = cdf.LoadFileCode
          End If

          Select Case test
            Case 1
              lExternalFiles.RemoveAt(q)
              n -= 1
            ' After removing entry i, i is decremented and the inner loop exited, so the outer
            ' Next lands on the same index again and the entry that moved into it is compared
            ' afresh. For example, with [X, Y, Z] and X dropped, Y is then compared with Z.
            Case 2
              lExternalFiles.RemoveAt(i)
              n -= 1
              i -= 1
              Exit For
            Case Else
              ' Both files are dropped, q before i so that index i stays valid, and the same
              ' restart at index i follows.
              lExternalFiles.RemoveAt(q)
              lExternalFiles.RemoveAt(i)
              n -= 2
              i -= 1
              Exit For
          End Select
        End If

      Next
    Next i

    Return lExternalFiles

  End Function

  Public ReadOnly Property IsLoading As Boolean
    Get
      ' True only while the public LoadExternalFiles is running, including any dialogs it shows.
      Return _isLoading
    End Get
  End Property

  Private _isLoading As Boolean

  ''' <summary>
  ''' Finds all external files in known locations and loads them into the Grasshopper framework.
  ''' </summary>
  Public Function LoadExternalFiles(ByVal loadOneByOne As Boolean) As Boolean
    ' The flag is raised before the Try, and the Finally clears it even when loading throws.
    _isLoading = True

    Try
      ' Errors from earlier loads are discarded, so LoadingExceptions afterwards reflects this
      ' load only.
      _errors.Clear()

      ' Add all asssembly folders to assemblyresolver.
      Dim allFiles As List(Of GH_ExternalFile) = ExternalFiles(True, True)
      ' Every candidate's folder is registered with the resolver before any assembly loads, so
      ' dependencies kept beside a library can be found during its load.
      For Each file In allFiles
        AssemblyResolver.AddSearchFolder(System.IO.Path.GetDirectoryName(file.FilePath))
      Next

      ' Then parse the assemblies.
      Dim loadSuccess As Boolean = LoadExternalFiles(allFiles, loadOneByOne)

      ' Both watchers start only after a load that did not throw; when an exception is caught
      ' below, neither is created.
      CreatePlugInWatcher()
      CreateUserDirectoryWatcher()

      Return loadSuccess

    Catch ex As Exception
      ' Any exception escaping discovery or loading is reported through Tracing.Assert, and the
      ' method returns False.
      Tracing.Assert(New Guid("{DB846826-BE56-4b94-B733-826CF1D896BF}"), "External file loading failed. Grasshopper may not run correctly after this.", ex)
      Return False
    Finally
      _isLoading = False
    End Try
  End Function

  Private Function LoadExternalFiles(ByVal files As List(Of GH_ExternalFile), loadOneByOne As Boolean) As Boolean

    ' The banner is created only when auto-show is on and the run is not headless. Creating it
    ' also creates _progress, which decides below which progress display receives the steps.
    If (Instances.AutoShowBanner AndAlso RhinoProgressMeter.IsHeadless = False) Then CreateLoadingUI()

    Try

      Using cpm As New RhinoProgressMeter

        ' Without the banner, progress goes to Rhino's status-bar meter, or to command-line lines
        ' when headless; with the banner, it goes to the banner's progress dialog.
        If (_progress Is Nothing) Then

          If (RhinoProgressMeter.IsHeadless) Then
            RhinoApp.WriteLine("Grasshopper has started loading all component libraries")
          End If

          ' One step for the core assembly plus one per file. Each of the three passes below steps
          ' once per file of its own type, so the steps used match this total when every file has
          ' one of those three types.
          cpm.StartLoadProgressMeter(1 + files.Count, "Loading Grasshopper core assembly...")
        Else
          _progress.SetMaxSteps(1 + files.Count)
          _progress.SetStep("Loading core assembly...")
        End If

        ' RhinoApp.Wait lets the UI process pending messages so the progress display is drawn
        ' before the long load begins.
        RhinoApp.Wait()

        'Load Kernel assembly to start with.
        Dim ass As Assembly = Assembly.GetAssembly(GetType(Grasshopper.Utility))
        ' The Grasshopper assembly itself is parsed first with the Direct mechanism, so its
        ' components are registered before any library; a library component reusing one of its
        ' Guids then goes through LoadDocObject's conflict handling.
        ParseGHA(ass, ass.Location, GH_LoadingMechanism.Direct)

        ' Assemblies load before user objects and clusters, so user objects built on library
        ' components find those components already registered. The results of individual files are
        ' not checked here.
        For Each file As GH_ExternalFile In files
          If (file.FileType <> GH_ExternalFileType.Assembly) Then Continue For
          If (_progress Is Nothing) Then
            cpm.StepLoadProgressMeter(String.Format("Loading {0} assembly...", file.FileName))
          Else
            _progress.SetStep(String.Format("Loading remote assembly {0}...", file.FileName))
          End If
          LoadExternalFile(file, loadOneByOne)
        Next

        For Each file As GH_ExternalFile In files
          If (file.FileType <> GH_ExternalFileType.UserObject) Then Continue For
          If (_progress Is Nothing) Then
            cpm.StepLoadProgressMeter(String.Format("Loading {0} user object...", file.FileName))
          Else
            _progress.SetStep(String.Format("Loading User Object {0}...", file.FileName))
          End If
          LoadExternalFile(file, loadOneByOne)
        Next

        For Each file As GH_ExternalFile In files
          If (file.FileType <> GH_ExternalFileType.Cluster) Then Continue For
          If (_progress Is Nothing) Then
            cpm.StepLoadProgressMeter(String.Format("Loading {0} cluster...", file.FileName))
          Else
            _progress.SetStep(String.Format("Loading Cluster {0}...", file.FileName))
          End If
          LoadExternalFile(file, loadOneByOne)
        Next

      End Using

      ' Hiding here closes the banner before the discard message appears; the Finally repeats the
      ' call, which does nothing once the fields are Nothing.
      If (Instances.AutoHideBanner) Then DestroyLoadingUI()

      ' The count covers every discard since the last Clear, not just those from this load.
      If (Me.DiscardedProxies > 0) Then
        Dim msg As String = String.Format("{0} objects could not be loaded because of ID conflicts", Me.DiscardedProxies) _
        & Environment.NewLine & "If you load a file which contains data from one of these" _
        & Environment.NewLine & "discarded types, the loading process might fail."

        If (RhinoProgressMeter.IsHeadless) Then
          RhinoApp.WriteLine(msg)
        Else
          MsgBox(msg, MsgBoxStyle.Exclamation, "Grasshopper loading sequence")
        End If

      End If

      ' True means only that no exception escaped; single files that failed to load do not change
      ' the result.
      Return (True)

    Finally
      If (Instances.AutoHideBanner) Then DestroyLoadingUI()

      ' Collected errors are printed as brace-delimited blocks when headless, shown in a browser
      ' dialog when auto-show is on, and otherwise stay available only through LoadingExceptions.
      If (_errors.Count > 0) Then
        If (RhinoProgressMeter.IsHeadless) Then

          For Each err As GH_LoadingException In _errors
            Dim logEntry As New StringBuilder
            logEntry.AppendLine(err.Name)
            logEntry.AppendLine("{")
            logEntry.AppendLine("  " & err.Message)
            logEntry.AppendLine("  " & err.Type)
            logEntry.AppendLine("}")
            RhinoApp.WriteLine(logEntry.ToString)
          Next

        ElseIf (Instances.AutoShowBanner) Then
          Dim errormsg As New GH_LoadingExceptionBrowser()
          errormsg.LoadErrors(_errors)
          GH_WindowsFormUtil.CenterFormOnScreen(errormsg, True)
          errormsg.ShowDialog(Win32.MainRhinoWindow())
        End If
      End If

    End Try

  End Function

  Friend Function LoadExternalFile(ByVal file As GH_ExternalFile, ByVal loadOneByOne As Boolean) As Boolean
    ' Files of any other type return False without any attempt to load them.
    Select Case file.FileType
      Case GH_ExternalFileType.Assembly
        Return LoadGHA(file, loadOneByOne)

      Case GH_ExternalFileType.Cluster
        Return LoadGHCLUSTER(file)

      Case GH_ExternalFileType.UserObject
        Return LoadGHUSER(file)

      Case Else
        Return (False)
    End Select
  End Function

#End Region

  ''' <summary>
  ''' Reloads all COFF assemblies (if any).
  ''' </summary>
  ''' <returns>Reload result.</returns>
  Friend Function ReloadMemoryAssemblies() As List(Of String)
    'Determine what assemblies can be reloaded and dispose them.
    Dim memoryAssemblies As New List(Of GH_AssemblyInfo)
    Dim memoryAssemblyIds As New HashSet(Of Guid)
    ' Walking backwards lets RemoveAt take out in-memory libraries without shifting entries not
    ' yet visited.
    For p = _assemblies.Count - 1 To 0 Step -1
      Dim info As GH_AssemblyInfo = _assemblies(p)
      ' Only libraries loaded from in-memory data are reloaded; directly loaded ones keep their
      ' records and proxies.
      If info.LoadingMechanism <> GH_LoadingMechanism.COFF Then Continue For
      memoryAssemblies.Add(info)
      memoryAssemblyIds.Add(info.Id)
      _assemblies.RemoveAt(p)
    Next

    ' Dead ids are collected first because a SortedList cannot be changed while For Each
    ' enumerates it.
    Dim deadProxies As New HashSet(Of Guid)

    'Remove all loaded proxies that were part of disposed libraries.
    For Each kvp In _proxies
      If memoryAssemblyIds.Contains(kvp.Value.LibraryGuid) Then deadProxies.Add(kvp.Key)
    Next
    For Each gd As Guid In deadProxies
      _proxies.Remove(gd)
      ' The same id is also removed from the upgraders, whose keys are source Guids, so an
      ' upgrader keyed by a dead proxy's Guid goes too. Graphs, hints and settings entries stay
      ' registered.
      _upgraders.Remove(gd)
    Next

    'Reload fresh instances of the assemblies we just disposed.
    Dim report As New List(Of String)
    For Each info As GH_AssemblyInfo In memoryAssemblies
      ' A library without a stored location cannot be read again, so it is only reported.
      If String.IsNullOrWhiteSpace(info.Location) Then
        report.Add($"Assembly: {info.AssemblyName}[{info.AssemblyVersion}] was not associated with a file path.")
        Continue For
      End If
      Try
        Dim asm As Assembly = Nothing
        Using fs As FileStream = File.OpenRead(info.Location)
          ' LeaveOpen keeps the file stream usable after the PE reader is disposed, because the
          ' stream is rewound and loaded afterwards.
          Using pe As New PEReader(fs, PEStreamOptions.LeaveOpen)
            ' The file must have a CLI header, be IL-only and reference a compatible Grasshopper;
            ' any failure adds a report line. Continue For still disposes both Using blocks.
            If pe.PEHeaders.CorHeader Is Nothing Then
              report.Add($"Assembly: {info.Location} could not be loaded as a .NET assembly.")
              Continue For
            End If
            If Not pe.PEHeaders.CorHeader.Flags.HasFlag(CorFlags.ILOnly) Then
              report.Add($"Assembly: {info.Location} could not be loaded from COFF data.")
              Continue For
            End If
            If Not IsGrasshopperAssembly(pe) Then
              report.Add($"Assembly: {info.Location} is not compatible with this version of Grasshopper.")
              Continue For
            End If
          End Using
          ' The PE reader has moved the stream position, so the stream is rewound before the
          ' assembly bytes are loaded.
          fs.Seek(0, SeekOrigin.Begin)
          asm = HostUtils.LoadAssemblyFromStream(fs)
        End Using

        If asm Is Nothing Then
          report.Add($"Assembly: {info.Location} could not be loaded.")
          Continue For
        End If

        ' Parsing with the in-memory mechanism registers a new library record and proxies for the
        ' freshly loaded assembly.
        Dim reload As GH_AssemblyInfo = ParseGHA(asm, info.Location, GH_LoadingMechanism.COFF)
        If reload Is Nothing Then
          report.Add($"Assembly: {info.Location} could not be parsed.")
        Else
          report.Add($"Assembly: {reload.Name}[{reload.Version}] successfully reloaded from disk.")
        End If

      Catch ex As Exception
        ' An exception for one library becomes a report line, and the remaining libraries are
        ' still reloaded.
        report.Add($"Assembly: {info.Location} threw an unexpected exception: {ex.Message}")
      End Try
    Next

    Dim doc_editor = Instances.DocumentEditor
    If doc_editor IsNot Nothing Then
      ' The ribbon is rebuilt once, after all reloads, so it shows the new proxies.
      doc_editor.Ribbon.PopulateRibbon()
    End If

    Return report
  End Function

  ''' <summary>
  ''' Loads a single GHA file into the component server.
  ''' </summary>
  ''' <param name="file">Object containing instructions where to find and how to load a GHA file.</param>
  ''' <returns></returns>
  Private Function LoadGHA(ByVal file As GH_ExternalFile, ByVal loadOneByOne As Boolean) As Boolean
    'Test if the file is in the protected list.
    If Not LoadGhaViaLoadProtectionUi(file.FilePath) Then Return False

    'Test if the user wants to load this one in particular.
    If loadOneByOne Then
      ' One-by-one mode replaces the crash-tracking prompt entirely; the two prompts are never
      ' both shown for one file.
      If Not LoadGhaViaLoadOneByOneUi(file.FilePath) Then Return False
    Else
      If Not LoadGhaViaTrackingUi(file.FilePath) Then Return False
    End If

    'Determine the loading mechanism.
    'Return Nothing if it was impossible to load this file.
    Dim mechanism As GH_LoadingMechanism = LoadAssemblyMechanism(file)
    ' Unknown covers non-assembly files, relative paths, files with no CLI header, incompatible
    ' Grasshopper references and read failures; none of these reach the loader.
    If mechanism = GH_LoadingMechanism.Unknown Then Return False

    'At this point, we can load the file.
    Try
      'Register in the plugin load tracker
      PluginLoadTracker.BeginPluginLoad(file.FilePath)
      ' The load is registered with PluginLoadTracker before loading, and the Finally ends it on
      ' every exit path, including early returns. A load that never reaches the Finally leaves the
      ' file tracked, which LoadGhaViaTrackingUi detects on a later run.
      Dim loadedAssembly As Assembly = Nothing

      'Load in Rhino plugins.
      If String.Equals(IO.Path.GetExtension(file.FilePath), ".RHP", System.StringComparison.OrdinalIgnoreCase) Then

        ' The id derived from the path must map back to the same path under the path comparer;
        ' otherwise the file is not loaded.
        Dim pi_id As Guid = Global.Rhino.PlugIns.PlugIn.IdFromPath(file.FilePath)
        If Not GH_FilePathUtils.PathComparer.Equals(Global.Rhino.PlugIns.PlugIn.PathFromId(pi_id), file.FilePath) Then Return False
        ' Recording the id keeps the idle plug-in watcher from handling this plug-in again.
        InstalledRhinoPlugIns.Add(pi_id)

        ' Load the plugin from the Rhino assembly database.
        loadedAssembly = LoadPluginAssembly(file.FilePath, mechanism)
        If loadedAssembly Is Nothing Then Return (False)

        ' Check if GH is explicitly compatible.
        If ParseGHA(loadedAssembly, file.FilePath, mechanism, False) Is Nothing Then
          Dim settings As PersistentSettings = PersistentSettings.FromPlugInId(pi_id)
          If settings IsNot Nothing Then settings.SetBool("AssemblyReference.Grasshopper", False)
          Return False
        End If

        ' Rhino must load the plug-in successfully before its Grasshopper types are registered
        ' below.
        If Not Global.Rhino.PlugIns.PlugIn.LoadPlugIn(pi_id) Then Return False
      Else

        ' A failed compatibility check only records a loading error marked Incompatible; the
        ' assembly is still loaded.
        If CentralSettings.CheckPluginCompatibility Then
          Dim detail As String = Nothing
          If Not Global.Rhino.PlugIns.PlugIn.CheckGrasshopperAssemblyCompatibility(file.FilePath, GetType(Grasshopper.Utility).Assembly.Location, detail) Then
            Dim ex As New GH_LoadingException($"Library: {System.IO.Path.GetFileName(file.FilePath)}", detail, "Incompatible")
            _errors.Add(ex)
          End If
        End If

        'Load standard .NET components as usual.
        loadedAssembly = LoadPluginAssembly(file.FilePath, mechanism)
        If loadedAssembly Is Nothing Then Return (False)
      End If

      'Parse the components.
      ParseGHA(loadedAssembly, file.FilePath, mechanism)

      Return (True)
    Catch ex1 As BadImageFormatException
      ' Bad image formats get a dedicated message suggesting the in-memory loading option, and the
      ' file is not loaded.
      RhinoApp.WriteLine("An error occured during assembly loading:")
      RhinoApp.WriteLine("  Path: {0}", file.FilePath)
      RhinoApp.WriteLine("-----------------------------------------------------------")
      RhinoApp.WriteLine("The file is either damaged or has been made with")
      RhinoApp.WriteLine("a newer version of .NET than Grasshopper itself.")
      RhinoApp.WriteLine("You can try toggling the ""Memory Load"" option in the")
      RhinoApp.WriteLine("GrasshopperDeveloperSettings command window, it might help.")
      RhinoApp.WriteLine("-----------------------------------------------------------")
      Return (False)
    Catch ex2 As Exception
      RhinoApp.WriteLine("An error occured during assembly loading:")
      RhinoApp.WriteLine("  Path: {0}", file.FilePath)

      ' Each exception in the inner chain is printed with its type and message.
      Dim ex As Exception = ex2
      Do While ex IsNot Nothing
        RhinoApp.WriteLine("  Exception {0}: ", ex.GetType)
        RhinoApp.WriteLine("  Message: {0}", ex.Message)
        RhinoApp.WriteLine()
        ex = ex.InnerException
      Loop
      Return False
    Finally
      PluginLoadTracker.EndPluginLoad(file.FilePath)
    End Try
  End Function

  Private Function LoadGhaViaLoadProtectionUi(ByVal file As String) As Boolean
    ' Files that are not load-protected pass straight through; protected ones load only after an
    ' OK or Yes answer in the dialog.
    If Not CentralSettings.IsLoadProtected(file) Then Return True

    Dim d As New GH_LoadProtectDialog()
    d.SetAssemblyName(file)

    GH_WindowsFormUtil.CenterFormOnScreen(d, True)
    Dim rs As DialogResult = d.ShowDialog()

    If rs = DialogResult.OK OrElse _
        rs = DialogResult.Yes Then

      Return True
    End If

    Return False
  End Function

  ''' <summary>
  ''' Does not load plugin unless you explicitly ask it to
  ''' </summary>
  ''' <returns></returns>
  Private Function LoadGhaViaLoadOneByOneUi(ByVal file As String) As Boolean
    'Ask the use if we should load this particular file.
    If Rhino.UI.Dialogs.ShowMessage(String.Format("Do you wish to load the {0} plug-in?", file), "One-by-one plug-in loading", Rhino.UI.ShowMessageButton.YesNo, Rhino.UI.ShowMessageIcon.Question) <> Rhino.UI.ShowMessageResult.Yes Then Return False

    'Save the filename in the clipboard...
    Try
      ' Putting the path on the clipboard is best effort; a clipboard failure is ignored and
      ' loading continues.
      Clipboard.SetText(file, TextDataFormat.UnicodeText)
    Catch ex As Exception
    End Try

    Return True
  End Function

  ''' <summary>
  ''' Asks what to do about previous crash on gha load
  ''' </summary>
  ''' <returns></returns>
  Private Function LoadGhaViaTrackingUi(ByVal file As String) As Boolean
    'Test if the plugin was loaded previously, but is not being properly tracked. If so, seek user feedback.
    If Not PluginLoadTracker.IsPluginTracked(file) Then Return True

    'The plugin in question crashed rhino in the previous session. Ask the user what to do.
    Dim crashDlg As Eto.Forms.Dialog(Of Integer) = New Eto.Forms.Dialog(Of Integer)() With {
      .Title = "Potential Plugin Crash Protection",
      .Topmost = True,
      .ShowInTaskbar = False,
      .ClientSize = New Eto.Drawing.Size(300, 250),
      .Padding = New Eto.Drawing.Padding(5)
    }

    'LABEL EXAMPLE
    Dim infoLabel As New Eto.Forms.Label() With {
      .Text = String.Format("We suspect the '{0}' plugin crashed last time you started Grasshopper,", System.IO.Path.GetFileNameWithoutExtension(file)) & " what would you like to do about it?" & System.Environment.NewLine & System.Environment.NewLine & "The plugin file is located at: "
    }

    'MULTILINE WRAPPING TEXT
    Dim filePathTextArea As New Eto.Forms.TextArea() With {
      .Text = file,
      .Wrap = True,
      .Height = 64,
      .ReadOnly = True,
      .BackgroundColor = crashDlg.BackgroundColor,
      .Font = Eto.Drawing.Fonts.Monospace(9.0F)
    }


    'BUTTON
    Dim tryReloadNowButton As New Eto.Forms.Button() With {
      .Text = "Try Again Right Now",
      .ToolTip = "Try to load the plugin anyway."
    }

    'BUTTON
    Dim tryReloadSucceedingButton As New Eto.Forms.Button() With {
      .Text = "Try Again Next Time",
      .ToolTip = "Do not load the plugin now, but try again the next time Grasshopper starts."
    }

    'BUTTON
    Dim ignorePluginButton As New Eto.Forms.Button() With {
      .Text = "Never Try Again",
      .ToolTip = "Ignore this plugin from now on."
    }

    'BUTTON BEHAVIOR
    AddHandler tryReloadNowButton.Click, Sub(sender As Object, args As EventArgs)
                                           ' Each button closes the dialog with its own code: 0
                                           ' loads now, 1 skips for this session, 2 blocks
                                           ' permanently.
                                           crashDlg.Close(0)
                                         End Sub

    AddHandler tryReloadSucceedingButton.Click, Sub(sender As Object, args As EventArgs)
                                                  crashDlg.Close(1)
                                                End Sub

    AddHandler ignorePluginButton.Click, Sub(sender As Object, args As EventArgs)
                                           crashDlg.Close(2)
                                         End Sub

    'CONTAINER
    Dim mainLayout As New Eto.Forms.StackLayout(New Eto.Forms.StackLayoutItem() {
        New Eto.Forms.StackLayoutItem(infoLabel, True),
        filePathTextArea,
        tryReloadNowButton,
        tryReloadSucceedingButton,
        ignorePluginButton}) With {
      .Spacing = 5,
      .Orientation = Eto.Forms.Orientation.Vertical,
      .VerticalContentAlignment = Eto.Forms.VerticalAlignment.Top,
      .HorizontalContentAlignment = Eto.Forms.HorizontalAlignment.Stretch
    }

    'MAIN CONTAINER BACKGROUND
    crashDlg.Content = mainLayout

    'SHOW DIALOG
    Dim result As Integer = crashDlg.ShowModal()

    Select Case result
      Case 0 'Try again right now.
        Return True

      Case 1 'Do not load this time but try again next time.
        ' Ending the tracking entry means the next start will not show this prompt again for the
        ' file.
        PluginLoadTracker.EndPluginLoad(file)
        Return False

      Case 2 'Never load this plugin again.
        ' The marker path swaps the extension for NoLoadExtension: "C:\P\Foo.gha" becomes
        ' "C:\P\Foo" + NoLoadExtension. ExternalFiles skips any file with such a sibling, which
        ' checks only existence, not contents. With no dot, or a dot only at index 0, no marker is
        ' written.
        Dim i As Integer = file.LastIndexOf("."c)
        If i > 0 Then
          Dim output_path As String = file.Substring(0, i) & NoLoadExtension
          Try
            IO.File.WriteAllText(output_path, String.Format("Blocked from within loading UI on {0}", DateTime.Now.ToLongDateString))
          Catch
          End Try
        End If
        Return False

      Case Else
        ' This exception is raised before LoadGHA's Try, so it propagates to LoadGHA's caller.
        Throw New Exception("Unrecognised plugin load tracking code: " & result)
    End Select
  End Function

  ''' <summary>
  ''' True if we ought to load the assembly into the current application domain.
  ''' It is possible that this will return True even if the assembly was loaded previously.
  ''' It is not possible to load the same assembly twice with different content.
  ''' </summary>
  ''' <param name="name"></param>
  ''' <returns></returns>
  Private Function LoadAssemblyUsingCoff(ByVal name As String, ByVal file As String) As Boolean
    'Overriding setting in plug-in itself has highest priority.
    Dim demand As GH_LoadingDemand = CentralSettings.GetLoadMechanism(name)

    'Next, when the file path is not empty, inspect the file for a load preference.
    If (demand = GH_LoadingDemand.None) AndAlso (Not String.IsNullOrEmpty(file)) Then
      demand = GetAssemblyLoadingDemand(file)
    End If

    'Fix the dominated default case.
    If demand = GH_LoadingDemand.None Then demand = GH_LoadingDemand.Default

    'Construct a return value based on the retrieved setting.
    Select Case demand
      Case GH_LoadingDemand.Default
        ' Default and any unlisted demand both defer to the global setting.
        Return Instances.Settings.GetValue("Assemblies:COFF", False)
      Case GH_LoadingDemand.ForceCOFF
        Return True
      Case GH_LoadingDemand.ForceDirect
        Return False
      Case Else
        Return Instances.Settings.GetValue("Assemblies:COFF", False)
    End Select
  End Function

  Private Shared Function GetAssemblyName(pe As PEReader) As AssemblyName
    ' Builds an AssemblyName from metadata alone, without loading the assembly; a nil culture
    ' becomes the invariant culture.
    Dim reader As MetadataReader = pe.GetMetadataReader()
    Dim asmDef As AssemblyDefinition = reader.GetAssemblyDefinition()
    Dim name As String = reader.GetString(asmDef.Name)
    Dim version As Version = asmDef.Version
    Dim culture As String = If(asmDef.Culture.IsNil, Nothing, reader.GetString(asmDef.Culture))
    Dim pubKey As BlobHandle = asmDef.PublicKey
    Dim pubKeyToken As Byte() = If(pubKey.IsNil, Nothing, reader.GetBlobBytes(pubKey))
    Dim assemblyName As AssemblyName = New AssemblyName() With {
      .Name = name,
      .Version = version,
      .CultureInfo = If(culture Is Nothing, CultureInfo.InvariantCulture, New CultureInfo(culture))
    }
    ' The full public key blob is set, not a token, and only when the assembly has one.
    If pubKeyToken IsNot Nothing Then assemblyName.SetPublicKey(pubKeyToken)
    Return assemblyName
  End Function

  ''' <summary>
  ''' True only for an assembly whose metadata references an assembly named exactly "Grasshopper" at
  ''' a version IsAssemblyCompatible accepts. Only the first such reference is used.
  ''' </summary>
  Private Shared Function IsGrasshopperAssembly(pe As PEReader) As Boolean
    If Not pe.HasMetadata Then Return False
    Dim reader As MetadataReader = pe.GetMetadataReader()
    If Not reader.IsAssembly Then Return False

    Dim reference_version As Version = Nothing

    For Each handle As AssemblyReferenceHandle In reader.AssemblyReferences
      Dim assembly_reference As AssemblyReference = reader.GetAssemblyReference(handle)
      If reader.StringComparer.Equals(assembly_reference.Name, "Grasshopper") Then
        reference_version = assembly_reference.Version
        Exit For
      End If
    Next

    If reference_version Is Nothing Then Return False
    ' IsAssemblyCompatible can raise a Tracing.Assert message for newer references, so this check
    ' is not silent.
    Return IsAssemblyCompatible(GetAssemblyName(pe), reference_version)
  End Function

  Private Shared Function HasAssemblyLoadingDemand(pe As PEReader) As Boolean
    ' Checks only whether the loading attribute is present on the assembly; its argument is read
    ' later by GetAssemblyLoadingDemand.
    Dim metadata = pe.GetMetadataReader()
    Dim assemblyDefinition = metadata.GetAssemblyDefinition()
    For Each attributeHandle In assemblyDefinition.GetCustomAttributes()
      Dim attribute = metadata.GetCustomAttribute(attributeHandle)

      ' The name is compared with GH_LoadingAttribute's FullName by exact string equality, so it
      ' has to resolve to the same namespace and name.
      Dim attributeTypeFullName As String = GetAttributeTypeFullName(metadata, attribute.Constructor)

      If GetType(GH_LoadingAttribute).FullName.Equals(attributeTypeFullName) Then
        Return True
      End If
    Next
    Return False
  End Function

  Private Shared Function GetAttributeTypeFullName(reader As MetadataReader, ctor As EntityHandle) As String
    Select Case ctor.Kind
      ' A MethodDefinition constructor means the attribute type is defined in the inspected
      ' assembly; a MemberReference points at a type defined or referenced elsewhere.
      Case HandleKind.MethodDefinition
        Dim methodDef = reader.GetMethodDefinition(CType(ctor, MethodDefinitionHandle))
        Dim typeDef = reader.GetTypeDefinition(methodDef.GetDeclaringType())
        ' The name is built as namespace + "." + name, so a type with no namespace yields a
        ' leading dot.
        Return reader.GetString(typeDef.Namespace) & "." & reader.GetString(typeDef.Name)
      Case HandleKind.MemberReference
        Dim memberRef = reader.GetMemberReference(CType(ctor, MemberReferenceHandle))
        Dim parent = memberRef.Parent
        If parent.Kind = HandleKind.TypeReference Then
          Dim typeRef = reader.GetTypeReference(CType(parent, TypeReferenceHandle))
          Return reader.GetString(typeRef.Namespace) & "." & reader.GetString(typeRef.Name)
        ElseIf parent.Kind = HandleKind.TypeDefinition Then
          Dim typeDef = reader.GetTypeDefinition(CType(parent, TypeDefinitionHandle))
          Return reader.GetString(typeDef.Namespace) & "." & reader.GetString(typeDef.Name)
        End If
      Case Else
        ' Constructors of any other handle kind give Nothing, which never equals the attribute
        ' name.
        Return Nothing
    End Select
    Return Nothing
  End Function

  ''' <summary>
  ''' Figures out the Grasshopper loading mechanism to use for a particular file.
  ''' </summary>
  Private Function LoadAssemblyMechanism(ByVal file As GH_ExternalFile) As GH_LoadingMechanism
    'Infallibly: no meaningful load mechanism can be inferred.
    If file.FileType <> GH_ExternalFileType.Assembly Then Return GH_LoadingMechanism.Unknown

    'Infallibly: we cannot locate this file and then cannot load it.
    If Not GH_FilePathUtils.IsFullyQualifiedPath(file.FilePath) Then Return GH_LoadingMechanism.Unknown

    Try
      'Acquire necessary information from the file.
      Dim isCLR As Boolean = False, demandCoff As Boolean = False

      ' The PE reader takes ownership of the stream, so disposing it closes the file before any
      ' loading happens.
      Using pe As New PEReader(IO.File.OpenRead(file.FilePath))
        If pe.PEHeaders.CorHeader Is Nothing Then Return GH_LoadingMechanism.Unknown
        If Not IsGrasshopperAssembly(pe) Then Return GH_LoadingMechanism.Unknown

        isCLR = pe.PEHeaders.CorHeader.Flags.HasFlag(CorFlags.ILOnly)
        demandCoff = HasAssemblyLoadingDemand(pe)
      End Using

      ' .rhp files that pass the checks always load directly, because Rhino itself loads them.
      If String.Equals(IO.Path.GetExtension(file.FilePath), ".RHP", System.StringComparison.OrdinalIgnoreCase) Then
        Return GH_LoadingMechanism.Direct
      End If

      ' Only IL-only images can use in-memory loading; mixed-mode images always fall back to
      ' Direct.
      If isCLR Then
        'This file wants to be loaded using a COFF trick.
        If LoadAssemblyUsingCoff(file.FileName, If(demandCoff, file.FilePath, Nothing)) Then
          Return GH_LoadingMechanism.COFF
        End If
      End If

      'Default fallback case.
      Return GH_LoadingMechanism.Direct
    Catch
      ' Any exception while inspecting the file makes the file unloadable rather than propagating.
      Return GH_LoadingMechanism.Unknown
    End Try
  End Function

  ''' <summary>
  ''' Loads an assembly using the specified mechanism. If the COFF mechanism throww any error conditions,
  ''' it is modified to GH_LoadingMechanism.Direct.
  ''' </summary>
  ''' <param name="file"></param>
  ''' <param name="mechanism"></param>
  ''' <returns></returns>
  Private Function LoadPluginAssembly(ByVal file As String, ByRef mechanism As GH_LoadingMechanism) As Assembly
    ' Unknown loads nothing, and the caller treats the Nothing result as failure.
    If (mechanism = GH_LoadingMechanism.Unknown) Then Return Nothing

    If (mechanism = GH_LoadingMechanism.COFF) Then
      ' Any exception from the stream load is swallowed and falls through to a direct load. A
      ' stream load that returns Nothing without throwing is returned as is, with no fallback.
      Try
        Using fs As FileStream = IO.File.OpenRead(file)
          Return HostUtils.LoadAssemblyFromStream(fs)
        End Using
      Catch
      End Try
    End If

    ' The ByRef mechanism is updated so the caller records how the assembly was actually loaded.
    mechanism = GH_LoadingMechanism.Direct

    Return HostUtils.LoadAssemblyFrom(file)
  End Function

  ''' <summary>
  ''' Loads a single GHusr file into the component server.
  ''' </summary>
  ''' <param name="file"></param>
  ''' <returns></returns>
  Private Function LoadGHUSER(ByVal file As GH_ExternalFile) As Boolean
    Try
      Dim obj As New GH_UserObject()
      obj.Path = file.FilePath
      obj.ReadFromFile()
      Dim proxy As New GH_UserObjectProxy(obj)
      ' Unlike AddProxy and the folder watcher, which replace, startup loading keeps the first
      ' user object registered for a Guid and rejects later files.
      If (_proxies.ContainsKey(proxy.Guid)) Then ' Guids are not necessarily unique. People could copy/rename existing objects, for instance.
        Return False
      End If
      Return AddProxy(proxy)
    Catch ex As Exception
      ' A failure is logged with its whole exception chain, and the file is reported as not
      ' loaded.
      RhinoApp.WriteLine("An exception occured during GHUSER object loading:")
      RhinoApp.WriteLine("  Path: {0}", file.FilePath)

      Dim exception As Exception = ex
      Do While exception IsNot Nothing
        RhinoApp.WriteLine("  Exception {0}: ", exception.GetType)
        RhinoApp.WriteLine("  Message: {0}", exception.Message)
        RhinoApp.WriteLine()
        exception = exception.InnerException
      Loop
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Loads a single GHcluster file into the component server.
  ''' </summary>
  ''' <param name="file"></param>
  ''' <returns></returns>
  Private Function LoadGHCLUSTER(ByVal file As GH_ExternalFile) As Boolean
    Return False
  End Function

  ''' <summary>
  ''' Inspects assembly attributes for special loading demands.
  ''' </summary>
  ''' <param name="file">COFF/CLR assembly to inspect.</param>
  ''' <returns>Loading demand (possibly Default).</returns>
  Private Function GetAssemblyLoadingDemand(ByVal file As String) As GH_LoadingDemand
    Try
      If Not IO.File.Exists(file) Then Return GH_LoadingDemand.Default

      ' Mono.Cecil reads the metadata without loading the assembly into the process; the custom
      ' resolver handles references met while reading.
      Dim settings As New Mono.Cecil.ReaderParameters(Mono.Cecil.ReadingMode.Immediate)
      settings.AssemblyResolver = New GrasshopperResolver()

      Using ghc As Mono.Cecil.AssemblyDefinition = Mono.Cecil.AssemblyDefinition.ReadAssembly(file, settings)
        If ghc Is Nothing Then Return GH_LoadingDemand.Default

        If Not ghc.HasCustomAttributes Then Return GH_LoadingDemand.Default

        Dim attribs As Mono.Collections.Generic.Collection(Of Mono.Cecil.CustomAttribute) = ghc.CustomAttributes
        If attribs Is Nothing Then Return GH_LoadingDemand.Default

        'Enumerate all custom attributes, search for the correct one.
        For Each r As Mono.Cecil.CustomAttribute In attribs
          ' The attribute is found by substring match on its full type name, so any attribute type
          ' whose name contains that text qualifies.
          If r.AttributeType.FullName.Contains("GH_LoadingAttribute") Then

            'Ok, we've found the attribute we're after now.
            'How did the user constrain the loading mechanism?
            Dim args As Mono.Collections.Generic.Collection(Of Mono.Cecil.CustomAttributeArgument) = r.ConstructorArguments
            If args Is Nothing Then Return GH_LoadingDemand.Default

            'Did the attribute specify a valid constructor? (should always be true).
            If args.Count = 0 Then Return GH_LoadingDemand.Default

            'Test if the right kind of argument was passed.
            For Each v As Mono.Cecil.CustomAttributeArgument In args
              ' The first constructor argument of the loading-demand type that carries an Integer
              ' value decides the result: 1 forces in-memory loading, 2 forces direct loading, and
              ' anything else is Default. Values arriving as other boxed types are skipped.
              If v.Type.FullName.Contains("GH_LoadingDemand") Then

                If TypeOf (v.Value) IsNot Integer Then Continue For

                'At this point, we know that we can cast the object to an Integer.
                Select Case CType(v.Value, Integer)
                  Case 1 : Return GH_LoadingDemand.ForceCOFF
                  Case 2 : Return GH_LoadingDemand.ForceDirect
                  Case Else : Return GH_LoadingDemand.Default
                End Select
              End If
            Next
          End If
        Next
      End Using
      Return GH_LoadingDemand.Default
    Catch ex As Exception
      ' Any failure to read the file counts as having no demand.
      Return GH_LoadingDemand.Default
    End Try
  End Function

  ''' <summary>
  ''' Creates a copy of an external file and places the copy in the /Grasshopper/UserObjects folder.
  ''' </summary>
  ''' <param name="filepath">File to copy.</param>
  ''' <param name="moveOriginalToBin">If true, the original file will be moved to the trash bin.</param>
  ''' <returns>A full path to the destination file.</returns>
  ''' <remarks>The original file will only be copied/moved if its extension is GHA, GHPY or GHUSER.
  ''' If no copy is made, the original file path is returned.</remarks>
  Public Shared Function CopyFileToAppropriateFolder(ByVal filepath As String, ByVal moveOriginalToBin As Boolean) As String
    ' .ghuser files go to the default user-object folder, and .gha and .ghpy files to the default
    ' assembly folder; any other extension returns Nothing, not the original path.
    Dim ext As String = Path.GetExtension(filepath)
    Dim file As String = Path.GetFileNameWithoutExtension(filepath)

    Dim current_folder As String = Path.GetDirectoryName(filepath)

    If ext.Equals(".GHUSER", StringComparison.OrdinalIgnoreCase) Then
      '1. If the current folder is the DefaultUserObjectFolder, then abort.
      If current_folder.Equals(Folders.DefaultUserObjectFolder) Then Return filepath

      ' The destination is built by plain concatenation, so the folder value must already end with
      ' a separator.
      Dim output_path = Folders.DefaultUserObjectFolder & file & ext

      If (output_path.Equals(filepath, StringComparison.OrdinalIgnoreCase)) Then Return (filepath)

      ' The original is sent to the recycle bin only after a successful copy. The destination path
      ' is returned even when the copy failed.
      If CopySafe(filepath, output_path) Then
        If (moveOriginalToBin) Then
          Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(filepath, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin)
        End If
      End If

      Return output_path
    ElseIf ext.Equals(".GHA", StringComparison.OrdinalIgnoreCase) Then
      '1. If the current folder is the DefaultAssemblyFolder, then abort.
      If current_folder.Equals(Folders.DefaultAssemblyFolder) Then Return filepath
      '2. If the current_folder contains a .dll or .RHP file, then abort.
      For Each af In Folders.AssemblyFolders
        ' A .gha already inside any configured assembly folder stays where it is.
        If af.Folder.Equals(current_folder, StringComparison.OrdinalIgnoreCase) Then Return filepath
      Next
      For Each cand As String In Directory.EnumerateFiles(current_folder)
        Dim e As String = Path.GetExtension(cand)
        ' A folder holding .rhp or .dll files also keeps its .gha in place; these extensions are
        ' compared case-sensitively, so ".DLL" does not match.
        If e.Equals(".rhp") Then Return filepath Else If e.Equals(".dll") Then Return filepath
      Next

      Dim output_path = Folders.DefaultAssemblyFolder & file & ext

      If (output_path.Equals(filepath, StringComparison.OrdinalIgnoreCase)) Then Return (filepath)

      If CopySafe(filepath, output_path) Then
        If (moveOriginalToBin) Then
          Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(filepath, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin)
        End If
      End If
      Return output_path
    End If

    If (ext.Equals(".GHPY", StringComparison.OrdinalIgnoreCase)) Then
      '1. If the current folder is the DefaultAssemblyFolder, then abort.
      If current_folder.Equals(Folders.DefaultAssemblyFolder) Then Return filepath

      Dim output_path = Folders.DefaultAssemblyFolder & file & ext

      If (output_path.Equals(filepath, StringComparison.OrdinalIgnoreCase)) Then Return (filepath)

      If CopySafe(filepath, output_path) Then
        If (moveOriginalToBin) Then
          Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(filepath, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin)
        End If
      End If
      Return output_path
    End If

    Return Nothing
  End Function

  Private Shared Function CopySafe(ByVal from As String, ByVal [to] As String) As Boolean
    Try
      ' The whole file is read into memory and written over any existing target; any exception,
      ' from either side, gives False.
      Dim data As Byte() = File.ReadAllBytes(from)
      If (data Is Nothing) Then Return False
      File.WriteAllBytes([to], data)
      Return True

    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Compares assembly name and referenced version to Grasshopper version.
  ''' </summary>
  ''' <param name="assemblyName"></param>
  ''' <param name="referencedVersion"></param>
  ''' <returns></returns>
  Private Shared Function IsAssemblyCompatible(assemblyName As AssemblyName, referencedVersion As Version) As Boolean
    ' The reference is compared with the running Grasshopper version; an equal or older reference
    ' is accepted at once.
    Dim currentVersion As Version = Assembly.GetExecutingAssembly().GetName().Version

    If referencedVersion = currentVersion Then Return True

    If (referencedVersion < currentVersion) Then
      Return True
    End If

    Dim title As String = String.Empty
    Dim message As String = String.Empty
    If (currentVersion.Major = 6) AndAlso (referencedVersion.Major = 1) Then
      Return True
    ElseIf (referencedVersion.Major <> currentVersion.Major) AndAlso Not ((referencedVersion.Major = 1) AndAlso (currentVersion.Major = 6)) Then
      title = "different"
      message = "major version"
    ElseIf (referencedVersion.Minor > currentVersion.Minor) Then
      title = "newer"
      message = "minor version"
    ElseIf (referencedVersion.Minor < currentVersion.Minor) Then
      Return True
    ElseIf (referencedVersion.Build > currentVersion.Build) Then
      title = "newer"
      message = "build"
    ElseIf (referencedVersion.Build < currentVersion.Build) Then
      Return True
    ElseIf (referencedVersion.Revision > currentVersion.Revision) Then
      title = "newer"
      message = "revision"
    ElseIf (referencedVersion.Revision < currentVersion.Revision) Then
      Return True
    Else
      Return True
    End If

    ' The message names the library and both versions; it goes through Tracing.Assert before the
    ' method returns False.
    Dim msg As String = String.Format("The {0} Component Library was build against a {1} {2} of the Grasshopper SDK: {3} Local SDK = {4} {3} Referenced SDK = {5}", assemblyName.Name, title, message, Environment.NewLine, currentVersion.ToString(), referencedVersion.ToString())
    Tracing.Assert(Guid.Empty, msg)
    Return False
  End Function
#End Region

#Region "Parsing of GHA objects"
  '''<summary>
  '''Deterministically parses a .GHA file. Note that this route does not handle 
  '''<see cref="GH_ObjectPriority"/> classes well.
  '''</summary>
  Private Function ParseGHA(ByVal assembly As Assembly, ByVal path As String, ByVal mechanism As GH_LoadingMechanism) As GH_AssemblyInfo
    ' This short form registers what it finds and starts with no conflict choice made.
    Return ParseGHA(assembly, path, mechanism, True)
  End Function

  Private Function ParseGHA(ByVal assembly As Assembly, ByVal path As String, ByVal mechanism As GH_LoadingMechanism, register As Boolean) As GH_AssemblyInfo
    Return ParseGHA(assembly, path, mechanism, GH_GuidConflictSolution.Unset, register)
  End Function

  Private Function ParseGHA(ByVal assembly As Assembly, ByVal path As String, mechanism As GH_LoadingMechanism, conflictSolution As GH_GuidConflictSolution, register As Boolean) As GH_AssemblyInfo
    ' With register False, the method only probes: it returns a stub at the first recognised type
    ' of any kind, or Nothing when there is none, and nothing is instantiated or registered. With
    ' register True it registers the library and everything it provides.
    If (assembly Is Nothing) Then Return (Nothing)

    Dim analysisMessage As String = String.Format("Parsing GHA: {0} [{1}]", path, mechanism)
    Using New RiskyAction(analysisMessage)
      Using New RiskyAction(assembly.FullName)

        'First pass. Get a list of objects.
        Dim exported As Type() = assembly.GetExportedTypes()

        If exported Is Nothing Then Return Nothing
        If (exported.Length = 0) Then Return Nothing

        Dim types As New List(Of Type)(exported.Length)

        'Remove all invalid types.
        For Each v As Type In exported
          If (v Is Nothing) Then Continue For
          If Not v.IsPublic Then Continue For

          ' Only public classes and value types go on to the later passes.
          If v.IsClass OrElse v.IsValueType Then types.Add(v)
        Next
        types.TrimExcess()

        'Second pass, test all types for explicit priority.
        For q As Integer = types.Count - 1 To 0 Step -1
          Dim T As Type = types(q)

          If Not IsPriorityObject(T) Then Continue For

          If Not register Then Return New GH_AssemblyInfoStub(assembly)
          If LoadPriorityObject(T) = GH_LoadingInstruction.Abort Then Return Nothing

          types.RemoveAt(q)
        Next

        'Third pass, load assembly info object.
        Dim i As GH_AssemblyInfo = Nothing

        ' The first assembly-info type, scanning from the end, that yields a usable instance
        ' becomes the library record; each candidate is removed from the list whether it succeeds
        ' or not.
        For q As Integer = types.Count - 1 To 0 Step -1
          Dim T As Type = types(q)
          If Not IsAssemblyInfoObject(T) Then Continue For

          If Not register Then Return New GH_AssemblyInfoStub(assembly)
          types.RemoveAt(q)
          i = LoadAssemblyInfoObject(T)
          If (i IsNot Nothing) Then Exit For
        Next

        'Reset state of assembly info.
        If register Then
          ' When no info type succeeded, a stub stands in. The assembly, path and mechanism fields
          ' are always overwritten, and the library is registered before its objects so their
          ' proxies can refer to it.
          If (i Is Nothing) Then i = New GH_AssemblyInfoStub(assembly)

          i.m_assembly = assembly
          i.m_location = path
          i.m_mechanism = mechanism
          AddAssembly(i)
        End If

        'Third pass. Try to instantiate each object.
        For q As Integer = types.Count - 1 To 0 Step -1
          Dim T As Type = types(q)

          If IsPotentialDocObject(T) Then

            If Not register Then Return New GH_AssemblyInfoStub(assembly)
            ' The conflict choice travels ByRef, so a "replace all" or "skip all" answer applies
            ' to the remaining duplicates of this assembly; each ParseGHA call starts from the
            ' value passed in.
            LoadDocObject(T, i, conflictSolution)
            types.RemoveAt(q)
            Continue For
          End If

          If IsPotentialGraphObject(T) Then
            If Not register Then Return New GH_AssemblyInfoStub(assembly)
            LoadGraphObject(T)
            types.RemoveAt(q)
            Continue For
          End If

          If IsUpgradeObject(T) Then
            If Not register Then Return New GH_AssemblyInfoStub(assembly)
            LoadUpgradeObject(T)
            types.RemoveAt(q)
            Continue For
          End If

          If IsPotentialHintObject(T) Then
            If Not register Then Return New GH_AssemblyInfoStub(assembly)
            LoadHintObject(T)
            types.RemoveAt(q)
            Continue For
          End If

          If IsPotentialSettingCategory(T) Then
            If Not register Then Return New GH_AssemblyInfoStub(assembly)
            LoadSettingCategory(T)
            types.RemoveAt(q)
            Continue For
          End If

          If IsPotentialSettingFrontEnd(T) Then
            If Not register Then Return New GH_AssemblyInfoStub(assembly)
            LoadSettingFrontend(T)
            types.RemoveAt(q)
            Continue For
          End If

        Next

        If Not register Then Return Nothing
        ' The event fires only after all types have been registered, and receives the library
        ' record.
        RaiseEvent GHAFileLoaded(Me, New GH_GHALoadingEventArgs(i))
        Return i

      End Using
    End Using

  End Function

  Public Event GHAFileLoaded(ByVal sender As Object, ByVal e As GH_GHALoadingEventArgs)

  Private Shared Function IsPriorityObject(ByVal T As Type) As Boolean
    ' Like the other Is* predicates here, this accepts only concrete, non-generic classes with a
    ' public parameterless constructor, so Activator.CreateInstance can build them; the predicates
    ' differ only in the base type or interface required.
    If (Not T.IsClass) Then Return False
    If (T.IsAbstract) Then Return False
    If (T.IsGenericTypeDefinition) Then Return False
    If (Not HasEmptyConstructor(T)) Then Return False
    If Not GetType(GH_AssemblyPriority).IsAssignableFrom(T) Then Return False
    Return (True)
  End Function

  Private Shared Function IsAssemblyInfoObject(ByVal T As Type) As Boolean
    If (Not T.IsClass) Then Return False
    If (T.IsAbstract) Then Return False
    If (T.IsGenericTypeDefinition) Then Return False
    If (Not HasEmptyConstructor(T)) Then Return False
    If Not GetType(GH_AssemblyInfo).IsAssignableFrom(T) Then Return False
    Return (True)
  End Function

  Private Shared Function IsUpgradeObject(ByVal T As Type) As Boolean
    If (Not T.IsClass) Then Return False
    If (T.IsAbstract) Then Return False
    If (T.IsGenericTypeDefinition) Then Return False
    If (Not HasEmptyConstructor(T)) Then Return False
    If Not GetType(IGH_UpgradeObject).IsAssignableFrom(T) Then Return False
    Return (True)
  End Function

  Private Shared Function IsPotentialDocObject(ByVal T As Type) As Boolean
    If (Not T.IsClass) Then Return False
    If (T.IsAbstract) Then Return False
    If (T.IsGenericTypeDefinition) Then Return False
    If (Not HasEmptyConstructor(T)) Then Return False
    If Not GetType(IGH_DocumentObject).IsAssignableFrom(T) Then Return False
    Return (True)
  End Function

  Private Shared Function IsPotentialGraphObject(ByVal T As Type) As Boolean
    If (Not T.IsClass) Then Return False
    If (T.IsAbstract) Then Return False
    If (T.IsGenericTypeDefinition) Then Return False
    If (Not HasEmptyConstructor(T)) Then Return False
    If Not GetType(IGH_Graph).IsAssignableFrom(T) Then Return False
    Return (True)
  End Function

  Private Shared Function IsPotentialHintObject(ByVal T As Type) As Boolean
    If (Not T.IsClass) Then Return False
    If (T.IsAbstract) Then Return False
    If (T.IsGenericTypeDefinition) Then Return False
    If (Not HasEmptyConstructor(T)) Then Return False
    If Not GetType(IGH_TypeHint).IsAssignableFrom(T) Then Return False
    Return (True)
  End Function

  Private Shared Function IsPotentialSettingCategory(ByVal T As Type) As Boolean
    If (Not T.IsClass) Then Return False
    If (T.IsAbstract) Then Return False
    If (T.IsGenericTypeDefinition) Then Return False
    If (Not GetType(IGH_SettingCategory).IsAssignableFrom(T)) Then Return False
    If (Not HasEmptyConstructor(T)) Then Return False
    Return (True)
  End Function

  Private Shared Function IsPotentialSettingFrontEnd(ByVal T As Type) As Boolean
    If (Not T.IsClass) Then Return False
    If (T.IsAbstract) Then Return False
    If (T.IsGenericTypeDefinition) Then Return False
    If (Not GetType(IGH_SettingFrontend).IsAssignableFrom(T)) Then Return False
    If (Not HasEmptyConstructor(T)) Then Return False
    Return (True)
  End Function

  Private Shared Function HasEmptyConstructor(ByVal T As Type) As Boolean
    ' GetConstructor with EmptyTypes finds a parameterless instance constructor; a missing or
    ' non-public one rules the type out.
    Dim ctor As ConstructorInfo = T.GetConstructor(Type.EmptyTypes)
    If ctor Is Nothing Then Return False
    If Not ctor.IsPublic Then Return False
    Return (True)
  End Function

  Private Function LoadPriorityObject(ByVal T As Type) As GH_LoadingInstruction
    Try
      ' An exception from construction or from PriorityLoad is recorded and turned into Abort, so
      ' a failing priority object stops its whole assembly from registering.
      Return DirectCast(System.Activator.CreateInstance(T), GH_AssemblyPriority).PriorityLoad()
    Catch ex As Exception
      _errors.Add(New GH_LoadingException(String.Format("Priority: {0}", T.Name), ex))
      Return GH_LoadingInstruction.Abort
    End Try
  End Function

  Private Function LoadAssemblyInfoObject(ByVal T As Type) As GH_AssemblyInfo
    Dim i As GH_AssemblyInfo = Nothing
    Try
      i = TryCast(Activator.CreateInstance(T), GH_AssemblyInfo)
      If (i Is Nothing) Then Return Nothing

      Try
        ' The Id getter is called as a test; an info object whose Id throws is rejected, and
        ' ParseGHA moves on to the next candidate or to the stub.
        Dim id As Guid = i.Id
      Catch ex As Exception
        Return Nothing
      End Try

      Return i

    Catch ex As Exception
      Return Nothing
    End Try

  End Function

#End Region

#Region "Parsing of GH_* assemblies"
  ''' <summary>
  ''' Registers a new GH_ComponentProxy with the server.
  ''' </summary>
  ''' <param name="proxy"></param>
  ''' <returns></returns>
  <EditorBrowsable(EditorBrowsableState.Never)>
  Public Function AddProxy(ByVal proxy As IGH_ObjectProxy) As Boolean
    If (proxy Is Nothing) Then Throw New ArgumentNullException(NameOf(proxy))
    ' The old entry is removed first because SortedList.Add throws on a duplicate key; the net
    ' effect is that the new proxy replaces any earlier one with the same Guid.
    Call RemoveCachedObject(proxy.Guid)
    Call _proxies.Add(proxy.Guid, proxy)
    Return True
  End Function

  ''' <summary>
  ''' Registers a new Library object.
  ''' </summary>
  ''' <returns></returns>
  <EditorBrowsable(EditorBrowsableState.Never)>
  Public Function AddProxyLibraryInfo(ByVal assemblyInfo As GH_AssemblyInfo) As Boolean
    ' A library whose id is already registered raises ArgumentException; an accepted one is always
    ' marked as loaded directly.
    If (_assemblies.FirstOrDefault(Function(x) x.Id.Equals(assemblyInfo.Id)) Is Nothing) Then
      assemblyInfo.m_mechanism = GH_LoadingMechanism.Direct
      AddAssembly(assemblyInfo)
    Else
      Throw New ArgumentException(String.Format("The computed assembly ID for this assembly is: {0} " & Environment.NewLine & "This value is already present.", assemblyInfo.Id))
    End If
    Return True
  End Function


  Private Sub LoadDocObject(ByVal T As Type, ByVal assembly As GH_AssemblyInfo, ByRef conflictSolution As GH_GuidConflictSolution)
    Dim obj As IGH_DocumentObject

    Try
      obj = DirectCast(Activator.CreateInstance(T), IGH_DocumentObject)
    Catch ex As Exception
      ' A construction failure records one loading error per exception in the chain, numbered from
      ' level 1, and the type is skipped.
      Dim e As Exception = ex
      Dim i As Integer = 1

      Do While (e IsNot Nothing)
        _errors.Add(New GH_LoadingException(String.Format("Object: {0} (level {1})", T.Name, i), e))
        e = e.InnerException
        i += 1
      Loop

      Return
    End Try

    Dim prox As New GH_CompiledObjectProxy(obj, assembly)

    ' The discard counter goes up for every duplicate Guid, even when the user then chooses to
    ' replace the existing proxy.
    If (Me.IsObjectCached(prox.Guid)) Then
      _discarded += 1

      'This is a duplicate object. We must try to work out what to do with it.
      ConflictSolutionPrompt(_proxies(prox.Guid), prox, conflictSolution)

      ' Unset (the dialog closed without a choice), Skip and SkipAll keep the existing proxy; any
      ' other answer lets AddProxy replace it.
      Select Case conflictSolution
        Case GH_GuidConflictSolution.Unset, GH_GuidConflictSolution.Skip, GH_GuidConflictSolution.SkipAll
          Return
        Case Else
          'Do nothing.
      End Select
    End If

    AddProxy(prox)
  End Sub

  Private Sub LoadGraphObject(ByVal T As Type)
    ' The graph is instantiated only to read its GraphTypeID; a constructor exception is not
    ' caught here and propagates out of ParseGHA.
    Dim instance As IGH_Graph = DirectCast(Activator.CreateInstance(T), IGH_Graph)
    If Not _graphs.ContainsKey(instance.GraphTypeID) Then
      _graphs.Add(instance.GraphTypeID, New GH_GraphProxy(instance, T))
    End If
  End Sub

  Private Sub LoadHintObject(ByVal T As Type)
    ' Hint types are stored without being instantiated.
    _hints.Add(T)
  End Sub

  Private Sub LoadUpgradeObject(ByVal T As Type)
    ' The upgrader is instantiated to read its source Guid and version; an existing upgrader with
    ' an equal or higher version keeps its place, so on a tie the first one wins.
    Dim obj As IGH_UpgradeObject = DirectCast(Activator.CreateInstance(T), IGH_UpgradeObject)
    Dim target As Guid = obj.UpgradeFrom

    If (_upgraders.ContainsKey(target)) Then
      If (_upgraders(target).Version >= obj.Version) Then Return
      'Respect newer upgraders. Replace the current one by the
      'newly discovered upgrader. Note that an upgrade to version
      'x.y.z in one version of GH could be superseded by different
      'components in different versions (x.y.a) to x.y.z - it is 
      'not enough to do version comparisons.
      _upgraders.Remove(target)
    End If

    _upgraders.Add(obj.UpgradeFrom, obj)
  End Sub

  Private Sub LoadSettingCategory(ByVal T As Type)
    Try

      ' Create an instance of the new IGH_SettingCategory-derived object.
      Dim inst As IGH_SettingCategory = DirectCast(Activator.CreateInstance(T), IGH_SettingCategory)

      ' Check for exact duplicates.
      ' Several Yaks from different developers could be imported, 
      ' each one would reference the same Yak, AND have the same descripiton.
      For Each scat In Me.SettingCategories

        If (scat.Name.Equals(inst.Name, StringComparison.OrdinalIgnoreCase)) Then

          ' Filter out duplicates based on icon.
          If (scat.Icon Is Nothing AndAlso inst.Icon IsNot Nothing) Then
            Me.SettingCategories.Remove(scat)
            Me.SettingCategories.Add(inst)

          End If

          Return
        End If
      Next

      Me.SettingCategories.Add(inst)

    Catch ex As Exception When HostUtils.RunningOnRhinoCore
      ' Only the innermost exception's type and message are logged.
      Dim inner = ex
      While (inner.InnerException IsNot Nothing)
        inner = inner.InnerException
      End While
      RhinoApp.WriteLine($"Failed to create {T.FullName}: {inner.GetType().Name}: {inner.Message}")
      Return
    End Try

  End Sub

  Private Sub LoadSettingFrontend(ByVal T As Type)
    ' Frontends are appended without any duplicate check.
    Dim inst As IGH_SettingFrontend = DirectCast(Activator.CreateInstance(T), IGH_SettingFrontend)
    Me.SettingFrontends.Add(inst)
  End Sub
#End Region

#Region "aliases"
  ''' <summary>
  ''' A flat list of alias and target pairs; one alias text can point at several targets, and one
  ''' target can have several aliases.
  ''' </summary>
  Private ReadOnly _aliases As New List(Of GH_Alias)

  ''' <summary>
  ''' Resets the alias cache. Aliases are cached and preserved between sessions.
  ''' This call clears the aliases that are currently in use forcing a resource reload.
  ''' </summary>
  Public Sub LoadAliases()
    ' Clearing first means a missing or unreadable file leaves the server with no aliases at all.
    _aliases.Clear()

    ' The path is built by concatenation, so the settings folder value must end with a separator.
    Dim path As String = $"{Folders.SettingsFolder}grasshopper_aliases.xml"
    If Not File.Exists(path) Then Return
    Dim chunk As New GH_IO.Serialization.GH_LooseChunk("Aliases")

    Try
      Dim text As String = File.ReadAllText(path)
      chunk.Deserialize_Xml(text)
    Catch ex As Exception
      Return
    End Try

    Dim aliasCount As Integer = 0
    ' A missing Count leaves it at 0, so nothing is read. Each index holds one target and one
    ' packed text that StringToAlias splits into individual aliases.
    chunk.TryGetInt32("Count", aliasCount)
    For i As Integer = 0 To aliasCount - 1

      Dim aliasText As String = String.Empty
      Dim target As Guid = Guid.Empty
      chunk.TryGetString("Alias", i, aliasText)
      chunk.TryGetGuid("Target", i, target)

      ' Entries with empty text or an empty target Guid are skipped.
      If String.IsNullOrEmpty(aliasText) Then Continue For
      If target = Guid.Empty Then Continue For

      Dim aliasarray As String() = GH_Alias.StringToAlias(aliasText)
      If (aliasarray Is Nothing) OrElse (aliasarray.Length = 0) Then Continue For

      For Each a As String In aliasarray
        _aliases.Add(New GH_Alias(a, target))
      Next
    Next

  End Sub

  Public Sub SaveAliases()

    If (_aliases Is Nothing) Then Return

    ' With no aliases, the file is deleted instead of being written empty; failures are ignored.
    If (_aliases.Count = 0) Then
      Try
        File.Delete($"{Folders.SettingsFolder}grasshopper_aliases.xml")
      Catch ex As Exception
      End Try
      Return
    End If

    Dim chunk As New GH_IO.Serialization.GH_LooseChunk("Aliases")
    Dim saveCount As Integer = 0
    ' A copy is consumed round by round. Each round takes the first remaining target, pulls all
    ' its aliases while walking backwards (so they come out in reverse order) and writes one
    ' indexed entry. For example, (a,T1), (b,T2), (c,T1) become entry 0 = T1 with "c" and "a",
    ' entry 1 = T2 with "b", and Count = 2.
    Dim aliasList As New List(Of GH_Alias)(_aliases)

    Do
      If (aliasList.Count = 0) Then
        Exit Do
      End If

      Dim target As Guid = aliasList(0).Target
      Dim aliasArray As New List(Of String)()

      For i As Integer = aliasList.Count - 1 To 0 Step -1
        If (aliasList(i).Target = target) Then
          aliasArray.Add(aliasList(i).Alias)
          aliasList.RemoveAt(i)
        End If
      Next

      ' The first remaining pair always matches its own target, so this guard never skips a round
      ' in practice.
      If (aliasArray.Count = 0) Then
        Continue Do
      End If

      chunk.SetGuid("Target", saveCount, target)
      chunk.SetString("Alias", saveCount, GH_Alias.AliasToString(aliasArray))
      saveCount += 1

    Loop

    chunk.SetInt32("Count", saveCount)

    Try
      ' Write failures are ignored, so the aliases remain only in memory.
      File.WriteAllText($"{Folders.SettingsFolder}grasshopper_aliases.xml", chunk.Serialize_Xml())
    Catch ex As Exception
    End Try
  End Sub

  Public Sub AddAlias([alias] As String, target As Guid)
    ' The packed text is split into aliases; null or empty pieces are skipped, and existing
    ' identical pairs are not checked, so duplicates can build up.
    Dim aliasarray As String() = GH_Alias.StringToAlias([alias])
    If (aliasarray Is Nothing) Then Return

    For Each a As String In aliasarray
      If (a Is Nothing) Then Continue For
      If (a.Length = 0) Then Continue For

      _aliases.Add(New GH_Alias(a, target))
    Next
  End Sub

  Public Sub SetAlias([alias] As String, target As Guid)
    ' All aliases of the target are removed, walking backwards so removals do not shift unvisited
    ' entries. Text that yields no aliases therefore just clears the target.
    For i As Integer = _aliases.Count - 1 To 0 Step -1
      If (_aliases(i).Target = target) Then _aliases.RemoveAt(i)
    Next
    AddAlias([alias], target)
  End Sub

  Public Function GetAlias(target As Guid) As String
    ' The aliases of one target are packed back into one string in list order.
    Dim list As New List(Of String)

    For i As Integer = 0 To _aliases.Count - 1
      If (_aliases(i).Target = target) Then list.Add(_aliases(i).Alias)
    Next

    Return GH_Alias.AliasToString(list)
  End Function

  Public ReadOnly Property Aliases As List(Of String)
    Get
      Dim collection As New List(Of String)
      ' Distinct alias texts compared case-sensitively, so "Box" and "box" both appear.
      For i As Integer = 0 To _aliases.Count - 1
        If (collection.Contains(_aliases(i).Alias)) Then Continue For
        collection.Add(_aliases(i).Alias)
      Next
      Return collection
    End Get

  End Property

  Public Function AliasTargets([alias] As String) As List(Of Guid)
    Dim collection As New List(Of Guid)
    For i As Integer = 0 To _aliases.Count - 1
      ' Matching here ignores case, unlike the Aliases property, and each target is listed once.
      ' The alias text must not be Nothing because Equals is called on it.
      If [alias].Equals(_aliases(i).Alias, StringComparison.OrdinalIgnoreCase) AndAlso Not collection.Contains(_aliases(i).Target) Then collection.Add(_aliases(i).Target)
    Next
    Return collection
  End Function

#End Region

#Region "Obsolete functionality"
  <Obsolete("This property has been replaced by Grasshopper.Folders.DefaultAssemblyFolder")>
  <EditorBrowsable(EditorBrowsableState.Never)>
  Public Shared ReadOnly Property GHA_AppDataDirectory As String
    Get
      Return (Folders.DefaultAssemblyFolder)
    End Get
  End Property

  <Obsolete("This property has been replaced by Grasshopper.Folders.AssemblyFolders")>
  <EditorBrowsable(EditorBrowsableState.Never)>
  Public Shared ReadOnly Property GHA_Directories As List(Of String)
    Get
      Dim collection As New List(Of String)

      For Each dir As GH_AssemblyFolderInfo In Folders.AssemblyFolders
        collection.Add(dir.Folder)
      Next

      Return collection
    End Get
  End Property

  <Obsolete("This property has been replaced by Grasshopper.Folders.GhUserAppDataFolder")>
  <EditorBrowsable(EditorBrowsableState.Never)>
  Public Shared ReadOnly Property GHUser_AppDataDirectory As String
    Get
      Return (Folders.DefaultUserObjectFolder)
    End Get
  End Property

  <Obsolete("This property has been replaced by the ExternalFiles() Shared method")>
  <EditorBrowsable(EditorBrowsableState.Never)>
  Public Shared ReadOnly Property AllAddOns As List(Of String)
    Get
      ' This runs the full discovery with both collision tests, so reading the property can show
      ' dialogs.
      Dim all_files As List(Of GH_ExternalFile) = ExternalFiles(True, True)
      Dim rc As New List(Of String)
      For Each file As GH_ExternalFile In all_files
        rc.Add(file.FilePath)
      Next
      Return rc
    End Get
  End Property

  <Obsolete("This method has been replaced by an overload which takes a single boolean.")>
  Public Function LoadExternalFiles() As Boolean
    Return LoadExternalFiles(False)
  End Function

  <EditorBrowsable(EditorBrowsableState.Never)>
  <Obsolete("This method has been replaced by ParseGHA(Assembly, String, GH_GHALoadingBehaviour)")>
  Private Function ParseGHA(ByVal assembly As Assembly, Optional ByVal path As String = Nothing) As Boolean
    ' Parses with the Unknown mechanism and reduces the result to whether a library record came
    ' back.
    Return ParseGHA(assembly, path, GH_LoadingMechanism.Unknown) IsNot Nothing
  End Function

#End Region

#Region "layout stuff"
  ''' <summary>
  ''' Layout protocol for the palette: the parent sets each entry's corner, and each entry's size
  ''' and bounds are derived from that corner.
  ''' </summary>
  Private Interface IPaletteEntry
    Sub SetUpperLeftCorner(point As Point)
    Sub RenderToContext(graphics As Graphics)
    ReadOnly Property Bounds As Rectangle
    ReadOnly Property Size As Size
  End Interface

  Private Class PaletteContainer
    Implements IPaletteEntry

    ''' <summary>
    ''' The content starts 5 pixels in from the left and 20 pixels down from the top of the
    ''' container's corner.
    ''' </summary>
    Public Const Padding As Integer = 5
    Public Const PaddingTop As Integer = 20

    Private _point As Point
    Private ReadOnly _content As List(Of IPaletteEntry) = New List(Of IPaletteEntry)()

    Public Sub New(name As String)
      Me.Text = name
    End Sub

    Public Sub SetUpperLeftCorner(point As Point) Implements IPaletteEntry.SetUpperLeftCorner
      _point = point
    End Sub

    Public ReadOnly Property Size As Size Implements IPaletteEntry.Size
      Get
        ' The size is the union of the container's corner with every child's bounds, so
        ' LayoutStack or LayoutGrid must run first. For example, with the corner at (0,0) and one
        ' grid row of five 200x26 icons starting at (5,20), the union reaches (1005,46), giving
        ' 1005x46. No right or bottom padding is added.
        Dim box As New Rectangle(_point, New Size(0, 0))
        For Each icon As IPaletteEntry In Me._content
          box = Rectangle.Union(box, icon.Bounds)
        Next
        Return box.Size
      End Get
    End Property

    Public ReadOnly Property Bounds As Rectangle Implements IPaletteEntry.Bounds
      Get
        Return New Rectangle(_point, Me.Size)
      End Get
    End Property

    Public Property Text As String

    Public ReadOnly Property Items As List(Of IPaletteEntry)
      Get
        Return Me._content
      End Get
    End Property

    Public Sub LayoutStack()
      ' Children are stacked top to bottom at a fixed left edge, each one starting where the
      ' previous one's height ends.
      Dim x As Integer = _point.X + Padding
      Dim y As Integer = _point.Y + PaddingTop

      For Each icon As IPaletteEntry In Me._content
        icon.SetUpperLeftCorner(New Point(x, y))
        y += icon.Size.Height
      Next
    End Sub

    ''' <summary>
    ''' Fills rows left to right and wraps after columCount entries, starting the next row at the
    ''' last entry's bottom edge. For example, seven 200x26 icons in five columns sit at x = 5, 205
    ''' … 805 on y = 20, with the last two at y = 46. A count of zero or less wraps after every
    ''' entry, giving one column.
    ''' </summary>
    Public Sub LayoutGrid(ByVal columCount As Integer)
      Dim begin_x As Integer = _point.X + Padding
      Dim begin_y As Integer = _point.Y + PaddingTop

      Dim cur_x As Integer = begin_x
      Dim cur_y As Integer = begin_y

      Dim current_column As Integer = 0
      For Each icon As IPaletteEntry In Me._content
        icon.SetUpperLeftCorner(New Point(cur_x, cur_y))
        cur_x += icon.Size.Width

        current_column += 1
        If (current_column >= columCount) Then
          current_column = 0
          cur_x = begin_x
          cur_y = icon.Bounds.Bottom
        End If
      Next
    End Sub

    Public Sub RenderToContext(graphics As Graphics) Implements IPaletteEntry.RenderToContext
      Dim r As Rectangle = Me.Bounds
      ' The border is inset by 2 pixels before drawing; children are then drawn over it in list
      ' order.
      r.Inflate(-2, -2)
      graphics.DrawRectangle(Pens.Black, r)

      For Each icon As IPaletteEntry In Me._content
        icon.RenderToContext(graphics)
      Next
    End Sub
  End Class

  Private Class PaletteIcon
    Implements IPaletteEntry

    Private _hue As Double = Double.NaN
    Private _point As Point
    Private _proxy As IGH_ObjectProxy

    Public Sub New(objectProxy As IGH_ObjectProxy)
      _proxy = objectProxy
    End Sub

    Public ReadOnly Property Proxy As IGH_ObjectProxy
      Get
        Return _proxy
      End Get
    End Property

    Public Sub SetUpperLeftCorner(point As Point) Implements IPaletteEntry.SetUpperLeftCorner
      _point = point
    End Sub

    Public ReadOnly Property Size As Size Implements IPaletteEntry.Size
      Get
        ' Every icon entry has a fixed size of 200x26, whatever its name length.
        Return New Size(200, 26)
      End Get
    End Property

    Public ReadOnly Property Bounds As Rectangle Implements IPaletteEntry.Bounds
      Get
        Return New Rectangle(_point, Me.Size)
      End Get
    End Property

    Public ReadOnly Property Hue As Double
      Get
        If (Double.IsNaN(_hue)) Then
          _hue = 1.0R
          If (_proxy IsNot Nothing) Then
            Dim ico As Bitmap = _proxy.Icon
          End If
        End If
        Return _hue
      End Get
    End Property

    Public Sub RenderToContext(graphics As Graphics) Implements IPaletteEntry.RenderToContext
      ' The icon fills a square as tall as the entry; the name starts 4 pixels after it, and 4
      ' pixels are left free at the right. For 200x26 bounds, that gives a 26x26 icon and a
      ' 166-pixel-wide text box starting 30 pixels in.
      Dim r = Me.Bounds
      r.Width = r.Height
      GH_GraphicsUtil.RenderIcon(graphics, r, _proxy.Icon)
      r = Me.Bounds
      r.X += r.Height + 4
      r.Width -= r.Height + 8
      graphics.DrawString(_proxy.Desc.Name, GH_FontServer.Standard, Brushes.Black, r, GH_TextRenderingConstants.NearCenter)
    End Sub
  End Class

  Public Function CreateComponentPalette(ByVal style As GH_ComponentPaletteStyle) As Bitmap
    Dim icons As New List(Of PaletteIcon)
    ' Obsolete, hidden and icon-less proxies are left out of the palette.
    For Each obj In ObjectProxies
      If obj.Obsolete Then Continue For
      If obj.Exposure = GH_Exposure.hidden Then Continue For
      If obj.Icon Is Nothing Then Continue For
      icons.Add(New PaletteIcon(obj))
    Next

    Select Case style
      Case GH_ComponentPaletteStyle.Alphabetical
        CollectAlphabeticalContainers(icons)
      Case GH_ComponentPaletteStyle.TabPanel

      Case GH_ComponentPaletteStyle.Hue

    End Select

    Return Nothing

  End Function

  Private Function AlphabeticalComparer(A As PaletteIcon, B As PaletteIcon) As Integer
    ' Names are compared with String.CompareTo, which is culture-sensitive.
    Return A.Proxy.Desc.Name.CompareTo(B.Proxy.Desc.Name)
  End Function

  Private Function CollectAlphabeticalContainers(objects As List(Of PaletteIcon)) As List(Of PaletteContainer)
    ' Sorting ascending and then reversing leaves the list descending, so the backward scan in
    ' each letter pass picks items in ascending order, and RemoveAt during that scan does not
    ' shift unvisited items.
    objects.Sort(AddressOf AlphabeticalComparer)
    objects.Reverse()

    Dim containers As New List(Of PaletteContainer)
    Dim letters As Char() = "ABCDEFGHIJKLMNOPQRSTUVWXYZ".ToCharArray()

    Dim i As Integer
    For Each L As Char In letters
      ' Each capital letter gets its own container, titled for example "Aa - Az"; letters with no
      ' matching names get no container.
      Dim container As New PaletteContainer(String.Format("{0}a - {0}z", L))
      For i = objects.Count - 1 To 0 Step -1
        ' The match is case-sensitive on the first character, so names starting with a lowercase
        ' letter, a digit or a symbol stay in the list for the final container.
        If Not objects(i).Proxy.Desc.Name.StartsWith(L) Then Continue For
        container.Items.Add(objects(i))
        objects.RemoveAt(i)
      Next
      If container.Items.Count > 0 Then containers.Add(container)
    Next

    If objects.Count > 0 Then
      Dim unlettered As New PaletteContainer(("??????"))
      ' The leftovers are still in descending order and are reversed back to ascending before
      ' being added.
      objects.Reverse()
      unlettered.Items.AddRange(objects)
      containers.Add(unlettered)
    End If

    For Each pc As PaletteContainer In containers
      ' Every container is laid out as a five-column grid from its default corner.
      pc.LayoutGrid(5)
    Next

    Return containers
  End Function
#End Region

#Region "fault finding"

  ''' <summary>
  ''' Orders hits by ascending weight; on a tie, the longer name sorts first. For example, with
  ''' equal weights, "Area" (4 letters) sorts before "Box" (3).
  ''' </summary>
  Private Class HitIndex
    Implements IComparable(Of HitIndex)

    Public ReadOnly Index As Integer
    Public ReadOnly Name As String
    Public Weight As Double

    Public Sub New(itemIndex As Integer, itemName As String)
      Index = itemIndex
      Name = itemName
      Weight = 0.0R
    End Sub

    Public Function CompareTo(other As HitIndex) As Integer Implements IComparable(Of HitIndex).CompareTo
      Dim rc As Integer = Weight.CompareTo(other.Weight)
      If rc = 0 Then rc = other.Name.Length.CompareTo(Name.Length)
      Return rc
    End Function
  End Class

  ''' <summary>
  ''' Tries to find the requested object within the collection.
  ''' The method attempts to find matching object based on their GUID first.
  ''' If this lookup fails, then the Names are used.
  ''' </summary>
  ''' <param name="terms">List of terms to look for.</param>
  ''' <param name="maximumResults">Maximum number of results to return.</param>
  ''' <param name="results">An array of matching proxies.</param>
  ''' <param name="resultWeights">An array of weights for the matching proxies.</param>
  ''' <returns>The number of objects found, which is no larger than maximumResults.</returns>
  Public Function FindObjects(terms As String(), maximumResults As Integer, ByRef results As IGH_ObjectProxy(), ByRef resultWeights As Double()) As Integer

    ' A null array throws; an empty array returns 0 without touching results or resultWeights, so
    ' the caller's values stay as they were.
    If (terms Is Nothing) Then Throw New ArgumentNullException(NameOf(terms))
    If (terms.Length = 0) Then Return 0

    Dim incHidden As Boolean = False 'Decides whether or not to include hidden matches.
    Dim optCore As Boolean = True 'Decides whether or not to only include core library matches.

    Dim lTrimmed As New List(Of String)

    For Each cand As String In terms
      If (cand Is Nothing) Then Continue For
      cand = cand.Trim()
      If (cand.Length = 0) Then Continue For

      ' A leading '#' includes hidden proxies. Because '#' is checked before '!', "#!box" sets
      ' both options, while "!#box" sets only the '!' option and leaves "#box" as the term.
      If cand.StartsWith("#", StringComparison.Ordinal) Then
        incHidden = True
        If cand.Length = 1 Then Continue For
        cand = cand.Substring(1)
      End If

      ' A leading '!' switches on the filter below, which keeps only proxies from core libraries.
      If cand.StartsWith("!", StringComparison.Ordinal) Then
        optCore = False
        If cand.Length = 1 Then Continue For
        cand = cand.Substring(1)
      End If

      lTrimmed.Add(cand)
    Next

    terms = lTrimmed.ToArray()
    ' When every term was blank or only a prefix, nothing is searched.
    If (terms.Length = 0) Then Return 0

    Dim lHits As New List(Of IGH_ObjectProxy)
    Dim lHitWeights As New List(Of Double)
    Dim pOut As IGH_ObjectProxy()
    Dim qOut As Double()

    For Each proxy As IGH_ObjectProxy In _proxies.Values
      If Not incHidden Then
        If proxy.Exposure = GH_Exposure.hidden Then
          Continue For
        End If
      End If

      ' Each proxy's library is resolved by Guid; proxies without a library record, or from a
      ' library that is not a core library, are dropped.
      If Not optCore Then
        Dim assem As GH_AssemblyInfo = FindAssemblyByObject(proxy.Guid)
        If assem Is Nothing Then Continue For
        If Not assem.IsCoreLibrary Then Continue For
      End If

      Dim weight As Double = 0.0R

      'Evaluate weights on hit information.
      For Each term As String In terms

        'This term matched the name exactly.
        weight += 10 * GH_StringMatcher.ComputeWeight(proxy.Desc.Name, term, StringComparison.OrdinalIgnoreCase)

        'This term matched the nickname exactly.
        weight += 1 * GH_StringMatcher.ComputeWeight(proxy.Desc.NickName, term, StringComparison.OrdinalIgnoreCase)

        'Evaluate only those keywords which are not hunted in the name and description fields.
        Dim keywords As IEnumerable(Of String) = proxy.Desc.Keywords
        If keywords IsNot Nothing Then
          For Each keyword As String In keywords
            weight += GH_StringMatcher.ComputeWeight(keyword, term, GH_MatchLevel.All, StringComparison.OrdinalIgnoreCase)
          Next
        End If

        weight += 0.1 * GH_StringMatcher.ComputeWeight(proxy.Desc.Description, term, GH_MatchLevel.All, StringComparison.OrdinalIgnoreCase)

      Next

      ' Every proxy that passed the filters is kept, even with weight 0, so an alias match below
      ' can still lift it.
      lHits.Add(proxy)
      lHitWeights.Add(weight)

    Next

    'Collect aliases.
    For Each term In terms
      For Each targetId As Guid In AliasTargets(term)
        For j = 0 To lHits.Count - 1
          If lHits(j).Guid = targetId Then
            ' Each term naming a proxy through an alias adds 10000, enough to place alias hits
            ' above typical text scores; only proxies that passed the filters can receive it.
            lHitWeights(j) += 10000
          End If
        Next
      Next
    Next

    'Prune results.
    For j As Integer = lHitWeights.Count - 1 To 0 Step -1
      ' Only an exact weight of zero is pruned; any positive score, however small, stays.
      If Not lHitWeights(j).Equals(0.0) Then Continue For
      lHitWeights.RemoveAt(j)
      lHits.RemoveAt(j)
    Next

    'Convert to array and sort.
    pOut = lHits.ToArray()
    qOut = lHitWeights.ToArray()

    ' Array.Sort orders the proxies by their weights in ascending order, and reversing both arrays
    ' gives descending order. The sort is not stable, so proxies with equal weights can come out
    ' in any order.
    Array.Sort(Of Double, IGH_ObjectProxy)(qOut, pOut)
    Array.Reverse(qOut)
    Array.Reverse(pOut)

    'Finally, truncate results if required.
    If (qOut.Length > maximumResults) Then
      ' ReDim Preserve cuts both arrays to maximumResults entries; a maximum of 0 leaves them
      ' empty.
      ReDim Preserve qOut(maximumResults - 1)
      ReDim Preserve pOut(maximumResults - 1)
    End If

    results = pOut
    resultWeights = qOut

    Return pOut.Length
  End Function

  ''' <summary>
  ''' Gets a list of all proxies in a specific library.
  ''' </summary>
  ''' <param name="libraryID"></param>
  ''' <returns></returns>
  Public Function FindObjects(ByVal libraryID As Guid) As List(Of IGH_ObjectProxy)
    Dim m As New List(Of IGH_ObjectProxy)

    ' Results follow the registry's Guid key order.
    For Each p As IGH_ObjectProxy In _proxies.Values
      If p.LibraryGuid = libraryID Then
        m.Add(p)
      End If
    Next

    Return m
  End Function

  ''' <summary>
  ''' Measures the distance between two strings. Records with higher weights are
  ''' better matches of the strings.
  ''' </summary>
  ''' <param name="name"></param>
  ''' <param name="ignoreWhiteSpace"></param>
  ''' <param name="ignoreCapitalisation"></param>
  ''' <returns></returns>
  Public Function FindObjectByName(ByVal name As String, ByVal ignoreWhiteSpace As Boolean, ByVal ignoreCapitalisation As Boolean) As IGH_ObjectProxy
    ' With whitespace ignored, both sides are stripped, so "Move Along" matches "MoveAlong". The
    ' first visible, non-obsolete match in Guid key order is returned.
    If (ignoreWhiteSpace) Then name = StripWhitespace(name)
    Dim compareMode As StringComparison = StringComparison.Ordinal
    If (ignoreCapitalisation) Then compareMode = StringComparison.OrdinalIgnoreCase

    For Each proxy As IGH_ObjectProxy In _proxies.Values
      If proxy.Exposure <> GH_Exposure.hidden AndAlso Not proxy.Obsolete Then
        Dim test As String = proxy.Desc.Name
        If ignoreWhiteSpace Then test = StripWhitespace(test)
        If test.Equals(name, compareMode) Then Return proxy
      End If
    Next

    Return Nothing
  End Function

  Private Function StripWhitespace(ByVal text As String) As String
    ' Only spaces, tabs, carriage returns and line feeds are removed; other whitespace characters
    ' are kept.
    text = text.Replace(" ", String.Empty)
    text = text.Replace(Chr(9), String.Empty)
    text = text.Replace(Chr(13), String.Empty)
    text = text.Replace(Chr(10), String.Empty)
    Return text
  End Function

#End Region

#Region "Errors"
  ''' <summary>
  ''' Filled by compatibility checks, priority objects and failed object construction, and cleared
  ''' when a full load starts. LoadingExceptions hands out this same list.
  ''' </summary>
  Private ReadOnly _errors As New List(Of GH_LoadingException)

  Public ReadOnly Property LoadingExceptions As List(Of GH_LoadingException)
    Get
      Return _errors
    End Get
  End Property

#End Region

#Region "Conflict Resolution"

  Private Sub ConflictSolutionPrompt(a As IGH_ObjectProxy, b As IGH_ObjectProxy, ByRef solution As GH_GuidConflictSolution)
    ' After a "replace all" or "skip all" answer, no more dialogs appear for the rest of the
    ' parse; otherwise each duplicate opens a modal dialog, and its answer is written back ByRef.
    If (solution = GH_GuidConflictSolution.ReplaceAll) OrElse (solution = GH_GuidConflictSolution.SkipAll) Then Return
    Dim prompt As New GH_ComponentGuidConflictDialog()
    prompt.SetupDialog(a, b)
    GH_WindowsFormUtil.CenterFormOnScreen(prompt, True)
    prompt.ShowDialog(Win32.MainRhinoWindow())
    solution = prompt.Solution
  End Sub

#End Region

#Region "Loading UI"
  Private Class RhinoProgressMeter
    Implements IDisposable

    Public Shared ReadOnly Property IsHeadless As Boolean
      Get
        ' Counts as headless when either Grasshopper or Rhino reports running without a UI.
        Return Instances.RunningHeadless OrElse RhinoApp.IsRunningHeadless
      End Get
    End Property

    Private HasProgressMeter As Boolean

    Public Sub StartLoadProgressMeter(maxsteps As Integer, label As String)
      If (IsHeadless) Then
        RhinoApp.WriteLine(String.Format(" * {0}", label))
      ElseIf Rhino.UI.RhinoEtoApp.MainWindow IsNot Nothing AndAlso Rhino.UI.RhinoEtoApp.MainWindow.Visible Then
        Me.HasProgressMeter = Rhino.UI.StatusBar.ShowProgressMeter(0, maxsteps, label.Replace("...", "…"), True, True) = 1
        If (Me.HasProgressMeter) Then
          ' The window's Enabled state is captured when the meter appears, so Dispose can put it
          ' back.
          MainWindowEnabled = Rhino.UI.RhinoEtoApp.MainWindow.Enabled
          RhinoApp.Wait()
        End If
      End If
    End Sub
    Private MainWindowEnabled As Boolean?

    Public Sub StepLoadProgressMeter(ByVal label As String)
      If (IsHeadless) Then
        RhinoApp.WriteLine(String.Format(" * {0}", label))
      ElseIf (Me.HasProgressMeter) Then
        ' Each call advances the meter by one step; "..." in the label becomes the single ellipsis
        ' character.
        Rhino.UI.StatusBar.UpdateProgressMeter(label.Replace("...", "…"), 1, False)
        RhinoApp.Wait()
      End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      ' Nothing happens unless a meter was shown; otherwise a final step is drawn, the meter
      ' hidden and the captured Enabled state restored.
      If (IsHeadless = False AndAlso Me.HasProgressMeter) Then
        Rhino.UI.StatusBar.UpdateProgressMeter(String.Empty, 1, False)
        RhinoApp.Wait()
        Rhino.UI.StatusBar.HideProgressMeter()

        If MainWindowEnabled IsNot Nothing Then
          Rhino.UI.RhinoEtoApp.MainWindow.Enabled = MainWindowEnabled.Value
        End If
      End If
    End Sub
  End Class

  Private _banner As GH_Banner
  Private _progress As GH_ParseAssemblyProgressDialog

  Private Sub CreateLoadingUI()
    ' Any previous banner and progress dialog are destroyed first, so at most one of each exists.
    DestroyLoadingUI()

    _banner = New GH_Banner()
    GH_WindowsFormUtil.CenterFormOnScreen(_banner, False)
    _banner.ShowLibraryIcons = False
    _banner.Show(Win32.MainRhinoWindow())
    _banner.Update()

    _progress = New GH_ParseAssemblyProgressDialog()
    ' The progress strip sits under the banner, overlapping it by one pixel, 26 pixels high and as
    ' wide as the banner.
    _progress.Location = New Point(_banner.Left, _banner.Bottom - 1)
    _progress.Height = 26
    _progress.Width = _banner.Width
  End Sub

  Public Sub DestroyLoadingUI()
    ' Each form is hidden, closed, disposed and its field set to Nothing, so later calls find
    ' nothing to do.
    If _progress IsNot Nothing Then
      _progress.Hide()
      _progress.Close()
      _progress.Dispose()
      _progress = Nothing
    End If

    If _banner IsNot Nothing Then
      _banner.Hide()
      _banner.Close()
      _banner.Dispose()
      _banner = Nothing
    End If
  End Sub
#End Region

#Region "category icons"

  ''' <summary>
  ''' All three maps use case-insensitive keys, and in each one the first registration for a name
  ''' wins; later calls for that name are ignored.
  ''' </summary>
  Private ReadOnly _categoryIcons As New SortedList(Of String, Bitmap)(StringComparer.OrdinalIgnoreCase)
  Private ReadOnly _categoryShort As New SortedList(Of String, String)(StringComparer.OrdinalIgnoreCase)
  Private ReadOnly _categorySymbol As New SortedList(Of String, String)(StringComparer.OrdinalIgnoreCase)

  ''' <summary>
  ''' Adds a short name alias for a full category name.
  ''' </summary>
  ''' <param name="fullCategoryName">Full Category Name.</param>
  ''' <param name="categoryAbbreviation">Short Category Name.</param>
  ''' <exception cref="ArgumentNullException">fullCategoryName - or - categoryAbbreviation</exception>
  ''' <exception cref="ArgumentException">Raised if the <paramref name="categoryAbbreviation"/> is longer than the <paramref name="fullCategoryName"/></exception>
  Public Sub AddCategoryShortName(fullCategoryName As String, categoryAbbreviation As String)

    If String.IsNullOrWhiteSpace(fullCategoryName) Then Throw New ArgumentNullException(NameOf(fullCategoryName))
    If String.IsNullOrWhiteSpace(categoryAbbreviation) Then Throw New ArgumentNullException(NameOf(categoryAbbreviation))

    If Not _categoryShort.ContainsKey(fullCategoryName) Then
      ' The abbreviation must be at least one character shorter than the full name; for "Maths" (5
      ' characters), up to 4 are allowed. An already registered name is ignored without this
      ' check.
      If categoryAbbreviation.Length > fullCategoryName.Length - 1 Then Throw New ArgumentException("categoryAbbreviation should be *shorter* than the full name.")
      _categoryShort.Add(fullCategoryName, categoryAbbreviation)
    End If
  End Sub

  ''' <summary>
  ''' Adds a symbol for a full category name.
  ''' </summary>
  ''' <param name="fullCategoryName">Full Category Name.</param>
  ''' <param name="symbol">Symbol for the Category.</param>
  Public Sub AddCategorySymbolName(fullCategoryName As String, symbol As Char)

    If String.IsNullOrWhiteSpace(fullCategoryName) Then Throw New ArgumentNullException(NameOf(fullCategoryName))
    ' A whitespace symbol is rejected with ArgumentNullException, the same exception type used for
    ' a blank name.
    If Char.IsWhiteSpace(symbol) Then Throw New ArgumentNullException(NameOf(symbol))

    If Not _categorySymbol.ContainsKey(fullCategoryName) Then
      _categorySymbol.Add(fullCategoryName, symbol.ToString())
    End If
  End Sub

  ''' <summary>
  ''' Adds a category icon which the grasshopper toolbar or other UI may use to render
  ''' the category.
  ''' </summary>
  ''' <param name="fullCategoryName">Full name of the category.</param>
  ''' <param name="icon">A 16x16 Category Icon.</param>
  ''' <exception cref="ArgumentNullException">
  ''' <paramref name="fullCategoryName"/> - or - <paramref name="icon"/></exception>
  Public Sub AddCategoryIcon(fullCategoryName As String, icon As Bitmap)

    If String.IsNullOrWhiteSpace(fullCategoryName) Then Throw New ArgumentNullException(NameOf(fullCategoryName))
    If icon Is Nothing Then Throw New ArgumentNullException(NameOf(icon))

    If Not _categoryIcons.ContainsKey(fullCategoryName) Then
      ' The icon is redrawn into a new 16x16 premultiplied bitmap using nearest-neighbour scaling;
      ' the stored copy is independent of the caller's bitmap.
      Dim new_icon As New Bitmap(16, 16, PixelFormat.Format32bppPArgb)
      Dim g As Graphics = Graphics.FromImage(new_icon)
      g.SmoothingMode = Drawing2D.SmoothingMode.HighSpeed
      g.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
      g.DrawImage(icon, 0, 0, 16, 16)
      g.Dispose()

      _categoryIcons.Add(fullCategoryName, new_icon)
    End If
  End Sub

  ''' <summary>
  ''' Try get full category name.
  ''' </summary>
  ''' <param name="fullName">Full category name.</param>
  ''' <returns>The category abbreviation, or the original name if no abbreviation was found.</returns>
  Public Function GetCategoryShortName(fullName As String) As String
    ' A blank name gives an empty string, and a name with no abbreviation comes back unchanged.
    If String.IsNullOrWhiteSpace(fullName) Then Return String.Empty
    If _categoryShort.ContainsKey(fullName) Then Return _categoryShort(fullName)
    Return fullName
  End Function

  ''' <summary>
  ''' Try get full category name.
  ''' </summary>
  ''' <param name="fullName">Full category name.</param>
  ''' <returns>The category abbreviation, or the original name if no abbreviation was found.</returns>
  Public Function GetCategorySymbolName(fullName As String) As String
    If String.IsNullOrWhiteSpace(fullName) Then Return String.Empty
    If _categorySymbol.ContainsKey(fullName) Then Return _categorySymbol(fullName)
    ' Without a registered symbol, the first character of the name is used with its case kept;
    ' "curve" gives "c".
    Return fullName(0)
  End Function

  ''' <summary>
  ''' Try get full category icon. If no icon could be found, a new one is created
  ''' based on the start letter of the category name.
  ''' </summary>
  ''' <param name="fullName"></param>
  Public Function GetCategoryIcon(fullName As String) As Bitmap

    If String.IsNullOrWhiteSpace(fullName) Then Return Nothing
    If _categoryIcons.ContainsKey(fullName) Then Return _categoryIcons(fullName)

    ' The fallback uses the upper-cased first character, so "vector" gets the V icon; any
    ' character outside A to Z gets no icon.
    Select Case fullName.Substring(0, 1).ToUpperInvariant()
      Case "A" : Return My.Resources.Res_CategoryIcons.Category_A_16x16
      Case "B" : Return My.Resources.Res_CategoryIcons.Category_B_16x16
      Case "C" : Return My.Resources.Res_CategoryIcons.Category_C_16x16
      Case "D" : Return My.Resources.Res_CategoryIcons.Category_D_16x16
      Case "E" : Return My.Resources.Res_CategoryIcons.Category_E_16x16
      Case "F" : Return My.Resources.Res_CategoryIcons.Category_F_16x16
      Case "G" : Return My.Resources.Res_CategoryIcons.Category_G_16x16
      Case "H" : Return My.Resources.Res_CategoryIcons.Category_H_16x16
      Case "I" : Return My.Resources.Res_CategoryIcons.Category_I_16x16
      Case "J" : Return My.Resources.Res_CategoryIcons.Category_J_16x16
      Case "K" : Return My.Resources.Res_CategoryIcons.Category_K_16x16
      Case "L" : Return My.Resources.Res_CategoryIcons.Category_L_16x16
      Case "M" : Return My.Resources.Res_CategoryIcons.Category_M_16x16
      Case "N" : Return My.Resources.Res_CategoryIcons.Category_N_16x16
      Case "O" : Return My.Resources.Res_CategoryIcons.Category_O_16x16
      Case "P" : Return My.Resources.Res_CategoryIcons.Category_P_16x16
      Case "Q" : Return My.Resources.Res_CategoryIcons.Category_Q_16x16
      Case "R" : Return My.Resources.Res_CategoryIcons.Category_R_16x16
      Case "S" : Return My.Resources.Res_CategoryIcons.Category_S_16x16
      Case "T" : Return My.Resources.Res_CategoryIcons.Category_T_16x16
      Case "U" : Return My.Resources.Res_CategoryIcons.Category_U_16x16
      Case "V" : Return My.Resources.Res_CategoryIcons.Category_V_16x16
      Case "W" : Return My.Resources.Res_CategoryIcons.Category_W_16x16
      Case "X" : Return My.Resources.Res_CategoryIcons.Category_X_16x16
      Case "Y" : Return My.Resources.Res_CategoryIcons.Category_Y_16x16
      Case "Z" : Return My.Resources.Res_CategoryIcons.Category_Z_16x16
      Case Else
        Return Nothing
    End Select
  End Function
#End Region

#Region "Utility functions"
  Public Shared Sub UpdateRibbonUI()
    ' Without an open document editor, there is no ribbon to refresh and the call does nothing.
    If Instances.DocumentEditor Is Nothing Then Return
    Instances.DocumentEditor.Ribbon.PopulateRibbon()
  End Sub

  Public ReadOnly Property CompleteRibbonLayout() As GH_Layout
    Get
      ' Tabs from a fixed list are added first, so they appear ahead of tabs created for other
      ' categories.
      Dim layout As New GH_Layout()
      layout.FilePath = "Default"

      layout.AddTab("Params")
      layout.AddTab("Maths")
      layout.AddTab("Sets")
      layout.AddTab("Vector")
      layout.AddTab("Curve")
      layout.AddTab("Surface")
      layout.AddTab("Mesh")
      layout.AddTab("Intersect")
      layout.AddTab("Transform")
      layout.AddTab("Display")
      layout.AddTab("Rhino")
      layout.AddTab("Kangaroo2")

      For Each proxy As IGH_ObjectProxy In Me.ObjectProxies
        Dim e As GH_Exposure = proxy.Exposure
        ' The Select Case matches exact values: hidden proxies are skipped, and an exposure that
        ' is exactly the dropdown flag has octonary added so the item lands in a section.
        Select Case e
          Case GH_Exposure.hidden
            Continue For
          Case GH_Exposure.dropdown
            e = GH_Exposure.octonary Or GH_Exposure.dropdown
        End Select
        layout.AddItem(proxy.Desc.Category, proxy.Desc.SubCategory, proxy.Guid, e)
      Next

      ' Panels within each tab are sorted, then the items within each panel.
      For Each tab As GH_LayoutTab In layout.Tabs
        tab.Panels.Sort()
        For Each panel In tab.Panels
          panel.Sort()
        Next
      Next

      Dim paramtab = layout.FindTab("Params")
      Dim rhinotab = layout.FindTab("Rhino")

      ' Two tabs get an explicit panel order by name, overriding the sort done above.
      If (paramtab IsNot Nothing) Then paramtab.SortPanels({"Geometry", "Primitive", "Input", "Rhino", "Util"})
      If (rhinotab IsNot Nothing) Then rhinotab.SortPanels({"Params", "Document", "Content", "Objects", "Model", "Drafting", "Annotations", "Materials", "Scene", "Viewports"})


      Return layout

    End Get
  End Property
#End Region
End Class
End Namespace
