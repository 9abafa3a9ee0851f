/*
 * Provides a base tree panel that shows one storage library as path and script nodes, and leaves
 * filling the nodes to subclasses through the two RefreshAsync overloads. Expanding or collapsing
 * a path node asks a fast library to load or drop that path on a worker thread. Change listening
 * is paused during that work, so the library's own Changed event does not start a full refresh.
 * Library Changed events are merged through m_updating and replayed on the UI thread as one full
 * refresh. Nested classes supply the tree items, an owner-drawn cell, and a map for saving and
 * restoring which nodes are expanded.
 */
using RhinoCodeEditor.Controls;
using RhinoCodeEditor.Themes;

namespace RhinoCodeEditor.Editor.Panels.Browsers;

using System.Runtime.CompilerServices;
using Eto.Drawing;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Storage;

abstract class BaseBrowserLibraryTray<TTargetLibrary, TPath, TCode> : BaseBrowserTreeTray
  where TTargetLibrary : class, ILibrary where TPath : ILibraryPath where TCode : ICode
{
  /// <summary>
  /// Set while a change-triggered refresh is queued or running, and OnLibraryChanged ignores
  /// further change events until it clears.
  /// </summary>
  protected bool m_updating;

  /// <summary>
  /// Becomes true only after the first refresh on show succeeds, so a failed first load is tried
  /// again the next time the panel is shown.
  /// </summary>
  protected bool m_hasBeenShown;

  protected object m_libLock = new object();

  protected bool ShowExpanded { get; set; } = true;

  protected TTargetLibrary m_library;

  protected LibraryRootItem m_rootItem;

  public TTargetLibrary Library
  {
    get { return m_library; }
    protected set { SetLibrary(value); }
  }

  /// <summary>
  /// The library is read-only unless it is a mutable storage-site library whose IsReadOnly is
  /// false, and a null library counts as read-only.
  /// </summary>
  public bool IsReadOnly => m_library is not IStorageSiteMutableLibrary { IsReadOnly: false };

  public bool HasLibrary => Library is not null;

  public bool HasSelectedPath => SelectedPath is not null;

  public bool HasSelectedCode => SelectedCode is not null;

  /// <summary>
  /// When a script node is selected, the path of its parent path node is returned, and any other
  /// selection gives the default value.
  /// </summary>
  public TPath SelectedPath =>
    m_treeControl.SelectedItem is LibraryPathItem poi
      ? poi.Path
      : m_treeControl.SelectedItem is LibraryScriptItem { Parent: LibraryPathItem p }
        ? p.Path
        : default;

  /// <summary>
  /// Matches only when the script node's Code is a TCode, otherwise the default value is returned.
  /// </summary>
  public TCode SelectedCode => m_treeControl.SelectedItem is LibraryScriptItem { Code: TCode code }
    ? code
    : default;

  public override bool HasContent => m_library is not null && base.HasContent;

  protected BaseBrowserLibraryTray(string header) : base(header)
  {
    m_treeControl.Expanded += OnItemExpanded;
    m_treeControl.Collapsed += OnItemCollapsed;
    m_treeControl.MouseUp += OnMouseUp;
  }

  public override void UpdateStyle(RCE rce)
  {
    base.UpdateStyle(rce);
    // With no library set there is no tree to rebuild, so only the base restyle runs.
    if (m_library is null)
      return;

    RefreshAsync();
  }

  protected async void OnItemExpanded(object sender, Eto.Forms.TreeGridViewItemEventArgs e)
  {
    await ExpandItemAsync(e.Item);
  }

  protected async void OnItemCollapsed(object sender, Eto.Forms.TreeGridViewItemEventArgs e)
  {
    await ReduceItemAsync(e.Item);
  }

  protected virtual void OnItemContextMenu(BrowserTreeItem item)
  {

  }

  /// <summary>
  /// Expand, reduce and change handling call End before touching the library and Begin afterwards,
  /// so overrides should keep these two as a pair.
  /// </summary>
  protected virtual void OnBeginListenForChanges(TTargetLibrary library)
  {
    if (library is null)
      return;

    library.Changed += OnLibraryChanged;
  }

  protected virtual void OnEndListenForChanges(TTargetLibrary library)
  {
    if (library is null)
      return;

    library.Changed -= OnLibraryChanged;
  }

  /// <summary>
  /// 
  /// </summary>
  /// <param name="states"></param>
  /// <param name="item"></param>
  /// <exception cref="ArgumentNullException"></exception>
  protected async void SetExpandStatesAsync(ExpandStates states, IExpandable item)
  {
    // A null states map means there is nothing to restore. Otherwise the method walks every
    // expandable descendant and expands each one recorded as true.
    if (states is null)
    {
      return;
    }

    if (item is null)
    {
      throw new ArgumentNullException(nameof(item));
    }

    // ToArray takes a snapshot of the child list before any await runs.
    foreach (var child in item.Expandables.ToArray())
    {
      if (states.TryGetValue(child, out var expand) && expand)
      {
        await ExpandItemAsync(child);
      }

      // The recursion comes after the awaited expand, so a child's own children exist before their
      // states are applied.
      SetExpandStatesAsync(states, child);
    }
  }

  /// <summary>
  /// Expands the given child item.
  /// </summary>
  /// <param name="treeitem"></param>
  /// <returns>True if success; otherwise false.</returns>
  protected virtual async Task<bool> ExpandItemAsync(Eto.Forms.ITreeGridItem treeitem)
  {
    var res = true;
    switch (treeitem)
    {
      // On a fast library the path is loaded only if it is not already expanded. The panel is
      // disabled during the worker-thread load so the user cannot act on a half-loaded tree.
      case LibraryPathItem poi:
        // because we are expanding.
        if (m_library is IFastLibrary fastLib)
        {
          if (!fastLib.IsExpanded(poi.Path))
          {
            Enabled = false;
            await Task.Run(() =>
            {
              // Listening is paused during Expand so the library's Changed event does not start
              // OnLibraryChanged's full refresh in the middle of this one.
              OnEndListenForChanges(m_library);

              try
              {
                fastLib.Expand(poi.Path);
              }
              catch (Exception e)
              {
                RhinoCode.Logger.Error(
                  $"Error expanding path {poi.Path} of library {fastLib} | {e}");
                // The lambda captures res, so a failure on the worker thread is visible after the
                // await.
                res = false;
              }

              OnBeginListenForChanges(m_library);
            });
            Enabled = true;
          }
        }

        // If Expand throws, res is false and the node is left as it is. If RefreshAsync(poi)
        // fails, the node is reset to a single "Error Expanding" message.
        if (res)
        {
          res = await RefreshAsync(poi);
          if (res)
          {
            poi.Expanded = true;
            // ReloadItem makes the tree control show the node with its new children and expanded
            // state.
            m_treeControl.ReloadItem(poi);
          }
          else
          {
            poi.Reset(Rhino.UI.Localization.LocalizeString("Error Expanding", 523));
          }
        }

        break;
      // Non-path URI nodes only record their state, because there is no library work for them.
      case LibraryUriItem uri:
        uri.Expanded = true;
        break;
    }

    return res;
  }

  /// <summary>
  /// Reduces the given child item.
  /// </summary>
  /// <param name="treeitem"></param>
  /// <returns>True if successful; otherwise false.</returns>
  protected virtual async Task<bool> ReduceItemAsync(Eto.Forms.ITreeGridItem treeitem)
  {
    var res = true;
    switch (treeitem)
    {
      case LibraryPathItem poi:
        // The children are replaced with the placeholder message first, so reopening the node
        // fills it again through RefreshAsync.
        poi.Reset();

        // because we are reducing.
        if (m_library is IFastLibrary fastLib)
        {
          if (fastLib.IsExpanded(poi.Path))
          {
            Enabled = false;
            await Task.Run(() =>
            {
              OnEndListenForChanges(m_library);
              try
              {
                fastLib.Reduce(poi.Path);
              }
              catch (Exception e)
              {
                RhinoCode.Logger.Error(
                  $"Error reducing path {poi.Path} of library {fastLib} | {e}");
                res = false;
              }

              OnBeginListenForChanges(m_library);
            });
            Enabled = true;
          }
        }

        // Unlike expanding, the node is marked collapsed even if Reduce failed, and res only
        // reports the failure.
        poi.Expanded = false;
        m_treeControl.ReloadItem(poi);
        break;
      case LibraryUriItem uri:
        uri.Expanded = false;
        break;
    }

    return res;
  }

  protected override void ClearContents()
  {
    ClearTree();
  }

  protected virtual void OnLibrarySet()
  {

  }

  protected virtual void OnLibraryChanged(ILibrary library)
  {
    // Several Changed events that arrive before the queued refresh runs are merged into that one
    // refresh.
    if (m_updating)
    {
      return;
    }

    lock (m_libLock)
    {
      m_updating = true;
    }

    // AsyncInvoke queues the refresh on the UI thread. Listening is paused around it, and
    // m_updating clears only after the selection has been announced again.
    Eto.Forms.Application.Instance.AsyncInvoke(async () =>
    {
      OnEndListenForChanges(m_library);
      await RefreshAsync();
      OnBeginListenForChanges(m_library);
      OnSelectionChanged();
      lock (m_libLock)
      {
        m_updating = false;
      }
    });
  }

  private async void SetLibrary(TTargetLibrary library)
  {
    // Assigning the same reference does nothing.
    if (m_library == library)
    {
      return;
    }

    if (m_library is not null)
    {
      OnEndListenForChanges(m_library);
    }

    m_library = library;
    if (m_library is not null)
    {
      var refresh = true;
      // First throws if the library has no paths.
      var p = m_library.Paths.First();
      // A fast library has its first path expanded synchronously before the first refresh. If that
      // throws, the refresh is skipped but listening still begins.
      if (m_library is IFastLibrary fastLib
        && !fastLib.IsExpanded(p))
      {
        try
        {
          fastLib.Expand(p);
        }
        catch (Exception e)
        {
          RhinoCode.Logger.Error($"Error expanding path {p} of library {fastLib} | {e}");
          refresh = false;
        }
      }

      if (refresh)
      {
        await RefreshAsync();
      }

      OnBeginListenForChanges(m_library);
    }

    // Also runs when the library is set to null.
    OnLibrarySet();
  }

  private void OnMouseUp(object sender, Eto.Forms.MouseEventArgs e)
  {
    base.OnMouseUp(e);
    // A right-click selects the node under the pointer before the context-menu hook runs, so
    // SelectedPath and SelectedCode refer to that node.
    if (e.Buttons.HasFlag(Eto.Forms.MouseButtons.Alternate))
    {
      var cell = m_treeControl.GetCellAt(e.Location);
      if (cell?.Item is BrowserTreeItem item)
      {
        m_treeControl.SelectedItem = item;
        OnItemContextMenu(item);
      }
    }
  }

  protected override async void OnShown(EventArgs e)
  {
    base.OnShown(e);
    if (m_hasBeenShown)
    {
      return;
    }

    // Progress is shown in the header while the first load runs.
    m_header.ShowProgress(ControlTrayMessageKind.Warning);
    m_hasBeenShown = await RefreshAsync();
    m_header.ClearProgress();
  }

  protected abstract Task<bool> RefreshAsync();

  protected abstract Task<bool> RefreshAsync(LibraryPathItem item);

  protected override void Dispose(bool disposing)
  {
    if (disposing)
    {
      if (m_library is not null)
      {
        m_library.Changed -= OnLibraryChanged;
        m_library.Events = false;
        m_library = default;
      }

      m_treeControl.Expanded -= OnItemExpanded;
      m_treeControl.Collapsed -= OnItemCollapsed;
      m_treeControl.MouseUp -= OnMouseUp;
    }

    base.Dispose(disposing);
  }

  /// <summary>
  /// Owner-drawn cell content that draws the item's image (Values[0]) and then its label
  /// (Values[1]) from left to right, each centred vertically. It repaints whenever Item or
  /// IsSelected changes.
  /// </summary>
  protected class LibraryItemDrawable<TItem> : Eto.Forms.Drawable, System.ComponentModel.INotifyPropertyChanged
    where TItem : BrowserTreeItem
  {
    private TItem _item;

    public TItem Item
    {
      get => _item;
      set
      {
        if (!ReferenceEquals(_item, value))
        {
          _item = value;
          OnPropertyChanged();
        }
      }
    }

    private bool _selected = false;

    public bool IsSelected
    {
      get => _selected;
      set
      {
        if (_selected != value)
        {
          _selected = value;
          OnPropertyChanged();
        }
      }
    }

    public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

    private readonly Color _textColor = Colors.Black;

    public LibraryItemDrawable()
    {
      var theme = ThemeRegistry.ActiveTheme;
      // The text colour is read from the active theme once, at construction.
      _textColor = theme.ActiveTextColor;
    }

    protected override void OnPaint(Eto.Forms.PaintEventArgs e)
    {
      base.OnPaint(e);
      var graphics = e.Graphics;
      var size = Size;

      if (Item is BrowserTreeItem bti)
      {
        var nextLoc = Theme.LayoutSpacing;
        // Image

        if (bti.Values[0] is Image image)
        {
          // For example, a 16-pixel image in a 24-pixel row is drawn at y = 4, and the label
          // starts one layout spacing past the image's right edge.
          var vertImageCenter = (size.Height - image.Height) / 2.0f;
          graphics.DrawImage(image, nextLoc, vertImageCenter);
          nextLoc += image.Width + Theme.LayoutSpacing;
        }

        // Label
        if (bti.Values[1] is string text)
        {
          var font = SystemFonts.Default();
          var stringSize = graphics.MeasureString(font, text);
          var vertTextCenter = (size.Height - stringSize.Height) / 2.0f;
          graphics.DrawText(font, _textColor, nextLoc, vertTextCenter, text);
        }
      }
    }

    private void OnPropertyChanged([CallerMemberName] string memberName = null)
    {
      Invalidate();
      PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(memberName));
    }
  }

  /// <summary>
  /// Each cell gets a new TDrawable whose Item follows the row's data context and whose IsSelected
  /// follows the cell's selection.
  /// </summary>
  protected class LibraryItemCell<TItem, TDrawable> : BaseCustomCell
    where TItem : BrowserTreeItem where TDrawable : LibraryItemDrawable<TItem>, new()
  {
    protected override Eto.Forms.Control OnCreateCell(Eto.Forms.CellEventArgs args)
    {
      base.OnCreateCell(args);
      var drawable = new TDrawable();
      drawable.BindDataContext(c => c.Item, m => m);
      drawable.Bind(c => c.IsSelected, args, a => a.IsSelected);
      return drawable;
    }
  }

  /// <summary>
  /// Keyed by the node URI's hash and by IExpandable.Equals, so a rebuilt node with the same URI
  /// finds the state saved for the old one.
  /// </summary>
  protected class ExpandStates : Dictionary<IExpandable, bool>
  {
    private class IExpandableComparer : IEqualityComparer<IExpandable>
    {
      public bool Equals(IExpandable x, IExpandable y)
      {
        // A null key never matches.
        return x != null && x.Equals(y);
      }

      public int GetHashCode(IExpandable obj)
      {
        return obj.Uri.GetHashCode();
      }
    }

    public ExpandStates() : base(new IExpandableComparer())
    {
    }
  }

  protected class LibraryUriItem : BrowserTreeItem, IExpandable
  {
    /// <summary>
    /// True while a placeholder message child is present.
    /// </summary>
    public bool IsEmpty => Children.OfType<MessageItem>().Any();

    public IEnumerable<IExpandable> Expandables => Children.OfType<IExpandable>();

    public LibraryUriItem(Uri uri, bool expanded)
    {
      Uri = uri;
      Title = Uri.GetEndpointTitle();
      Expanded = expanded;
      // A collapsed node starts with a single placeholder child holding the "Expanding" message.
      if (!expanded)
      {
        Reset();
      }
    }

    public ExpandStates GetExpandStates()
    {
      var states = new ExpandStates();
      GetStates(states, this);
      return states;
    }

    public override void Reset()
    {
      Reset(Rhino.UI.Localization.LocalizeString("Expanding", 522));
    }

    public void Reset(string message)
    {
      base.Reset();
      Children.Add(new MessageItem(message));
    }

    protected virtual void GetStates(ExpandStates states, IExpandable item)
    {
      foreach (var child in item.Expandables)
      {
        // The ContainsKey check stops a node that can be reached twice by URI from being visited
        // again.
        if (!states.ContainsKey(child))
        {
          states.Add(child, child.Expanded);
          GetStates(states, child);
        }
      }
    }

    public virtual bool Equals(IExpandable other)
    {
      return other != null && Uri.Equals(other.Uri);
    }

    private class MessageItem : BrowserTreeItem
    {
      public MessageItem(string error)
      {
        // All message items share the empty URI and carry no image, only text.
        Uri = StorageExtensions.EmptyUri;
        Values = [null, error];
      }
    }
  }

  protected class LibraryPathItem<TLibraryPath> : LibraryUriItem where TLibraryPath : ILibraryPath
  {
    public TLibraryPath Path { get; protected set; }

    public LibraryPathItem(TLibraryPath path, bool expanded) : base(path.Uri, expanded)
    {
      Path = path;
    }
  }

  /// <summary>
  /// Closes the generic path item over TPath, so pattern matches in the tray need no type argument.
  /// </summary>
  protected class LibraryPathItem : LibraryPathItem<TPath>
  {
    public LibraryPathItem(TPath path, bool expanded) : base(path, expanded)
    {
    }
  }

  protected class LibraryRootItem : LibraryPathItem
  {
    /// <summary>
    /// The root uses the library's first path of type TPath and is created already expanded, and
    /// First throws if there is none.
    /// </summary>
    public LibraryRootItem(TTargetLibrary library) : base(library.Paths.OfType<TPath>().First(), true)
    {
    }
  }

  protected class LibraryScriptItem : BrowserTreeItem
  {
    public ICode Code { get; }

    public LibraryScriptItem(ICode code)
    {
      Uri = code.Uri;
      // The icon lookup falls back from the script's URI to its language spec and then to a
      // generic file icon. If all three fail, Image stays unset.
      if (ThemeRegistry.ActiveTheme.TryGetIcon(Uri, out var icon, IconStyle.Default, IconSize.Compact))
      {
        Image = icon;
      }
      else if (ThemeRegistry.ActiveTheme.TryGetIcon(code.LanguageSpec, out icon, IconStyle.Default, IconSize.Compact))
      {
        Image = icon;
      }
      else if (ThemeRegistry.ActiveTheme.TryGetIcon("files.any", out icon, IconStyle.Default, IconSize.Compact))
      {
        Image = icon;
      }

      Title = code.Title;
      Code = code;
    }
  }

  protected interface IExpandable : Eto.Forms.ITreeGridItem, IEquatable<IExpandable>
  {
    Uri Uri { get; }

    IEnumerable<IExpandable> Expandables { get; }
  }
}
