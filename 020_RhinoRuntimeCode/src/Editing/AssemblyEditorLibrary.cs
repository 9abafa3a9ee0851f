/*
 * Builds a browsable, lazily expanded tree of an assembly's public API for the editor, reading the
 * module with Mono.Cecil and, when an XML doc file sits beside it, summaries and exclusion flags
 * from that file. The module root expands into namespaces, namespaces into types, and types into
 * grouped constructors, fields, properties, methods and events, or into constants for enums. The
 * filtered expansion instead flattens each namespace, placing matching types and members directly
 * under it and dropping namespaces that end up empty. Each node gets a relative URI built by
 * appending segments to its parent's URI, and a card whose documentation links come from an
 * optional UrlBuilder. All expansion runs synchronously and returns an already completed task.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

using Mono.Cecil;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Editing
{
  /// <summary>
  /// Library over one assembly module; tree nodes are P paths (expandable) and E entries (leaves),
  /// created by the static Get and TryGet helpers and attached by the Expand methods.
  /// </summary>
  public class AssemblyEditorLibrary : EditorLibrary
  {
    /// <summary>
    /// Supplies documentation links for namespaces, types and each member kind; the results go into
    /// node cards, and when no builder is given every card gets Display.UriSet.Empty instead.
    /// </summary>
    public abstract class UrlBuilder
    {
      protected readonly Uri m_baseUri;

      #region API

      public abstract Display.UriSet CreateUri(string nameSpace);
      public abstract Display.UriSet CreateUri(TypeDefinition typeDef);
      public abstract Display.UriSet CreateUri(TypeDefinition typeDef, MethodDefinition methodDef);
      public abstract Display.UriSet CreateUri(TypeDefinition typeDef, FieldDefinition fieldDef);
      public abstract Display.UriSet CreateUri(TypeDefinition typeDef, PropertyDefinition propertyDef);
      public abstract Display.UriSet CreateUri(TypeDefinition typeDef, EventDefinition eventDef);

      #endregion

      protected UrlBuilder(Uri baseUri) { m_baseUri = baseUri; }
    }

    /// <summary>
    /// Expandable node that may carry the Cecil type it stands for, so ExpandEnum and ExpandType
    /// can recover it later.
    /// </summary>
    protected class P : EditorLibraryPath
    {
      protected TypeDefinition m_type;

      public P(EditorLibraryKind kind, Uri uri, EditorLibraryCard card, EditorLibraryAttribute attributes) : base(kind, uri, card, attributes) { }
      public P(EditorLibraryKind kind, Uri uri, string title, EditorLibraryCard card, EditorLibraryAttribute attributes) : base(kind, uri, title, card, attributes) { }
      public P(TypeDefinition type, EditorLibraryKind kind, Uri uri, string title) : base(kind, uri, title, EditorLibraryCard.Empty, EditorLibraryAttribute.Empty) { m_type = type; }
      public P(TypeDefinition type, EditorLibraryKind kind, Uri uri, EditorLibraryCard card, EditorLibraryAttribute attributes) : base(kind, uri, card, attributes) { m_type = type; }
      public P(TypeDefinition type, EditorLibraryKind kind, Uri uri, string title, EditorLibraryCard card, EditorLibraryAttribute attributes) : base(kind, uri, title, card, attributes) { m_type = type; }
      /// <summary>
      /// Returns false for nodes made without a type, such as the module root and namespaces, so
      /// type expansion does nothing on them.
      /// </summary>
      public bool TryGetType(out TypeDefinition td)
      { td = m_type; return !(td is null); }
    }

    protected class E : EditorLibraryEntry
    {
      protected TypeDefinition m_type;

      public E(EditorLibrary library, EditorLibraryCard card, EditorLibraryAttribute attributes) : base(library, card, attributes) { }
      public E(EditorLibraryKind kind, Uri uri, string name, EditorLibraryCard card, EditorLibraryAttribute attributes) : base(kind, uri, name, card, attributes) { }
    }

    /// <summary>
    /// Member names left out of field, property, method and event listings; enum constants are not
    /// checked against this list.
    /// </summary>
    protected static readonly string[] s_exclude = new string[] {
      "ToString",
      "Equals",
      "GetHashCode",
      "ReferenceEquals",
      "GetType",
      "Dispose"
    };

    protected readonly ModuleDefinition m_module;
    /// <summary>
    /// Null when no XML doc file was found, so every use goes through a null check or the
    /// null-conditional operator.
    /// </summary>
    protected readonly AssemblySummaryReader m_docs;
    /// <summary>
    /// Null when no builder was passed in, in which case cards fall back to Display.UriSet.Empty.
    /// </summary>
    protected readonly UrlBuilder m_urls;
    protected readonly P m_root;

    public static AssemblyEditorLibrary FromAssembly(string assemblyPath) =>
      new AssemblyEditorLibrary(assemblyPath, null, null, false);

    public static AssemblyEditorLibrary FromAssembly(System.Reflection.Assembly assembly) =>
      FromAssembly(assembly.Location);

    [DataConstructor]
    protected AssemblyEditorLibrary() { }

    /// <summary>
    /// When xmlFile is null or empty it defaults to the assembly path with an .xml extension, e.g.
    /// C:\libs\Foo.dll becomes C:\libs\Foo.xml; docs are loaded only if that file exists.
    /// </summary>
    public AssemblyEditorLibrary(string file, string xmlFile = null, UrlBuilder urls = null, bool isLegacy = false) :
      base()
    {
      if (string.IsNullOrEmpty(xmlFile))
      {
        var folder = Path.GetDirectoryName(file);
        var fileName = Path.GetFileNameWithoutExtension(file);
        xmlFile = Path.Combine(folder, fileName + ".xml");
      }

      if (File.Exists(xmlFile))
        m_docs = new AssemblySummaryReader(xmlFile);

      m_module = ModuleDefinition.ReadModule(file);

      m_urls = urls;

      // The root has an empty URI, so namespace and type URIs begin with their own names.
      m_root = new P(EditorLibraryKind.Module, Storage.StorageExtensions.EmptyUri, EditorLibraryCard.Empty, EditorLibraryAttribute.Empty);

      Name = m_module.Assembly.Name.Name;
      // The trailing slash makes the assembly name a directory segment, so relative node URIs
      // resolve beneath it rather than replacing it.
      Base = new Uri(RhinoCode.Base, Name + "/");
      Version = m_module.Assembly.Name.Version;
      IsLegacy = isLegacy;
    }

    #region EditorLibrary<P,E>

    public override EditorLibraryPath GetRootPath() => m_root;

    /// <summary>
    /// Dispatches on node kind; paths that are not P and kinds such as members or constants are
    /// ignored, and the token is never checked.
    /// </summary>
    public override Task Expand(EditorLibraryPath path, CancellationToken token)
    {
      if (path is P p)
      {
        switch (p.Kind)
        {
          case EditorLibraryKind.Module: ExpandRoot(); break;
          case EditorLibraryKind.Namespace: ExpandNamespace(p); break;
          case EditorLibraryKind.Enum: ExpandEnum(p); break;
          case EditorLibraryKind.Class:
          case EditorLibraryKind.Struct:
          case EditorLibraryKind.Union: ExpandType(p); break;
        }
      }

      return Task.CompletedTask;
    }

    /// <summary>
    /// Same dispatch as the unfiltered overload, but the module and namespace cases apply the
    /// filter; enums and types expand in full.
    /// </summary>
    public override Task Expand(EditorLibraryPath path, EditorLibraryFilter filter, CancellationToken token)
    {
      if (path is P p)
      {
        switch (p.Kind)
        {
          case EditorLibraryKind.Module: ExpandRoot(filter); break;
          case EditorLibraryKind.Namespace: ExpandNamespace(p, filter); break;
          case EditorLibraryKind.Enum: ExpandEnum(p); break;
          case EditorLibraryKind.Class:
          case EditorLibraryKind.Struct:
          case EditorLibraryKind.Union: ExpandType(p); break;
        }
      }

      return Task.CompletedTask;
    }

    /// <summary>
    /// Resets only module, namespace, class, struct and union nodes.
    /// </summary>
    public override Task Reduce(EditorLibraryPath path)
    {
      switch (path.Kind)
      {
        case EditorLibraryKind.Module:
        case EditorLibraryKind.Namespace:
        case EditorLibraryKind.Class:
        case EditorLibraryKind.Struct:
        case EditorLibraryKind.Union: path.Reset(); break;
      }
      return Task.CompletedTask;
    }

    #endregion

    #region Expanding

    private void ExpandRoot()
    {
      // Resetting first means repeated expansions rebuild the namespace list instead of adding to
      // it.
      m_root.Reset();

      foreach (var n in GetNamespaces(this))
        m_root.Add(n);
    }

    private void ExpandRoot(EditorLibraryFilter filter)
    {
      m_root.Reset();

      foreach (var ns in GetNamespaces(this))
      {
        // Each namespace is filled with the filter before being kept, so a namespace with no
        // matching types or members never appears at the root.
        ExpandNamespace(ns, filter);

        if (ns.Paths.Count > 0 || ns.Entries.Count > 0)
          m_root.Add(ns);
      }
    }

    private void ExpandNamespace(P path)
    {
      path.Reset();

      foreach (var type in GetTypes(this, path.Uri, path.Title))
        path.Add(type);
    }

    /// <summary>
    /// Produces a flat view: matching types, enum constants and members of every type in the
    /// namespace are added straight to the namespace node, with full set so member text can be told
    /// apart across types. The path is not reset here; callers pass freshly created namespace
    /// nodes.
    /// </summary>
    private void ExpandNamespace(P path, EditorLibraryFilter filter)
    {
      foreach(var type in GetTypes(this, path.Title))
      {
        // The pattern variable captures the type text once so it can be matched against the filter
        // before TryGetP builds the node.
        if(filter.MatchesKind(EditorLibraryKind.Types) && type.GetRepr() is var repr && filter.Matches(repr) && TryGetP(this, path.Uri, type, out var p))
          path.Add(p);

        if (type.IsEnum)
        {
          if(filter.MatchesKind(EditorLibraryKind.Constant))
          {
            // Stays empty when there are no docs or no summary for the type.
            var summary = string.Empty;
            m_docs?.TryGetSummary(type, out summary);

            // One card is shared by every constant of this enum, so each constant links to the
            // enum's own documentation.
            var epc = new EditorLibraryCard(type.GetRepr(), summary, m_urls?.CreateUri(type) ?? Display.UriSet.Empty);

            // Constants are listed in ascending order of value rather than by name.
            foreach (var (name, value) in type.GetExportedEnumValues().OrderBy(k => k.Item2))
            {
              if (filter.Matches(name) && TryGetE(epc, path.Uri, type, name, value, out var ee, true))
                path.Add(ee);
            }
          }
        }
        else
        {
          if(filter.MatchesKind(EditorLibraryKind.Method))
          {
            foreach (var method in type.GetExportedMethods())
              if (filter.Matches(method.GetRepr(true)) && TryGetE(this, path.Uri, type, method, out var me, true))
                path.Add(me);
          }

          if(filter.MatchesKind(EditorLibraryKind.Field))
          {
            foreach (var field in type.GetExportedFields())
              if (filter.Matches(field.GetRepr(true)) && TryGetE(this, path.Uri, type, field, out var fe, true))
                path.Add(fe);
          }

          if(filter.MatchesKind(EditorLibraryKind.Property))
          {
            foreach (var prop in type.GetExportedProps())
              if (filter.Matches(prop.GetRepr(true)) && TryGetE(this, path.Uri, type, prop, out var pe, true))
                path.Add(pe);
          }

          if(filter.MatchesKind(EditorLibraryKind.Event))
          {
            foreach (var evt in type.GetExportedEvents())
              if (filter.Matches(evt.GetRepr(true)) && TryGetE(this, path.Uri, type, evt, out var ev, true))
                path.Add(ev);
          }
        }
      }
    }

    private void ExpandEnum(P path)
    {
      if (path.TryGetType(out var typeDef))
      {
        path.Reset();
        ExpandValues(path, typeDef);
      }
    }

    /// <summary>
    /// Category order here fixes display order: constructors, fields, properties, methods, events;
    /// each category is added only if it has children.
    /// </summary>
    private void ExpandType(P path)
    {
      if (path.TryGetType(out var typeDef))
      {
        path.Reset();

        ExpandCtors(path, typeDef);
        ExpandFields(path, typeDef);
        ExpandProps(path, typeDef);
        ExpandMethods(path, typeDef);
        ExpandEvents(path, typeDef);
      }
    }

    private void ExpandCtors(P path, TypeDefinition typeDef)
    {
      // Category URIs extend the type URI, e.g. a type at N/T/ gets N/T/ctors/.
      var uri = new Uri($"{path.Uri}ctors/", UriKind.Relative);
      var c = new P(typeDef, EditorLibraryKind.Constructor, uri, "Constructors");

      foreach (var ctor in GetCtors(this, c, typeDef))
        c.Add(ctor);

      if (c.Entries.Count > 0)
        path.Add(c);
    }

    private void ExpandFields(P path, TypeDefinition typeDef)
    {
      var uri = new Uri($"{path.Uri}fields/", UriKind.Relative);
      var c = new P(typeDef, EditorLibraryKind.Field, uri, "Fields");

      foreach (var field in GetFields(this, uri, typeDef))
        c.Add(field);

      if (c.Entries.Count > 0)
        path.Add(c);
    }

    private void ExpandProps(P path, TypeDefinition typeDef)
    {
      var uri = new Uri($"{path.Uri}props/", UriKind.Relative);
      var c = new P(typeDef, EditorLibraryKind.Property, uri, "Properties");

      foreach (var prop in GetProps(this, uri, typeDef))
        c.Add(prop);

      if (c.Entries.Count > 0)
        path.Add(c);
    }

    private void ExpandMethods(P path, TypeDefinition typeDef)
    {
      var uri = new Uri($"{path.Uri}methods/", UriKind.Relative);
      var p = new P(typeDef, EditorLibraryKind.Method, uri, "Methods");

      // Methods are grouped by name: a name with several overloads becomes a sub-path holding each
      // overload, while a single method becomes a direct entry.
      foreach (var groups in typeDef.GetExportedMethods().GroupBy(m => m.Name))
        if (TryGetP(this, uri, typeDef, groups.ToArray(), groups.Key, out var gp))
          p.Add(gp);
        else if (TryGetE(this, uri, typeDef, groups.First(), out var ge))
          p.Add(ge);

      // Paths are checked as well as entries because overload groups are added as paths, not
      // entries.
      if (p.Paths.Any() || p.Entries.Count > 0)
        path.Add(p);
    }

    private void ExpandEvents(P path, TypeDefinition typeDef)
    {
      var uri = new Uri($"{path.Uri}events/", UriKind.Relative);
      var events = new P(typeDef, EditorLibraryKind.Event, uri, "Events");

      foreach (var evt in GetEvents(this, uri, typeDef))
        events.Add(evt);

      if (events.Entries.Count > 0)
        path.Add(events);
    }

    private void ExpandValues(P path, TypeDefinition typeDef)
    {
      // Constants reuse the enum node's own card and are ordered by value.
      foreach (var value in typeDef.GetExportedEnumValues().OrderBy((k) => k.Item2))
        if (TryGetE(path.Card, path.Uri, typeDef, value.Item1, value.Item2, out var e))
          path.Add(e);
    }

    #endregion

    #region Getting

    /// <summary>
    /// A namespace is listed once, and only if at least one of its exported types is not marked
    /// excluded in the docs; names are sorted before nodes are yielded.
    /// </summary>
    protected static IEnumerable<P> GetNamespaces(AssemblyEditorLibrary library)
    {
      List<string> namespaces = new List<string>();

      foreach (var type in library.m_module.GetExportedTypes())
        if (type.TryGetNamespace(out string tn) && !namespaces.Contains(tn) && !(library.m_docs != null && library.m_docs.TryCheckExcluded(type, out bool excluded) && excluded))
          namespaces.Add(tn);

      namespaces.Sort();

      foreach (var n in namespaces)
      {
        // Namespace URIs end in a slash so type URIs can be appended directly, e.g. N/ then N/T/.
        var uri = new Uri($"{n}/", UriKind.Relative);
        var npc = new EditorLibraryCard(n, library.m_urls?.CreateUri(n) ?? Display.UriSet.Empty);

        yield return new P(EditorLibraryKind.Namespace, uri, n, npc, EditorLibraryAttribute.Empty);
      }
    }

    protected static IEnumerable<P> GetTypes(AssemblyEditorLibrary library, Uri uri, string name)
    {
      foreach (var type in GetTypes(library, name))
        if (TryGetP(library, uri, type, out var p))
          yield return p;
    }

    /// <summary>
    /// Types are returned in name order with doc-excluded types removed; which types count as under
    /// the namespace is decided by GetExportedTypesUnder.
    /// </summary>
    protected static IEnumerable<TypeDefinition> GetTypes(AssemblyEditorLibrary library, string name)
    {
      foreach (var type in library.m_module.GetExportedTypesUnder(name).OrderBy(t => t.Name))
        if (!(library.m_docs != null && library.m_docs.TryCheckExcluded(type, out bool excluded) && excluded))
          yield return type;
    }

    protected static IEnumerable<E> GetCtors(AssemblyEditorLibrary library, P path, TypeDefinition typeDef)
    {
      foreach (var ctor in typeDef.GetExportedCtors())
      {
        var repr = ctor.GetCtorRepr();
        // Path.Uri may be null, which yields just the constructor text as the URI.
        var uri = new Uri(path.Uri?.ToString() + repr, UriKind.Relative);
        var pc = new EditorLibraryCard(repr, library.m_urls?.CreateUri(typeDef, ctor) ?? Display.UriSet.Empty);

        yield return new E(EditorLibraryKind.Constructor, uri, repr, pc, EditorLibraryAttribute.Empty);
      }
    }

    protected static IEnumerable<E> GetFields(AssemblyEditorLibrary library, Uri uri, TypeDefinition typeDef)
    {
      foreach (var field in typeDef.GetExportedFields())
        if (TryGetE(library, uri, typeDef, field, out var e))
          yield return e;
    }

    protected static IEnumerable<E> GetProps(AssemblyEditorLibrary library, Uri uri, TypeDefinition typeDef)
    {
      foreach (var prop in typeDef.GetExportedProps())
        if (TryGetE(library, uri, typeDef, prop, out var e))
          yield return e;
    }

    protected static IEnumerable<E> GetEvents(AssemblyEditorLibrary library, Uri uri, TypeDefinition typeDef)
    {
      foreach (var e in typeDef.GetExportedEvents())
        if (TryGetE(library, uri, typeDef, e, out var evnt))
          yield return evnt;
    }

    #endregion

    #region Try-getting

    /// <summary>
    /// Builds a type node and returns true in every case. Enums become Enum nodes; everything else
    /// is Class when IsClass is set, otherwise Struct.
    /// </summary>
    private static bool TryGetP(AssemblyEditorLibrary library, Uri uri, TypeDefinition typeDef, out P type)
    {
      var repr = typeDef.GetRepr();
      var desc = string.Empty;
      // Leaves desc empty when docs are missing or have no summary for the type.
      library.m_docs?.TryGetSummary(typeDef, out desc);

      var u = new Uri($"{uri}{repr}/", UriKind.Relative);
      var epc = new EditorLibraryCard(repr, desc, library.m_urls?.CreateUri(typeDef) ?? Display.UriSet.Empty);

      if (typeDef.IsEnum)
        type = new P(typeDef, EditorLibraryKind.Enum, u, epc, EditorLibraryAttribute.Empty);
      else
      {
        var k = typeDef.IsClass ? EditorLibraryKind.Class : EditorLibraryKind.Struct;
        var attr = EditorLibraryAttribute.Empty;

        // HasFlag with the combined mask requires both Sealed and Abstract, which is how IL
        // encodes a C# static class; a class that is merely sealed or merely abstract is not
        // marked Static.
        if (typeDef.Attributes.HasFlag(Mono.Cecil.TypeAttributes.Sealed | Mono.Cecil.TypeAttributes.Abstract))
          attr |= EditorLibraryAttribute.Static;

        type = new P(typeDef, k, u, repr, epc, attr);
      }

      return true;
    }

    /// <summary>
    /// Returns false for a single method, so the caller adds it as a plain entry; with two or more
    /// it builds a node titled key(...) holding one entry per overload that passes the exclusion
    /// list.
    /// </summary>
    private static bool TryGetP(AssemblyEditorLibrary library, Uri uri, TypeDefinition typeDef, MethodDefinition[] methodDefs, string key, out P path, bool full = false)
    {
      path = null;

      if (methodDefs.Length > 1)
      {
        // The group key is turned into display text before it is used in both the URI and the
        // title.
        key = key.GetRepr(typeDef, full);

        var overloadUri = new Uri($"{uri}{key}(...)/", UriKind.Relative);
        var overloads = new P(typeDef, EditorLibraryKind.Method, overloadUri, $"{key}(...)");

        foreach (var method in methodDefs)
          if (TryGetE(library, uri, typeDef, method, out var child))
            overloads.Add(child);

        path = overloads;

        return true;
      }

      return false;
    }

    private static bool TryGetE(AssemblyEditorLibrary library, Uri uri, TypeDefinition typeDef, FieldDefinition fieldDef, out E entry, bool full = false)
    {
      entry = null;

      // Excluded names yield no entry, and callers skip the false result.
      if (s_exclude.Contains(fieldDef.Name))
        return false;

      var repr = fieldDef.GetRepr(full);
      var copy = new Uri(uri + repr, UriKind.Relative);
      var card = new EditorLibraryCard(repr, library.m_urls?.CreateUri(typeDef, fieldDef) ?? Display.UriSet.Empty);
      var attr = fieldDef.IsStatic ? EditorLibraryAttribute.Static : EditorLibraryAttribute.Empty;

      entry = new E(EditorLibraryKind.Field, copy, repr, card, attr);
      return true;
    }

    private static bool TryGetE(AssemblyEditorLibrary library, Uri uri, TypeDefinition typeDef, PropertyDefinition propDef, out E entry, bool full = false)
    {
      entry = null;

      if (s_exclude.Contains(propDef.Name))
        return false;

      var repr = propDef.GetRepr(full);
      var copy = new Uri(uri + repr, UriKind.Relative);
      var card = new EditorLibraryCard(repr, library.m_urls?.CreateUri(typeDef, propDef) ?? Display.UriSet.Empty);
      var attr = EditorLibraryAttribute.Empty;

      // Attributes come from the accessors: a missing getter marks WriteOnly, a missing setter
      // marks ReadOnly, and either accessor being static marks Static, e.g. a static get-only
      // property gets Static and ReadOnly.
      if (propDef.GetMethod is var g && g != null) attr |= g.IsStatic ? EditorLibraryAttribute.Static : EditorLibraryAttribute.Empty;
      else attr |= EditorLibraryAttribute.WriteOnly;
      if (propDef.SetMethod is var s && s != null) attr |= s.IsStatic ? EditorLibraryAttribute.Static : EditorLibraryAttribute.Empty;
      else attr |= EditorLibraryAttribute.ReadOnly;

      entry = new E(EditorLibraryKind.Property, copy, repr, card, attr);
      return true;
    }

    private static bool TryGetE(AssemblyEditorLibrary library, Uri uri, TypeDefinition typeDef, MethodDefinition methodDef, out E entry, bool full = false)
    {
      entry = null;

      if (s_exclude.Contains(methodDef.Name))
        return false;

      var repr = methodDef.GetRepr(full);
      // The URI joins the parent URI and the method text with a slash.
      var copy = new Uri($"{uri}/{repr}", UriKind.Relative);
      var card = new EditorLibraryCard(repr, library.m_urls?.CreateUri(typeDef, methodDef) ?? Display.UriSet.Empty);
      var attr = methodDef.IsStatic ? EditorLibraryAttribute.Static : EditorLibraryAttribute.Empty;

      entry = new E(EditorLibraryKind.Method, copy, repr, card, attr);
      return true;
    }

    private static bool TryGetE(AssemblyEditorLibrary library, Uri uri, TypeDefinition typeDef, Mono.Cecil.EventDefinition eventDef, out E entry, bool full = false)
    {
      entry = null;

      if (s_exclude.Contains(eventDef.Name))
        return false;

      var repr = eventDef.GetRepr(full);
      var copy = new Uri(uri + repr, UriKind.Relative);
      var card = new EditorLibraryCard(repr, library.m_urls?.CreateUri(typeDef, eventDef) ?? Display.UriSet.Empty);
      // Static is decided from the add accessor alone; an event without one is treated as an
      // instance event.
      var attr = (eventDef.AddMethod is var m && m != null && m.IsStatic) ? EditorLibraryAttribute.Static : EditorLibraryAttribute.Empty;

      entry = new E(EditorLibraryKind.Event, copy, repr, card, attr);
      return true;
    }

    /// <summary>
    /// Builds a constant entry whose text is formed from name = value before GetRepr and whose card
    /// is supplied by the caller; it always succeeds.
    /// </summary>
    private static bool TryGetE(EditorLibraryCard card, Uri uri, TypeDefinition typeDef, string name, object value, out E entry, bool full = false)
    {
      var repr = $"{name} = {value}".GetRepr(typeDef, full);
      var copy = new Uri(uri + repr, UriKind.Relative);

      entry = new E(EditorLibraryKind.Constant, copy, repr, card, EditorLibraryAttribute.Empty);
      return true;
    }

    #endregion
  }
}
