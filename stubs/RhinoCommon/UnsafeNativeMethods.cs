// Stand-in for the CAD host's native interop (internal; the host's own plug-ins may call it).
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

internal static partial class UnsafeNativeMethods
{
  #region toolbar manager
  internal enum ToolBarManagerCursorConsts
  {
    SHIFT_CURSOR = 0,
    CTRL_CURSOR = 1,
    SHIFTCTRL_CURSOR = 2,
    MOVE_CURSOR = 3,
    COPY_CURSOR = 4,
    LINK_CURSOR = 5,
    DELETE_CURSOR = 6
  }

  /// <summary>The host's stock toolbar drag cursors: here the system cursors of the same kind.</summary>
  internal static IntPtr CRhinoUiToolBarManager_GetStockCursor(ToolBarManagerCursorConsts which)
  {
    switch (which)
    {
      case ToolBarManagerCursorConsts.MOVE_CURSOR: return System.Windows.Forms.Cursors.SizeAll.Handle;
      case ToolBarManagerCursorConsts.COPY_CURSOR: return System.Windows.Forms.Cursors.UpArrow.Handle;
      case ToolBarManagerCursorConsts.LINK_CURSOR: return System.Windows.Forms.Cursors.Hand.Handle;
      case ToolBarManagerCursorConsts.DELETE_CURSOR: return System.Windows.Forms.Cursors.No.Handle;
      default: return System.Windows.Forms.Cursors.Default.Handle;
    }
  }
  #endregion

  #region advanced settings
  /// <summary>The host's advanced settings; a setting nobody set reads 0.</summary>
  internal static readonly Dictionary<Rhino.Runtime.AdvancedSetting, int> AdvancedSettings = new Dictionary<Rhino.Runtime.AdvancedSetting, int>();

  internal static int CRhAdvancedSettings_GetInt(Rhino.Runtime.AdvancedSetting setting)
  {
    int value;
    return AdvancedSettings.TryGetValue(setting, out value) ? value : 0;
  }
  #endregion

  #region GDI
  [DllImport("gdi32.dll")]
  internal static extern IntPtr SelectObject(IntPtr hdc, IntPtr hgdiobj);

  [DllImport("gdi32.dll")]
  internal static extern uint GetFontData(IntPtr hdc, uint dwTable, uint dwOffset, [Out] byte[] lpvBuffer, uint cbData);

  [DllImport("gdi32.dll")]
  [return: MarshalAs(UnmanagedType.Bool)]
  internal static extern bool DeleteObject(IntPtr hObject);
  #endregion

  /// <summary>The class id of the grip the pointer (an object handle) stands for; empty for anything else.</summary>
  internal static Guid CRhinoGripObject_ClassId(IntPtr pConstRhinoObject)
  {
    if (pConstRhinoObject == IntPtr.Zero) return Guid.Empty;
    var handle = GCHandle.FromIntPtr(pConstRhinoObject);
    var grip = handle.Target as Rhino.DocObjects.GripObject;
    handle.Free();
    return grip == null ? Guid.Empty : grip.ClassId;
  }

  /// <summary>
  /// Selects the objects of the list in the document: the host hands the selection over to the
  /// callback registered under this call's name, with the document and the flags as parameters.
  /// </summary>
  internal static void RHC_RhSeletObjectList(uint docSerialNumber, IntPtr pConstGuidArray, bool persistentSelect, bool ignoreGripsState, bool ignoreLayerLocking, bool ignoreLayerVisibility, bool option5, bool option6, bool option7)
  {
    var ids = Rhino.Runtime.InteropWrappers.SimpleArrayGuid.FromPointer(pConstGuidArray);
    using (var args = new Rhino.Runtime.NamedParametersEventArgs())
    {
      args.Set("doc", docSerialNumber);
      args.Set("objects", ids == null ? new Guid[0] : ids.ToArray());
      args.Set("persistentSelect", persistentSelect);
      args.Set("ignoreGripsState", ignoreGripsState);
      args.Set("ignoreLayerLocking", ignoreLayerLocking);
      args.Set("ignoreLayerVisibility", ignoreLayerVisibility);
      Rhino.Runtime.HostUtils.ExecuteNamedCallback("RHC_RhSeletObjectList", args);
    }
  }

  #region commands plug-in hooks (kept for the host to call)
  internal static Delegate BlockPropertiesHook, DropFileOnRhinoHook, GetBlockAttributeValuesHook, SetBlockAttributeValuesHook, GetTextFieldHook, IsAnnotationStylePageHook;
  /// <summary>Keeps the commands plug-in's callbacks: block properties window, file drop, block attribute values, text field picker, annotation style page check.</summary>
  internal static void CRhCmnCommandsCallbacks_SetHooks(Delegate blockProperties, Delegate dropFileOnRhino, Delegate getBlockAttributeValues, Delegate setBlockAttributeValues, Delegate getTextField, Delegate isAnnotationStylePage)
  {
    BlockPropertiesHook = blockProperties; DropFileOnRhinoHook = dropFileOnRhino; GetBlockAttributeValuesHook = getBlockAttributeValues;
    SetBlockAttributeValuesHook = setBlockAttributeValues; GetTextFieldHook = getTextField; IsAnnotationStylePageHook = isAnnotationStylePage;
  }
  #endregion

  #region protocol handler
  /// <summary>Opens (verb "open") or imports (any other verb) a file downloaded for a protocol link, as the typed command would.</summary>
  /// <summary>Tells the host a toolbar takes the focus while a pick waits: nothing is drawn, so nothing to move.</summary>
  internal static void RHC_RhSetToolbarHasFocusInGet() { }
  // Print to image: no native print list; nothing is printed.
  internal static IntPtr CRhinoPrintInfoArray_New() { return IntPtr.Zero; }
  internal static void CRhinoPrintInfoArray_AddItem(IntPtr pPrintInfoArray, IntPtr pConstViewCaptureSettings) { }
  internal static void CRhinoPrintInfoArray_Delete(IntPtr pPrintInfoArray) { }
  internal static bool RHC_SendPrintToImage(IntPtr pConstPrintInfoArray) { return false; }
  /// <summary>
  /// The body is empty in this stub, so nothing is registered on the native side and native code
  /// cannot reach a callback by this name. In Rhino this call hands the name and function pointer
  /// to the host, which can then invoke it.
  /// </summary>
  internal static void RHC_RhRegisterNamedCallbackProc(string name, IntPtr callback) { }
  /// <summary>The host's system information: the host and the operating system, then the runtime.</summary>
  internal static void CRhinoApp_GetSystemInformation(IntPtr pStringHolder)
  {
    // Only the host version, the operating system and the runtime version are reported here.
    // Rhino's own system information report goes on to list much more, such as plug-ins and
    // graphics hardware.
    var text = "Host " + Rhino.RhinoApp.Version + "\n" + "OS: " + Environment.OSVersion + "\n\n" + "Runtime: " + Environment.Version;
    Rhino.Runtime.InteropWrappers.StringWrapper.SetStringOnPointer(pStringHolder, text);
  }
  internal static void RHC_RhOpenFileFromProtocolHandler(string verb, string filename)
  {
    if (string.IsNullOrEmpty(filename)) return;
    var command = string.Equals(verb, "open", StringComparison.OrdinalIgnoreCase) ? "_-Open" : "_-Import";
    Rhino.RhinoApp.RunScript(command + " \"" + filename + "\"", false);
  }
  #endregion

  #region analysis modes (settings kept for the session; objects picked on the command line)
  static readonly Dictionary<string, bool> s_analysis_suppressed = new Dictionary<string, bool>();
  internal static bool CRhinoVisualAnalysisMode_GetCurvatureDisplaySuppressed(uint docSerialNumber) { bool v; return s_analysis_suppressed.TryGetValue("Curvature" + docSerialNumber, out v) && v; }
  internal static void CRhinoVisualAnalysisMode_SetCurvatureDisplaySuppressed(uint docSerialNumber, bool suppressed) { s_analysis_suppressed["Curvature" + docSerialNumber] = suppressed; }
  internal static bool CRhinoVisualAnalysisMode_GetCurvatureGraphDisplaySuppressed(uint docSerialNumber) { bool v; return s_analysis_suppressed.TryGetValue("CurvatureGraph" + docSerialNumber, out v) && v; }
  internal static void CRhinoVisualAnalysisMode_SetCurvatureGraphDisplaySuppressed(uint docSerialNumber, bool suppressed) { s_analysis_suppressed["CurvatureGraph" + docSerialNumber] = suppressed; }
  internal static bool CRhinoVisualAnalysisMode_GetDirectionDisplaySuppressed(uint docSerialNumber) { bool v; return s_analysis_suppressed.TryGetValue("Direction" + docSerialNumber, out v) && v; }
  internal static void CRhinoVisualAnalysisMode_SetDirectionDisplaySuppressed(uint docSerialNumber, bool suppressed) { s_analysis_suppressed["Direction" + docSerialNumber] = suppressed; }
  internal static bool CRhinoVisualAnalysisMode_GetDraftAngleDisplaySuppressed(uint docSerialNumber) { bool v; return s_analysis_suppressed.TryGetValue("DraftAngle" + docSerialNumber, out v) && v; }
  internal static void CRhinoVisualAnalysisMode_SetDraftAngleDisplaySuppressed(uint docSerialNumber, bool suppressed) { s_analysis_suppressed["DraftAngle" + docSerialNumber] = suppressed; }
  internal static bool CRhinoVisualAnalysisMode_GetEdgeContinuityDisplaySuppressed(uint docSerialNumber) { bool v; return s_analysis_suppressed.TryGetValue("EdgeContinuity" + docSerialNumber, out v) && v; }
  internal static void CRhinoVisualAnalysisMode_SetEdgeContinuityDisplaySuppressed(uint docSerialNumber, bool suppressed) { s_analysis_suppressed["EdgeContinuity" + docSerialNumber] = suppressed; }
  internal static bool CRhinoVisualAnalysisMode_GetEdgeDisplaySuppressed(uint docSerialNumber) { bool v; return s_analysis_suppressed.TryGetValue("Edge" + docSerialNumber, out v) && v; }
  internal static void CRhinoVisualAnalysisMode_SetEdgeDisplaySuppressed(uint docSerialNumber, bool suppressed) { s_analysis_suppressed["Edge" + docSerialNumber] = suppressed; }
  internal static bool CRhinoVisualAnalysisMode_GetEmapDisplaySuppressed(uint docSerialNumber) { bool v; return s_analysis_suppressed.TryGetValue("Emap" + docSerialNumber, out v) && v; }
  internal static void CRhinoVisualAnalysisMode_SetEmapDisplaySuppressed(uint docSerialNumber, bool suppressed) { s_analysis_suppressed["Emap" + docSerialNumber] = suppressed; }
  internal static bool CRhinoVisualAnalysisMode_GetEndDisplaySuppressed(uint docSerialNumber) { bool v; return s_analysis_suppressed.TryGetValue("End" + docSerialNumber, out v) && v; }
  internal static void CRhinoVisualAnalysisMode_SetEndDisplaySuppressed(uint docSerialNumber, bool suppressed) { s_analysis_suppressed["End" + docSerialNumber] = suppressed; }
  internal static bool CRhinoVisualAnalysisMode_GetThicknessDisplaySuppressed(uint docSerialNumber) { bool v; return s_analysis_suppressed.TryGetValue("Thickness" + docSerialNumber, out v) && v; }
  internal static void CRhinoVisualAnalysisMode_SetThicknessDisplaySuppressed(uint docSerialNumber, bool suppressed) { s_analysis_suppressed["Thickness" + docSerialNumber] = suppressed; }
  internal static bool CRhinoVisualAnalysisMode_GetZebraDisplaySuppressed(uint docSerialNumber) { bool v; return s_analysis_suppressed.TryGetValue("Zebra" + docSerialNumber, out v) && v; }
  internal static void CRhinoVisualAnalysisMode_SetZebraDisplaySuppressed(uint docSerialNumber, bool suppressed) { s_analysis_suppressed["Zebra" + docSerialNumber] = suppressed; }
  /// <summary>The zebra (isophote) display settings last set; the stand-in display draws nothing with them.</summary>
  internal static Rhino.Display.IsoDrawEffect Zebra2Settings { get; private set; } = new Rhino.Display.IsoDrawEffect();
  internal static void RHC_UpdateZebra2Settings(int drawMode, int frequency, double gapSize, double falloff, double rotationRadians, int[] bandColors, int gapColor, int usedBandColorCount, bool discardGap, Rhino.Geometry.Point3d point, Rhino.Geometry.Vector3d direction)
  {
    var e = new Rhino.Display.IsoDrawEffect
    {
      DrawMode = (Rhino.Display.IsoDrawMode)drawMode, Frequency = frequency, GapSize = gapSize, Falloff = falloff, RotationRadians = rotationRadians,
      GapColor = System.Drawing.Color.FromArgb(gapColor), UsedBandColorCount = usedBandColorCount, DiscardGap = discardGap, Point = point, Direction = direction
    };
    for (int i = 0; bandColors != null && i < bandColors.Length && i < Rhino.Display.IsoDrawEffect.MaxBandColorCount; i++) e.SetBandColor(i, System.Drawing.Color.FromArgb(bandColors[i]));
    Zebra2Settings = e;
  }
  static int s_edge_continuity_Density = 1;
  internal static int CRhEdgeContinuity_Density() { return s_edge_continuity_Density; }
  internal static void CRhEdgeContinuity_SetDensity(int value) { s_edge_continuity_Density = value; }
  static double s_edge_continuity_CurvatureScale = 1.0;
  internal static double CRhEdgeContinuity_CurvatureScale() { return s_edge_continuity_CurvatureScale; }
  internal static void CRhEdgeContinuity_SetCurvatureScale(double value) { s_edge_continuity_CurvatureScale = value; }
  static double s_edge_continuity_CurvatureTolerance = 0.05;
  internal static double CRhEdgeContinuity_CurvatureTolerance() { return s_edge_continuity_CurvatureTolerance; }
  internal static void CRhEdgeContinuity_SetCurvatureTolerance(double value) { s_edge_continuity_CurvatureTolerance = value; }
  static double s_edge_continuity_DistanceScale = 1.0;
  internal static double CRhEdgeContinuity_DistanceScale() { return s_edge_continuity_DistanceScale; }
  internal static void CRhEdgeContinuity_SetDistanceScale(double value) { s_edge_continuity_DistanceScale = value; }
  static double s_edge_continuity_DistanceTolerance = 0.01;
  internal static double CRhEdgeContinuity_DistanceTolerance() { return s_edge_continuity_DistanceTolerance; }
  internal static void CRhEdgeContinuity_SetDistanceTolerance(double value) { s_edge_continuity_DistanceTolerance = value; }
  static double s_edge_continuity_TangencyScale = 1.0;
  internal static double CRhEdgeContinuity_TangencyScale() { return s_edge_continuity_TangencyScale; }
  internal static void CRhEdgeContinuity_SetTangencyScale(double value) { s_edge_continuity_TangencyScale = value; }
  static double s_edge_continuity_TangentTolerance = 1.0;
  internal static double CRhEdgeContinuity_TangentTolerance() { return s_edge_continuity_TangentTolerance; }
  internal static void CRhEdgeContinuity_SetTangentTolerance(double value) { s_edge_continuity_TangentTolerance = value; }
  static bool s_edge_continuity_ShowCurvature = true;
  internal static bool CRhEdgeContinuity_ShowCurvature() { return s_edge_continuity_ShowCurvature; }
  internal static void CRhEdgeContinuity_SetShowCurvature(bool value) { s_edge_continuity_ShowCurvature = value; }
  static bool s_edge_continuity_ShowDistance = true;
  internal static bool CRhEdgeContinuity_ShowDistance() { return s_edge_continuity_ShowDistance; }
  internal static void CRhEdgeContinuity_SetShowDistance(bool value) { s_edge_continuity_ShowDistance = value; }
  static bool s_edge_continuity_ShowTangency = true;
  internal static bool CRhEdgeContinuity_ShowTangency() { return s_edge_continuity_ShowTangency; }
  internal static void CRhEdgeContinuity_SetShowTangency(bool value) { s_edge_continuity_ShowTangency = value; }
  static int s_edge_continuity_GoodHairColor = unchecked((int)0xFF00FF00);
  internal static int CRhEdgeContinuity_GoodHairColor() { return s_edge_continuity_GoodHairColor; }
  internal static void CRhEdgeContinuity_SetGoodHairColor(int value) { s_edge_continuity_GoodHairColor = value; }
  static int s_edge_continuity_BadHairColor = unchecked((int)0xFFFF0000);
  internal static int CRhEdgeContinuity_BadHairColor() { return s_edge_continuity_BadHairColor; }
  internal static void CRhEdgeContinuity_SetBadHairColor(int value) { s_edge_continuity_BadHairColor = value; }
  static int s_edge_continuity_MaxHairColor = unchecked((int)0xFF0000FF);
  internal static int CRhEdgeContinuity_MaxHairColor() { return s_edge_continuity_MaxHairColor; }
  internal static void CRhEdgeContinuity_SetMaxHairColor(int value) { s_edge_continuity_MaxHairColor = value; }
  static Rhino.Display.VisualAnalysisMode.EdgeContinuityMode s_edge_continuity_mode = Rhino.Display.VisualAnalysisMode.EdgeContinuityMode.Distance;
  internal static Rhino.Display.VisualAnalysisMode.EdgeContinuityMode CRhEdgeContinuity_Continuity() { return s_edge_continuity_mode; }
  internal static void CRhEdgeContinuity_SetContinuity(Rhino.Display.VisualAnalysisMode.EdgeContinuityMode mode) { s_edge_continuity_mode = mode; }
  /// <summary>Turns the edge continuity display off for every object in every document.</summary>
  internal static void CRhEdgeContinuity_Off()
  {
    var mode = Rhino.Display.VisualAnalysisMode.Find(Rhino.Display.VisualAnalysisMode.RhinoEdgeContinuityAlalysisModeId);
    foreach (var doc in Rhino.RhinoDoc.OpenDocuments()) foreach (var o in doc.Objects) if (o.InVisualAnalysisMode(mode)) o.EnableVisualAnalysisMode(mode, false);
  }
  internal static void CRhEdgeContinuity_RemoveAllEdgeContinuityPairs() { CRhEdgeContinuity_Off(); }
  /// <summary>Asks for objects on the command line and turns the analysis mode on (add) or off (remove) for them; the count changed.</summary>
  internal static int RHC_RhAnalysisModeOnAddObjectsButton(Guid analysisModeId) { return PickForAnalysis(analysisModeId, true); }
  internal static int RHC_RhAnalysisModeOnRemoveObjectsButton(Guid analysisModeId) { return PickForAnalysis(analysisModeId, false); }
  static int PickForAnalysis(Guid analysisModeId, bool enable)
  {
    var mode = Rhino.Display.VisualAnalysisMode.Find(analysisModeId);
    if (mode == null) return 0;
    var go = new Rhino.Input.Custom.GetObject();
    go.SetCommandPrompt(enable ? "Select objects for " + mode.Name + " analysis" : "Select objects to remove from " + mode.Name + " analysis");
    go.SetCustomGeometryFilter((o, g, c) => mode.ObjectSupportsAnalysisMode(o) && o.InVisualAnalysisMode(mode) != enable);
    if (go.GetMultiple(1, 0) != Rhino.Input.GetResult.Object) return 0;
    int n = 0;
    foreach (var r in go.Objects()) if (r.Object()?.EnableVisualAnalysisMode(mode, enable) == true) n++;
    return n;
  }
  static readonly Dictionary<uint, bool> s_mru_enabled = new Dictionary<uint, bool>();
  internal static void RHC_EnableMruCommandList(uint docSerialNumber, bool enable) { s_mru_enabled[docSerialNumber] = enable; }
  /// <summary>The markup tool and view: no markup is active in this host.</summary>
  internal static void ON_Markup_Active_Tool(uint docSerialNumber, IntPtr pString) { Rhino.Runtime.InteropWrappers.StringWrapper.SetStringOnPointer(pString, string.Empty); }
  internal static bool Markup_Active_View(uint docSerialNumber, ref Rhino.Geometry.Plane plane) { return false; }
  #endregion

  /// <summary>Cancels a mouse capture or menu of the main window: there is none here.</summary>
  internal static void CRhinoApp_WM_CANCELMODE() { }
  /// <summary>Gives the command line the keyboard: the console has it already.</summary>
  internal static void CRhinoApp_ActivateCommandWindowCaret() { }

  #region layer utilities (the document's layers)
  /// <summary>Fills the array with the indices of the layers of the selected objects; returns their count.</summary>
  internal static int CRhinoLayerUtilities_ExpandSelectObjectlayers(uint docSerialNumber, IntPtr pLayerIndices)
  {
    var doc = Rhino.RhinoDoc.FromRuntimeSerialNumber(docSerialNumber);
    var array = Rhino.Runtime.InteropWrappers.SimpleArrayInt.FromPointer(pLayerIndices);
    if (doc == null || array == null) return 0;
    var indices = new SortedSet<int>();
    foreach (var obj in doc.Objects.GetSelectedObjects(false, false)) indices.Add(obj.Attributes.LayerIndex);
    array.m_items.Clear();
    array.m_items.AddRange(indices);
    return array.m_items.Count;
  }
  #endregion

  #region render window
  /// <summary>Closes the render window; false when none is open (the stand-in opens none).</summary>
  internal static bool RHC_CloseRenderWindow() { return false; }
  #region missing assets
  /// <summary>Deletes the document's block definitions with the ids (and their instances); false when one could not go.</summary>
  internal static bool RhinoDeleteBlockDefinitions(uint docSerialNumber, IntPtr pConstGuidArray, bool deleteReferences, bool quiet)
  {
    var doc = Rhino.RhinoDoc.FromRuntimeSerialNumber(docSerialNumber);
    var ids = Rhino.Runtime.InteropWrappers.SimpleArrayGuid.FromPointer(pConstGuidArray);
    if (doc == null || ids == null) return false;
    bool rc = true;
    foreach (var id in ids.ToArray())
    {
      var idef = doc.InstanceDefinitions.Find(id, true);
      rc &= idef != null && doc.InstanceDefinitions.Delete(idef.Index, deleteReferences, quiet);
    }
    return rc;
  }
  static IEnumerable<Rhino.Render.RenderTexture> TexturesUsing(uint docSerialNumber, string filename)
  {
    var doc = Rhino.RhinoDoc.FromRuntimeSerialNumber(docSerialNumber);
    if (doc == null) yield break;
    foreach (var texture in doc.RenderTextures)
      if (string.Equals(texture.Filename, filename, StringComparison.OrdinalIgnoreCase)) yield return texture;
  }
  /// <summary>The textures that use the image file: their names and ids are appended.</summary>
  internal static void Rdk_Doc_ListFileUsers(uint docSerialNumber, string filename, IntPtr pStrings, IntPtr pGuids)
  {
    var names = Rhino.Runtime.InteropWrappers.ClassArrayString.FromPointer(pStrings);
    var ids = Rhino.Runtime.InteropWrappers.SimpleArrayGuid.FromPointer(pGuids);
    foreach (var texture in TexturesUsing(docSerialNumber, filename))
    {
      names?.Add(texture.DisplayName);
      ids?.Append(texture.Id);
    }
  }
  /// <summary>The user's texture library folder.</summary>
  internal static void Rdk_Globals_RhRdkLibrariesTexturesFolder(IntPtr pString)
  {
    Rhino.Runtime.InteropWrappers.StringWrapper.SetStringOnPointer(pString, System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Textures"));
  }
  /// <summary>Points every texture using the file at the new file.</summary>
  internal static void Rdk_ReplaceTexture(uint docSerialNumber, string oldFilename, string newFilename)
  {
    var doc = Rhino.RhinoDoc.FromRuntimeSerialNumber(docSerialNumber);
    foreach (var texture in new List<Rhino.Render.RenderTexture>(TexturesUsing(docSerialNumber, oldFilename)))
      texture.SetFilename(newFilename, doc, Rhino.Render.RenderContent.ChangeContexts.Program);
  }
  /// <summary>
  /// For each file, a file of the same name in the folder (or, failing that, of the same name
  /// with another image extension, which counts as a type change) replaces it in every texture.
  /// </summary>
  internal static void Rdk_BulkReplaceTextureFiles(uint docSerialNumber, IntPtr pConstFilenames, string folder, ref bool typeChanged, ref int numReplaced, ref int numRecovered)
  {
    var files = Rhino.Runtime.InteropWrappers.ClassArrayString.FromPointer(pConstFilenames);
    if (files == null || string.IsNullOrEmpty(folder) || !System.IO.Directory.Exists(folder)) return;
    foreach (var file in files.ToArray())
    {
      var name = System.IO.Path.GetFileName((file ?? string.Empty).Replace('\\', '/'));
      var found = System.IO.Path.Combine(folder, name);
      if (!System.IO.File.Exists(found))
      {
        found = null;
        foreach (var candidate in System.IO.Directory.GetFiles(folder, System.IO.Path.GetFileNameWithoutExtension(name) + ".*"))
        {
          found = candidate;
          typeChanged = true;
          break;
        }
      }
      if (found == null) continue;
      numRecovered++;
      foreach (var texture in TexturesUsing(docSerialNumber, file)) numReplaced++;
      Rdk_ReplaceTexture(docSerialNumber, file, found);
    }
  }
  /// <summary>Clears the file of every texture that uses one of the files.</summary>
  internal static void RdkRemoveTextureFileReferences(uint docSerialNumber, IntPtr pFilenames)
  {
    var files = Rhino.Runtime.InteropWrappers.ClassArrayString.FromPointer(pFilenames);
    if (files == null) return;
    foreach (var file in files.ToArray())
      Rdk_ReplaceTexture(docSerialNumber, file, string.Empty);
  }
  internal static void Rdk_GetBulkReplaceResultString(int filesFound, int filesReplaced, IntPtr pString)
  {
    Rhino.Runtime.InteropWrappers.StringWrapper.SetStringOnPointer(pString, string.Format("{0} file(s) found, {1} texture(s) updated.", filesFound, filesReplaced));
  }
  /// <summary>There is no online texture search here: the download fails.</summary>
  internal static bool Rdk_SearchOnline(uint docSerialNumber, string filename) { return false; }
  #endregion

  /// <summary>Tiled captures autosave nothing here: there is no tiling.</summary>
  internal static void RHC_RegisterAutosaveForTiledCapture(bool register) { }
  #endregion

  #region object manager
  /// <summary>Points the block instance with the id at another definition, keeping its placement.</summary>
  internal static bool RhinoObjectManager_Helper_SetInstanceDefinition(uint docSerialNumber, Guid instanceId, Guid instanceDefinitionId)
  {
    var doc = Rhino.RhinoDoc.FromRuntimeSerialNumber(docSerialNumber);
    var obj = doc?.Objects.FindId(instanceId) as Rhino.DocObjects.InstanceObject;
    if (obj == null || doc.InstanceDefinitions.FindId(instanceDefinitionId) == null) return false;
    obj.m_geometry = new Rhino.Geometry.InstanceReferenceGeometry(instanceDefinitionId, obj.InstanceXform);
    return true;
  }
  #endregion

  #region drag strength
  static double s_drag_strength = 100.0, s_normal_drag_strength = 100.0;
  static bool s_normal_drag_strength_enabled;
  /// <summary>The drag strength in percent: with set true the value is stored first; the stored value is answered.</summary>
  internal static double CRhDragStrength_DragStrength(bool set, double value) { if (set) s_drag_strength = value; return s_drag_strength; }
  /// <summary>Whether dragging normal to the view has its own strength: set, then answered, as above.</summary>
  internal static bool CRhDragStrength_NormalDragStrengthEnabled(bool set, bool value) { if (set) s_normal_drag_strength_enabled = value; return s_normal_drag_strength_enabled; }
  /// <summary>The drag strength normal to the view in percent: set, then answered, as above.</summary>
  internal static double CRhDragStrength_NormalDragStrength(bool set, double value) { if (set) s_normal_drag_strength = value; return s_normal_drag_strength; }
  #endregion

  #region document location (RDK)
  /// <summary>
  /// The location settings of a document's Location page: a handle to the document's sun, which
  /// holds its north angle, latitude and longitude. Zero for an unknown document.
  /// </summary>
  internal static IntPtr RdkInitializeRhinoOptionsLocationBackEnd(uint docSerialNumber, int flags)
  {
    var doc = Rhino.RhinoDoc.FromRuntimeSerialNumber(docSerialNumber);
    return doc == null ? IntPtr.Zero : GCHandle.ToIntPtr(GCHandle.Alloc(doc.RenderSettings.Sun));
  }
  /// <summary>The sun a location back end stands for; null for a zero handle.</summary>
  internal static Rhino.Render.Sun RdkRhinoOptionsLocationBackEnd_Sun(IntPtr pLocationBackEnd)
  {
    return pLocationBackEnd == IntPtr.Zero ? null : GCHandle.FromIntPtr(pLocationBackEnd).Target as Rhino.Render.Sun;
  }
  #endregion

  #region window positions
  /// <summary>Set when the saved window positions are to be reset at the next start.</summary>
  internal static bool ResetWindowPositions;
  internal static void CRhCommandsCallbacks_SetResetWindowPositions(bool reset) { ResetWindowPositions = reset; }
  #endregion

  #region text window (the command line here)
  /// <summary>The host's text window: the title and text go to the command line.</summary>
  internal static void CRhinoTextOut_ShowDialog(string text, string title, bool modal)
  {
    // The modal flag is ignored and the call returns at once. In Rhino a modal text window holds
    // the caller until the user closes it.
    Rhino.RhinoApp.WriteLine(title);
    Rhino.RhinoApp.Write(text);
  }
  #endregion

  #region string arrays
  internal static void ON_StringArray_Append(IntPtr pStrings, string s) { Rhino.Runtime.InteropWrappers.ClassArrayString.FromPointer(pStrings)?.Add(s); }
  internal static int ON_StringArray_Count(IntPtr pConstStrings) { return Rhino.Runtime.InteropWrappers.ClassArrayString.FromPointer(pConstStrings)?.Count ?? 0; }
  /// <summary>Copies the string at the index into the string holder (empty when out of range).</summary>
  internal static void ON_StringArray_Get(IntPtr pConstStrings, int index, IntPtr pStringHolder)
  {
    var items = Rhino.Runtime.InteropWrappers.ClassArrayString.FromPointer(pConstStrings)?.m_items;
    Rhino.Runtime.InteropWrappers.StringWrapper.SetStringOnPointer(pStringHolder, items != null && index >= 0 && index < items.Count ? items[index] : string.Empty);
  }
  #endregion

  #region insert command
  internal enum InsertCommandArgsStringConsts { BlockName, BlockDescription, Url, UrlDescription, SourceArchive, AttributeValues }
  internal enum InsertCommandArgsBoolConsts { DroppingFileOnRhino, InsertSourceArchive, PromptInsertionPoint, PromptRotation, PromptScale, SkipNestedLinkedDefinitions, UniformlyScale }
  internal enum InsertCommandArgsIntConsts { InsertAs, LayerStyle, UpdateType, AttributeValueCount }
  internal enum InsertCommandArgsPointConsts { InsertionPoint, Scale }

  /// <summary>The host's insert command arguments: what the Insert dialog chose, read by the insert run.</summary>
  sealed class InsertCommandArgs
  {
    public readonly Dictionary<InsertCommandArgsStringConsts, string> Strings = new Dictionary<InsertCommandArgsStringConsts, string>();
    public readonly Dictionary<InsertCommandArgsBoolConsts, bool> Bools = new Dictionary<InsertCommandArgsBoolConsts, bool> { { InsertCommandArgsBoolConsts.PromptInsertionPoint, true }, { InsertCommandArgsBoolConsts.UniformlyScale, true } };
    public readonly Dictionary<InsertCommandArgsIntConsts, int> Ints = new Dictionary<InsertCommandArgsIntConsts, int>();
    public readonly Dictionary<InsertCommandArgsPointConsts, Rhino.Geometry.Point3d> Points = new Dictionary<InsertCommandArgsPointConsts, Rhino.Geometry.Point3d> { { InsertCommandArgsPointConsts.InsertionPoint, Rhino.Geometry.Point3d.Origin }, { InsertCommandArgsPointConsts.Scale, new Rhino.Geometry.Point3d(1, 1, 1) } };
    public readonly List<string> AttributeValues = new List<string>();
    public Guid BlockId;
    /// <summary>Degrees about the world z axis.</summary>
    public double Rotation;
    public uint DocSerialNumber;
    public GCHandle Handle;

    public InsertCommandArgs CopyFrom(InsertCommandArgs other)
    {
      if (other == null) return this;
      foreach (var kv in other.Strings) Strings[kv.Key] = kv.Value;
      foreach (var kv in other.Bools) Bools[kv.Key] = kv.Value;
      foreach (var kv in other.Ints) Ints[kv.Key] = kv.Value;
      foreach (var kv in other.Points) Points[kv.Key] = kv.Value;
      AttributeValues.Clear(); AttributeValues.AddRange(other.AttributeValues);
      BlockId = other.BlockId; Rotation = other.Rotation; DocSerialNumber = other.DocSerialNumber;
      return this;
    }
  }

  static InsertCommandArgs InsertArgs(IntPtr p) { return p == IntPtr.Zero ? null : GCHandle.FromIntPtr(p).Target as InsertCommandArgs; }

  internal static IntPtr CRhinoInsertCommandArgs_New(IntPtr pConstSource)
  {
    var args = new InsertCommandArgs().CopyFrom(InsertArgs(pConstSource));
    args.Handle = GCHandle.Alloc(args);
    return GCHandle.ToIntPtr(args.Handle);
  }
  internal static void CRhinoInsertCommandArgs_Delete(IntPtr p) { var args = InsertArgs(p); if (args != null && args.Handle.IsAllocated) args.Handle.Free(); }
  internal static void CRhinoInsertCommandArgs_CopyFrom(IntPtr pConstSource, IntPtr pDest) { InsertArgs(pDest)?.CopyFrom(InsertArgs(pConstSource)); }
  internal static void CRhinoInsertCommandArgs_GetString(IntPtr p, IntPtr pStringHolder, InsertCommandArgsStringConsts which)
  {
    string value = null;
    var args = InsertArgs(p);
    if (args != null) args.Strings.TryGetValue(which, out value);
    Rhino.Runtime.InteropWrappers.StringWrapper.SetStringOnPointer(pStringHolder, value ?? string.Empty);
  }
  /// <summary>Sets a string; for AttributeValues, appends one.</summary>
  internal static void CRhinoInsertCommandArgs_SetString(IntPtr p, string value, InsertCommandArgsStringConsts which)
  {
    var args = InsertArgs(p);
    if (args == null) return;
    if (which == InsertCommandArgsStringConsts.AttributeValues) args.AttributeValues.Add(value ?? string.Empty);
    else args.Strings[which] = value;
  }
  internal static void CRhinoInsertCommandArgs_GetStringWithIndex(IntPtr p, IntPtr pStringHolder, InsertCommandArgsStringConsts which, int index)
  {
    var list = InsertArgs(p)?.AttributeValues;
    Rhino.Runtime.InteropWrappers.StringWrapper.SetStringOnPointer(pStringHolder, which == InsertCommandArgsStringConsts.AttributeValues && list != null && index >= 0 && index < list.Count ? list[index] : string.Empty);
  }
  internal static bool CRhinoInsertCommandArgs_GetBool(IntPtr p, bool defaultValue, InsertCommandArgsBoolConsts which)
  {
    var args = InsertArgs(p);
    return args != null && args.Bools.TryGetValue(which, out var value) ? value : defaultValue;
  }
  internal static void CRhinoInsertCommandArgs_SetBool(IntPtr p, bool value, InsertCommandArgsBoolConsts which) { var args = InsertArgs(p); if (args != null) args.Bools[which] = value; }
  internal static int CRhinoInsertCommandArgs_GetInt(IntPtr p, int defaultValue, InsertCommandArgsIntConsts which)
  {
    var args = InsertArgs(p);
    if (args == null) return defaultValue;
    if (which == InsertCommandArgsIntConsts.AttributeValueCount) return args.AttributeValues.Count;
    return args.Ints.TryGetValue(which, out var value) ? value : defaultValue;
  }
  internal static void CRhinoInsertCommandArgs_SetInt(IntPtr p, int value, InsertCommandArgsIntConsts which) { var args = InsertArgs(p); if (args != null) args.Ints[which] = value; }
  internal static void CRhinoInsertCommandArgs_GetPoint(IntPtr p, ref Rhino.Geometry.Point3d point, InsertCommandArgsPointConsts which)
  {
    var args = InsertArgs(p);
    if (args != null && args.Points.TryGetValue(which, out var value)) point = value;
  }
  internal static void CRhinoInsertCommandArgs_SetPoint(IntPtr p, Rhino.Geometry.Point3d point, InsertCommandArgsPointConsts which) { var args = InsertArgs(p); if (args != null) args.Points[which] = point; }
  internal static Guid CRhinoInsertCommandArgs_GetBlockId(IntPtr p) { return InsertArgs(p)?.BlockId ?? Guid.Empty; }
  internal static void CRhinoInsertCommandArgs_SetBlockId(IntPtr p, Guid id) { var args = InsertArgs(p); if (args != null) args.BlockId = id; }
  internal static double CRhinoInsertCommandArgs_GetRotation(IntPtr p) { return InsertArgs(p)?.Rotation ?? 0; }
  internal static void CRhinoInsertCommandArgs_SetRotation(IntPtr p, double degrees) { var args = InsertArgs(p); if (args != null) args.Rotation = degrees; }
  internal static uint CRhinoInsertCommandArgs_DocSerialNumber(IntPtr p) { return InsertArgs(p)?.DocSerialNumber ?? 0; }
  internal static void CRhinoInsertCommandArgs_SetDocSerialNumber(IntPtr p, uint serialNumber) { var args = InsertArgs(p); if (args != null) args.DocSerialNumber = serialNumber; }

  /// <summary>
  /// The host's insert run on the arguments (the Insert dialog's choices, or its defaults when
  /// scripted, where the block name is asked first; a model file to insert from becomes a new block of its objects): asks
  /// for the insertion point, scale and rotation the arguments leave to a prompt, then adds the block instance (with its attribute
  /// values as user text), or copies of the block's objects (grouped for objects in a group; the
  /// modes are 0 block, 1 objects in a group, 2 objects). Answers a command result.
  /// </summary>
  internal static int CRhinoInsertCommand_Run(IntPtr pArgs, bool interactive)
  {
    var a = InsertArgs(pArgs);
    var doc = a == null ? null : Rhino.RhinoDoc.FromRuntimeSerialNumber(a.DocSerialNumber) ?? Rhino.RhinoDoc.ActiveDoc;
    if (a == null || doc == null) return (int)Rhino.Commands.Result.Failure;
    a.Strings.TryGetValue(InsertCommandArgsStringConsts.BlockName, out var blockName);
    if (!interactive)
    {
      var name = blockName ?? string.Empty;
      var rc = Rhino.Input.RhinoGet.GetString("Name of block to insert", false, ref name);
      if (rc != Rhino.Commands.Result.Success) return (int)rc;
      if (!string.Equals(name, blockName, StringComparison.OrdinalIgnoreCase)) { blockName = name; a.BlockId = Guid.Empty; }
    }
    var idef = a.BlockId != Guid.Empty ? doc.InstanceDefinitions.Find(a.BlockId, true) : null;
    idef = idef ?? doc.InstanceDefinitions.Find(blockName ?? string.Empty);
    a.Bools.TryGetValue(InsertCommandArgsBoolConsts.InsertSourceArchive, out var fromFile);
    a.Strings.TryGetValue(InsertCommandArgsStringConsts.SourceArchive, out var file);
    var fileObjects = new List<Rhino.Geometry.GeometryBase>();
    var fileAttributes = new List<Rhino.DocObjects.ObjectAttributes>();
    if ((idef == null || idef.IsDeleted) && fromFile && doc.ReadModelObjects(file, fileObjects, fileAttributes))
    {
      // A model file becomes a block of the file's objects, named and described as the arguments say.
      a.Strings.TryGetValue(InsertCommandArgsStringConsts.BlockDescription, out var description);
      a.Strings.TryGetValue(InsertCommandArgsStringConsts.Url, out var url);
      a.Strings.TryGetValue(InsertCommandArgsStringConsts.UrlDescription, out var urlDescription);
      a.Ints.TryGetValue(InsertCommandArgsIntConsts.UpdateType, out var updateType);
      int index = doc.InstanceDefinitions.Add(blockName, description, url, urlDescription, Rhino.Geometry.Point3d.Origin, fileObjects, fileAttributes, true);
      doc.InstanceDefinitions.ModifySourceArchive(index, Rhino.FileIO.FileReference.CreateFromFullPath(file), (Rhino.DocObjects.InstanceDefinitionUpdateType)updateType, true);
      idef = doc.InstanceDefinitions.FindIndex(index);
    }
    if (idef == null || idef.IsDeleted)
    {
      Rhino.RhinoApp.WriteLine(fromFile ? string.Format("Unable to read \"{0}\".", file) : string.Format("Block \"{0}\" not found.", blockName));
      return (int)Rhino.Commands.Result.Failure;
    }
    a.Strings[InsertCommandArgsStringConsts.BlockName] = idef.Name;
    a.BlockId = idef.Id;

    var point = a.Points[InsertCommandArgsPointConsts.InsertionPoint];
    if (a.Bools.TryGetValue(InsertCommandArgsBoolConsts.PromptInsertionPoint, out var promptPoint) && promptPoint)
    {
      var rc = Rhino.Input.RhinoGet.GetPoint("Insertion point", false, out point);
      if (rc != Rhino.Commands.Result.Success) return (int)rc;
      a.Points[InsertCommandArgsPointConsts.InsertionPoint] = point;
    }
    var scale = a.Points[InsertCommandArgsPointConsts.Scale];
    if (a.Bools.TryGetValue(InsertCommandArgsBoolConsts.PromptScale, out var promptScale) && promptScale)
    {
      double factor = scale.X;
      var rc = Rhino.Input.RhinoGet.GetNumber("Scale factor", false, ref factor);
      if (rc != Rhino.Commands.Result.Success) return (int)rc;
      a.Points[InsertCommandArgsPointConsts.Scale] = scale = new Rhino.Geometry.Point3d(factor, factor, factor);
    }
    if (a.Bools.TryGetValue(InsertCommandArgsBoolConsts.PromptRotation, out var promptRotation) && promptRotation)
    {
      var rc = Rhino.Input.RhinoGet.GetNumber("Rotation angle", false, ref a.Rotation);
      if (rc != Rhino.Commands.Result.Success) return (int)rc;
    }

    var xform = Rhino.Geometry.Transform.Translation(new Rhino.Geometry.Vector3d(point))
      * Rhino.Geometry.Transform.Rotation(Rhino.RhinoMath.ToRadians(a.Rotation), Rhino.Geometry.Point3d.Origin)
      * Rhino.Geometry.Transform.Scale(Rhino.Geometry.Plane.WorldXY, scale.X, scale.Y, scale.Z);
    a.Ints.TryGetValue(InsertCommandArgsIntConsts.InsertAs, out var insertAs);
    if (insertAs == 0)
    {
      var attributes = doc.CreateDefaultAttributes();
      var fields = Rhino.Runtime.TextFields.GetInstanceAttributeFields(idef);
      for (int i = 0; i < fields.Length && i < a.AttributeValues.Count; i++)
        attributes.SetUserString(fields[i].Key, a.AttributeValues[i]);
      if (doc.Objects.AddInstanceObject(idef.Index, xform, attributes) == Guid.Empty) return (int)Rhino.Commands.Result.Failure;
    }
    else
    {
      var ids = new List<Guid>();
      foreach (var obj in idef.GetObjects())
      {
        var geometry = obj.Geometry?.Duplicate();
        if (geometry == null || !geometry.Transform(xform)) continue;
        ids.Add(doc.Objects.Add(geometry, obj.Attributes));
      }
      if (ids.Count == 0) return (int)Rhino.Commands.Result.Failure;
      if (insertAs == 1) doc.Groups.Add(ids);
    }
    doc.Views.Redraw();
    return (int)Rhino.Commands.Result.Success;
  }
  #endregion

  #region document properties pages
  /// <summary>The scripted linetype page: lists the document's linetypes and their patterns on the command line.</summary>
  internal static int RHC_RhDocPropsLinetypeRunScript(uint docSerialNumber)
  {
    var doc = Rhino.RhinoDoc.FromRuntimeSerialNumber(docSerialNumber);
    if (doc == null) return (int)Rhino.Commands.Result.Failure;
    foreach (var lt in doc.Linetypes)
      Rhino.RhinoApp.WriteLine(lt.Name + ": " + lt.PatternString(true));
    return (int)Rhino.Commands.Result.Success;
  }

  /// <summary>The scripted hatch pattern page: lists the document's hatch patterns on the command line.</summary>
  internal static int RHC_RhDocPropsHatchPatternRunScript(uint docSerialNumber)
  {
    var doc = Rhino.RhinoDoc.FromRuntimeSerialNumber(docSerialNumber);
    if (doc == null) return (int)Rhino.Commands.Result.Failure;
    foreach (var hp in doc.HatchPatterns)
      Rhino.RhinoApp.WriteLine(hp.Name + (string.IsNullOrEmpty(hp.Description) ? "" : ": " + hp.Description));
    return (int)Rhino.Commands.Result.Success;
  }
  #endregion
  #region dimension layer
  /// <summary>The layer new annotations go on, per document serial number; a document not listed puts them on the current layer.</summary>
  internal static readonly Dictionary<uint, int> DimensionLayers = new Dictionary<uint, int>();
  internal static bool RHC_RhUseDimensionLayer(uint docSerialNumber) { return DimensionLayers.ContainsKey(docSerialNumber); }
  /// <summary>The dimension layer's index; -2147483647 when the document has none.</summary>
  internal static int RHC_RhGetDimensionLayerIndex(uint docSerialNumber) { return DimensionLayers.TryGetValue(docSerialNumber, out var index) ? index : -2147483647; }
  #endregion
}
