// Stand-in for the host's render content (materials, textures, environments): named fields and
// child contents in named slots, kept in memory; XML holds the type, name, notes, tags and fields.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;

namespace Rhino.Render
{
  public abstract class RenderContent : IDisposable
  {
    public enum ChangeContexts { UI = 0, Drop = 1, AutoUI = 2, Program = 3, Ignore = 4, Tree = 5, Undo = 6, FieldInit = 7, Serialize = 8, RealTimeUI = 9 }

    class Slot { public RenderContent Child; public bool On = true; public double Amount = 100.0; }
    readonly Dictionary<string, Slot> m_slots = new Dictionary<string, Slot>(StringComparer.Ordinal);
    int m_change_depth;
    bool m_changed_while_open;

    protected RenderContent()
    {
      Fields = new Fields.FieldDictionary { Owner = this };
    }

    public Guid Id { get; set; } = Guid.NewGuid();
    public string Name { get; set; } = string.Empty;
    public string Notes { get; set; } = string.Empty;
    public string Tags { get; set; } = string.Empty;
    public virtual Guid TypeId => GetType().GUID;
    public virtual string TypeName => GetType().Name;
    public virtual string TypeDescription => TypeName;
    internal abstract string Kind { get; }
    public string DisplayName => Name;
    /// <summary>Opens the content in the host's modal content editor: there is no editor here, so the edit is cancelled (null).</summary>
    public RenderContent Edit() { return null; }
    /// <summary>The buttons of the content instance browser.</summary>
    public enum ContentInstanceBrowserButtons { None = 0, Ok = 1, OkCancel = 2 }
    /// <summary>The content instance browser: a dialog listing the document's contents of the kinds, with the one of
    /// the id selected. True with the selected id when the dialog is accepted (OK, or closed when it has no buttons);
    /// false when cancelled.</summary>
    public static bool ShowContentInstanceBrowser(RhinoDoc doc, ref Guid instanceId, RenderContentKind kinds, ContentInstanceBrowserButtons buttons)
    {
      if (doc == null) return false;
      var contents = new List<RenderContent>();
      if ((kinds & RenderContentKind.Material) != 0) contents.AddRange(doc.RenderMaterials);
      if ((kinds & RenderContentKind.Environment) != 0) contents.AddRange(doc.RenderEnvironments);
      if ((kinds & RenderContentKind.Texture) != 0) contents.AddRange(doc.RenderTextures);
      var list = new Eto.Forms.ListBox { Height = 300, Width = 300 };
      foreach (var c in contents) list.Items.Add(new Eto.Forms.ListItem { Text = c.DisplayName + " (" + c.Kind + ")", Key = c.Id.ToString() });
      list.SelectedKey = instanceId.ToString();
      var dialog = new Eto.Forms.Dialog<bool> { Title = "Content Instance Browser", Resizable = true, Result = buttons == ContentInstanceBrowserButtons.None };
      var layout = new Eto.Forms.DynamicLayout { Padding = 5, Spacing = new Eto.Drawing.Size(5, 5) };
      layout.Add(list, yscale: true);
      if (buttons != ContentInstanceBrowserButtons.None)
      {
        dialog.DefaultButton = new Eto.Forms.Button { Text = "OK" };
        dialog.DefaultButton.Click += (s, e) => dialog.Close(true);
        var row = new Eto.Forms.StackLayout { Orientation = Eto.Forms.Orientation.Horizontal, Spacing = 5, Items = { dialog.DefaultButton } };
        if (buttons == ContentInstanceBrowserButtons.OkCancel)
        {
          dialog.AbortButton = new Eto.Forms.Button { Text = "Cancel" };
          dialog.AbortButton.Click += (s, e) => dialog.Close(false);
          row.Items.Add(dialog.AbortButton);
        }
        layout.Add(row);
      }
      dialog.Content = layout;
      if (!dialog.ShowModal()) return false;
      if (Guid.TryParse(list.SelectedKey, out var selected)) instanceId = selected;
      return true;
    }
    /// <summary>The content's icon at the size: nothing is rendered here, so a blank image.</summary>
    public bool Icon(System.Drawing.Size size, out System.Drawing.Bitmap bitmap)
    {
      bitmap = size.Width > 0 && size.Height > 0 ? new System.Drawing.Bitmap(size.Width, size.Height) : null;
      return bitmap != null;
    }
    public Fields.FieldDictionary Fields { get; }

    RenderContentStyles m_styles;
    /// <summary>The styles the content shows in its editors.</summary>
    public RenderContentStyles Styles => m_styles;
    /// <summary>Takes the other content's fields and children, when it is of the same kind.</summary>
    public bool MatchData(RenderContent oldContent)
    {
      if (oldContent == null || oldContent == this || oldContent.Kind != Kind) return false;
      Fields.CopyFrom(oldContent.Fields);
      foreach (var kv in oldContent.m_slots)
      {
        var s = GetSlot(kv.Key);
        s.On = kv.Value.On; s.Amount = kv.Value.Amount;
        if (kv.Value.Child != null) { s.Child = kv.Value.Child.MakeCopy(); s.Child.Parent = this; }
      }
      OnFieldChanged(ChangeContexts.Program);
      return true;
    }
    protected void ModifyRenderContentStyles(RenderContentStyles stylesToAdd, RenderContentStyles stylesToRemove) { m_styles = (m_styles | stylesToAdd) & ~stylesToRemove; }

    /// <summary>A hash of what the content renders: its type, its fields but the ones named (separated by ';') and its children.</summary>
    public uint RenderHashExclude(CrcRenderHashFlags flags, string excludeParameterNames)
    {
      return CalculateRenderHash2(flags, (excludeParameterNames ?? string.Empty).Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries));
    }
    protected virtual uint CalculateRenderHash2(CrcRenderHashFlags flags, string[] excludeParameterNames)
    {
      unchecked
      {
        uint hash = (uint)TypeId.GetHashCode();
        foreach (var field in Fields)
          if (Array.IndexOf(excludeParameterNames ?? new string[0], field.Name) < 0)
            hash = hash * 31 + (uint)(field.Name.GetHashCode() ^ (field.ValueAsObject()?.GetHashCode() ?? 0));
        foreach (var kv in m_slots)
          if (kv.Value.Child != null)
            hash = hash * 31 + kv.Value.Child.CalculateRenderHash2(flags, excludeParameterNames);
        return hash;
      }
    }

    public RhinoDoc DocumentOwner { get; internal set; }
    RhinoDoc m_assoc;
    /// <summary>The document the content belongs to: its owner, the one it was tied to, or its parent's.</summary>
    public RhinoDoc DocumentAssoc { get { return DocumentOwner ?? m_assoc ?? Parent?.DocumentAssoc; } set { m_assoc = value; } }
    public RhinoDoc Document => DocumentAssoc;
    /// <summary>Whether the content comes from a linked file; this stand-in links no files.</summary>
    public bool IsReference() { return false; }
    /// <summary>Number of uses in its document: those of the document materials tied to this content.</summary>
    public int UseCount() { return DocumentOwner == null ? 0 : DocumentOwner.Materials.Where(m => m.RenderMaterialInstanceId == Id).Sum(m => m.UseCount); }
    /// <summary>The length unit of the content's document (none for free contents).</summary>
    public LengthUnit ModelUnits => DocumentAssoc?.ModelUnits ?? LengthUnit.None;
    public bool IsHiddenByAutoDelete { get; internal set; }
    public bool IsDefaultInstance { get; internal set; }

    public RenderContent Parent { get; private set; }
    public RenderContent TopLevelParent => Parent == null ? this : Parent.TopLevelParent;
    public RenderContent FirstChild => Parent == null && m_slots.Count == 0 ? null : m_slots.Values.Select(s => s.Child).FirstOrDefault(c => c != null);
    public RenderContent NextSibling
    {
      get
      {
        if (Parent == null) return null;
        var children = Parent.m_slots.Values.Select(s => s.Child).Where(c => c != null).ToList();
        int i = children.IndexOf(this);
        return i >= 0 && i + 1 < children.Count ? children[i + 1] : null;
      }
    }
    /// <summary>The files the content and its child contents use (the image files of its textures).</summary>
    public string[] GetEmbeddedFilesList()
    {
      var files = new System.Collections.Generic.List<string>();
      void Collect(RenderContent content)
      {
        if (content is RenderTexture texture && !string.IsNullOrEmpty(texture.Filename)) files.Add(texture.Filename);
        foreach (var child in content.m_slots.Values.Select(s => s.Child).Where(c => c != null)) Collect(child);
      }
      Collect(this);
      return files.Distinct(StringComparer.OrdinalIgnoreCase).ToArray();
    }
    public string ChildSlotName => Parent?.m_slots.FirstOrDefault(kv => kv.Value.Child == this).Key;
    public RenderContent FindChild(string childSlotName) { return m_slots.TryGetValue(childSlotName ?? string.Empty, out var s) ? s.Child : null; }
    public bool SetChild(RenderContent renderContent, string childSlotName) { return SetChild(renderContent, childSlotName, ChangeContexts.Program); }
    public bool SetChild(RenderContent renderContent, string childSlotName, ChangeContexts changeContexts)
    {
      if (string.IsNullOrEmpty(childSlotName) || renderContent == this) return false;
      if (renderContent != null && renderContent.Parent != null) return false;
      var slot = GetSlot(childSlotName);
      if (slot.Child != null) slot.Child.Parent = null;
      slot.Child = renderContent;
      if (renderContent != null) renderContent.Parent = this;
      OnFieldChanged(changeContexts);
      return true;
    }
    Slot GetSlot(string name) { if (!m_slots.TryGetValue(name, out var s)) m_slots[name] = s = new Slot(); return s; }
    public bool ChildSlotOn(string childSlotName) { return m_slots.TryGetValue(childSlotName ?? string.Empty, out var s) && s.On && s.Child != null; }
    public bool SetChildSlotOn(string childSlotName, bool bOn, ChangeContexts cc) { GetSlot(childSlotName).On = bOn; OnFieldChanged(cc); return true; }
    public double ChildSlotAmount(string childSlotName) { return m_slots.TryGetValue(childSlotName ?? string.Empty, out var s) ? s.Amount : 100.0; }
    public bool SetChildSlotAmount(string childSlotName, double amount, ChangeContexts cc) { GetSlot(childSlotName).Amount = amount; OnFieldChanged(cc); return true; }

    public void BeginChange(ChangeContexts changeContext) { m_change_depth++; }
    public bool EndChange()
    {
      if (m_change_depth == 0) return false;
      if (--m_change_depth == 0 && m_changed_while_open) { m_changed_while_open = false; RaiseChanged(ChangeContexts.Program); }
      return true;
    }
    internal void OnFieldChanged(ChangeContexts cc)
    {
      if (m_change_depth > 0) { m_changed_while_open = true; return; }
      RaiseChanged(cc);
    }
    void RaiseChanged(ChangeContexts cc)
    {
      var top = TopLevelParent;
      if (top.DocumentOwner == null) return;
      // The event carries a copy of the content as it stood at its previous event.
      var before = top.m_before;
      top.m_before = top.MakeCopy();
      ContentChanged?.Invoke(top, new RenderContentChangedEventArgs(top, cc, before));
    }

    public static event EventHandler<RenderContentChangedEventArgs> ContentChanged;
    public static event EventHandler<RenderContentEventArgs> ContentAdded;
    public static event EventHandler<RenderContentEventArgs> ContentDeleting;
    public static event EventHandler<RenderContentEventArgs> ContentDeleted;
    public static event EventHandler<RenderContentEventArgs> ContentReplaced;
    RenderContent m_before;
    internal static void RaiseAdded(RenderContent c) { c.m_before = c.MakeCopy(); ContentAdded?.Invoke(c, new RenderContentEventArgs(c)); }
    internal static void RaiseDeleting(RenderContent c) { ContentDeleting?.Invoke(c, new RenderContentEventArgs(c)); }
    /// <summary>A new content of the kind the type id names, added to the document; the stand-in makes textures only
    /// (the ids of <see cref="ContentUuids"/> named "...TextureType"), any other id gives null.</summary>
    public static RenderContent Create(RhinoDoc doc, Guid typeId)
    {
      var kind = typeof(ContentUuids).GetProperties().FirstOrDefault(p => p.PropertyType == typeof(Guid) && p.Name.EndsWith("TextureType", StringComparison.Ordinal) && (Guid)p.GetValue(null) == typeId);
      if (kind == null) return null;
      var texture = new BasicRenderTexture { m_type_id = typeId, Name = kind.Name.Substring(0, kind.Name.Length - "TextureType".Length) };
      doc?.RenderTextures.Add(texture);
      return texture;
    }
    internal static void RaiseDeleted(RenderContent c) { ContentDeleted?.Invoke(c, new RenderContentEventArgs(c)); }
    internal static void RaiseReplaced(RenderContent c) { ContentReplaced?.Invoke(c, new RenderContentEventArgs(c)); }

    /// <summary>A new content of the same kind; a plug-in's content class is made through its parameterless constructor.</summary>
    internal virtual RenderContent CreateEmpty() { return (RenderContent)Activator.CreateInstance(GetType(), true); }
    /// <summary>Puts the new content in this one's place in the document's table.</summary>
    public bool Replace(RenderContent newContent)
    {
      var doc = DocumentOwner;
      if (doc == null || newContent == null || newContent.Kind != Kind) return false;
      switch (this)
      {
        case RenderMaterial m: return doc.RenderMaterials.ReplaceContent(m, (RenderMaterial)newContent);
        case RenderTexture t: return doc.RenderTextures.ReplaceContent(t, (RenderTexture)newContent);
        case RenderEnvironment e: return doc.RenderEnvironments.ReplaceContent(e, (RenderEnvironment)newContent);
        default: return false;
      }
    }

    /// <summary>A free copy with a new id: fields, slots and children are copied.</summary>
    public RenderContent MakeCopy()
    {
      var copy = CreateEmpty();
      copy.Name = Name; copy.Notes = Notes; copy.Tags = Tags;
      copy.Fields.CopyFrom(Fields);
      foreach (var kv in m_slots)
      {
        var s = copy.GetSlot(kv.Key);
        s.On = kv.Value.On; s.Amount = kv.Value.Amount;
        if (kv.Value.Child != null) { s.Child = kv.Value.Child.MakeCopy(); s.Child.Parent = copy; }
      }
      return copy;
    }

    /// <summary>The content as XML: kind, type, name, notes, tags, fields and children.</summary>
    public string Xml => ToXml().ToString();
    /// <summary>A CRC-32 of the content's XML: equal for contents with the same settings.</summary>
    public uint RenderHash
    {
      get
      {
        var e = ToXml();
        e.SetAttributeValue("instance-id", null);
        uint crc = 0xFFFFFFFFu;
        foreach (var b in System.Text.Encoding.UTF8.GetBytes(e.ToString()))
        {
          crc ^= b;
          for (int k = 0; k < 8; k++) crc = (crc & 1) != 0 ? (crc >> 1) ^ 0xEDB88320u : crc >> 1;
        }
        return ~crc;
      }
    }
    XElement ToXml()
    {
      var e = new XElement(Kind, new XAttribute("type-id", TypeId), new XAttribute("instance-id", Id), new XAttribute("name", Name ?? ""),
        new XAttribute("notes", Notes ?? ""), new XAttribute("tags", Tags ?? ""));
      foreach (var f in Fields)
      {
        var v = f.ValueAsObject();
        e.Add(new XElement("field", new XAttribute("name", f.Name), new XAttribute("type", v?.GetType().Name ?? "null"), FormatValue(v)));
      }
      foreach (var kv in m_slots)
      {
        var slot = new XElement("slot", new XAttribute("name", kv.Key), new XAttribute("on", kv.Value.On), new XAttribute("amount", kv.Value.Amount.ToString("R", CultureInfo.InvariantCulture)));
        if (kv.Value.Child != null) slot.Add(kv.Value.Child.ToXml());
        e.Add(slot);
      }
      return e;
    }
    static string FormatValue(object v)
    {
      switch (v)
      {
        case null: return "";
        case Display.Color4f c: return string.Join(",", c.R.ToString("R", CultureInfo.InvariantCulture), c.G.ToString("R", CultureInfo.InvariantCulture), c.B.ToString("R", CultureInfo.InvariantCulture), c.A.ToString("R", CultureInfo.InvariantCulture));
        case double d: return d.ToString("R", CultureInfo.InvariantCulture);
        case float f: return f.ToString("R", CultureInfo.InvariantCulture);
        default: return Convert.ToString(v, CultureInfo.InvariantCulture);
      }
    }
    static object ParseValue(string type, string text)
    {
      var inv = CultureInfo.InvariantCulture;
      switch (type)
      {
        case "Boolean": return bool.Parse(text);
        case "Int32": return int.Parse(text, inv);
        case "Single": return float.Parse(text, inv);
        case "Double": return double.Parse(text, inv);
        case "Guid": return Guid.Parse(text);
        case "Color4f":
          var p = text.Split(',').Select(s => float.Parse(s, inv)).ToArray();
          return new Display.Color4f(p[0], p[1], p[2], p[3]);
        default: return text;
      }
    }
    static RenderContent FromXml(XElement e)
    {
      RenderContent c;
      // The content keeps the kind (checker, glass...) its type id names.
      var typed = Guid.TryParse((string)e.Attribute("type-id"), out var type) && type != Guid.Empty;
      switch (e.Name.LocalName)
      {
        case "material": c = typed ? new BasicRenderMaterial { m_type_id = type } : new BasicRenderMaterial(); break;
        case "texture": c = typed ? new BasicRenderTexture { m_type_id = type } : new BasicRenderTexture(); break;
        case "environment": c = typed ? new BasicRenderEnvironment { m_type_id = type } : new BasicRenderEnvironment(); break;
        default: return null;
      }
      c.Name = (string)e.Attribute("name") ?? ""; c.Notes = (string)e.Attribute("notes") ?? ""; c.Tags = (string)e.Attribute("tags") ?? "";
      foreach (var f in e.Elements("field"))
      {
        var v = ParseValue((string)f.Attribute("type"), f.Value);
        c.Fields.SetFromXml((string)f.Attribute("name"), v);
      }
      foreach (var s in e.Elements("slot"))
      {
        var slot = c.GetSlot((string)s.Attribute("name"));
        slot.On = (bool?)s.Attribute("on") ?? true;
        slot.Amount = double.Parse((string)s.Attribute("amount") ?? "100", CultureInfo.InvariantCulture);
        var child = s.Elements().FirstOrDefault();
        if (child != null) { slot.Child = FromXml(child); if (slot.Child != null) slot.Child.Parent = c; }
      }
      return c;
    }
    static readonly System.Collections.Generic.List<Type> s_registered_types = new System.Collections.Generic.List<Type>();
    /// <summary>Registers the assembly's render content classes for the plug-in with the id; the types registered.</summary>
    public static Type[] RegisterContent(System.Reflection.Assembly assembly, Guid pluginId)
    {
      if (assembly == null) return new Type[0];
      var types = System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Where(assembly.GetExportedTypes(), t => !t.IsAbstract && typeof(RenderContent).IsAssignableFrom(t)));
      foreach (var t in types) if (!s_registered_types.Contains(t)) s_registered_types.Add(t);
      return types;
    }
    /// <summary>The render content classes registered so far.</summary>
    internal static Type[] RegisteredTypes => s_registered_types.ToArray();
    /// <summary>Registers the plug-in's render content classes; the types registered.</summary>
    public static Type[] RegisterContent(PlugIns.PlugIn plugin)
    {
      if (plugin == null) return new Type[0];
      var types = System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Where(plugin.Assembly.GetExportedTypes(), t => !t.IsAbstract && typeof(RenderContent).IsAssignableFrom(t)));
      foreach (var t in types) if (!s_registered_types.Contains(t)) s_registered_types.Add(t);
      return types;
    }
    public static RenderContent FromXml(string xml) { return FromXml(xml, null); }
    public static RenderContent FromXml(string xml, RhinoDoc doc)
    {
      if (string.IsNullOrEmpty(xml)) return null;
      try { return FromXml(XElement.Parse(xml)); }
      catch (System.Xml.XmlException) { return null; }
    }
    public enum EmbedFilesChoice { NeverEmbed = 0, AlwaysEmbed = 1, AskUser = 2 }
    /// <summary>Saves the content as XML (the form LoadFromFile reads); files it names are referred to, not embedded.</summary>
    public bool SaveToFile(string filename, EmbedFilesChoice embedFilesChoice)
    {
      if (string.IsNullOrEmpty(filename)) return false;
      try { System.IO.File.WriteAllText(filename, Xml); return true; }
      catch (System.IO.IOException) { return false; }
      catch (UnauthorizedAccessException) { return false; }
    }
    /// <summary>Loads content saved as XML by this program; an image file becomes a bitmap texture of it (without a name); other file formats are not read.</summary>
    public static RenderContent LoadFromFile(string filename)
    {
      if (!System.IO.File.Exists(filename)) return null;
      var content = FromXml(System.IO.File.ReadAllText(filename));
      if (content != null) return content;
      try { using (System.Drawing.Image.FromFile(filename)) { } }
      catch (OutOfMemoryException) { return null; }
      catch (ArgumentException) { return null; }
      var texture = new BasicRenderTexture();
      texture.Fields.Set("filename", filename);
      return texture;
    }

    /// <summary>The content with the id in the document's material, texture and environment tables, children included.</summary>
    public static RenderContent FromId(RhinoDoc document, Guid id)
    {
      var docs = document != null ? new[] { document } : new RhinoDoc[0];
      foreach (var d in docs)
      {
        IEnumerable<RenderContent> all = d.RenderMaterials.Cast<RenderContent>().Concat(d.RenderTextures).Concat(d.RenderEnvironments);
        foreach (var c in all) { var found = c.FindById(id); if (found != null) return found; }
      }
      return null;
    }
    RenderContent FindById(Guid id)
    {
      if (Id == id) return this;
      foreach (var s in m_slots.Values) { var f = s.Child?.FindById(id); if (f != null) return f; }
      return null;
    }

    /// <summary>No native object stands behind the stand-in's content.</summary>
    public IntPtr CppPointer => IntPtr.Zero;
    /// <summary>Raised when a preview made in the background is ready; the stand-in makes its previews at once, so it is not raised.</summary>
    public static event EventHandler<PreviewRenderedEventArgs> PreviewRendered { add { } remove { } }
    /// <summary>The preview scene for the content, at the appearance's rotation and scale.</summary>
    public PreviewSceneServer NewPreviewSceneServer(SceneServerData data) { return new PreviewSceneServer(data); }
    /// <summary>A plain preview image: a texture drawn over the unit square, other content filled with its colour (a material's diffuse colour, else grey).</summary>
    public static System.Drawing.Bitmap GenerateRenderContentPreview(LinearWorkflow lwf, RenderContent c, int width, int height, bool bSuppressLocalMapping, PreviewJobSignature pjs, PreviewAppearance pa, ref Utilities.PreviewRenderResult result)
    {
      var bitmap = PlainPreview(c, width, height);
      result = bitmap != null ? Utilities.PreviewRenderResult.Success : Utilities.PreviewRenderResult.Fail;
      return bitmap;
    }
    /// <summary>The plain preview image, as GenerateRenderContentPreview makes it.</summary>
    public static System.Drawing.Bitmap GenerateQuickContentPreview(RenderContent c, int width, int height, PreviewSceneServer psc, bool bSuppressLocalMapping, int reason, ref Commands.Result result)
    {
      var bitmap = PlainPreview(c, width, height);
      result = bitmap != null ? Commands.Result.Success : Commands.Result.Failure;
      return bitmap;
    }
    static System.Drawing.Bitmap PlainPreview(RenderContent c, int width, int height)
    {
      if (c == null || width < 1 || height < 1) return null;
      var bitmap = new System.Drawing.Bitmap(width, height);
      if (c is RenderTexture texture && texture.GenerateTextureSimulation(ref bitmap, RenderTexture.TextureEvaluatorFlags.Normal)) return bitmap;
      var colour = c is RenderMaterial material ? material.SimulateMaterial(true).DiffuseColor : System.Drawing.Color.Gray;
      using (var g = System.Drawing.Graphics.FromImage(bitmap)) g.Clear(colour);
      return bitmap;
    }

    public virtual void Dispose() { }
    public override string ToString() { return Name; }
  }
}
