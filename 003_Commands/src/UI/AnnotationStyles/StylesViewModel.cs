/*
 * Keeps a list of view models that mirror the dimension styles of one Rhino document (found by
 * runtime serial number, skipping child, deleted and reference styles), and drives creating,
 * matching, importing, editing, deleting and purging them, plus command-line prompts for the
 * current style and annotation scaling. When UpdateOnSelectionChange is true (on macOS), edits go
 * straight into the document's style table. Otherwise deletions are queued and changes are held
 * until OnApply writes them back. Style table events update the list while the panel is active;
 * while it is inactive they only set the dirty flag, so OnActivate rebuilds the list through
 * Initialize. SelectedItems, Current and the Enable properties raise change notices so bound
 * controls follow them.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.FileIO;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Internal;
using Rhino.UI.ViewModels;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using Rhino.Geometry;
using Eto.Serialization.Xaml;
using Rhino.DocObjects.Tables;
using Rhino.UI.Controls;

namespace Commands.UI.AnnotationStyles
{
  /// <summary>
  /// Tied to one document only by its serial number; Document looks that document up again on every
  /// use, so most members check it for null before touching the style table.
  /// </summary>
  internal class StylesViewModel : BaseViewModel
  {
    #region Nested

    /// <summary>
    /// Raised by CallUpdateStyle after a style was written back to the document table, carrying the
    /// owning list and that style.
    /// </summary>
    public class StyleModifiedEventArgs : EventArgs
    {
      public StyleModifiedEventArgs(StylesViewModel styles, StyleViewModel style)
      {
        Styles = styles;
        Style = style;
      }

      public StylesViewModel Styles { get; }
      public StyleViewModel Style   { get; }
    }

    /// <summary>
    /// PreviousSelection holds a copy of the selection taken before SelectedObjects replaced it, so
    /// later edits to SelectedItems do not change it.
    /// </summary>
    public class SelectionChangedArgs : EventArgs
    {
      public SelectionChangedArgs(StylesViewModel styles, List<StyleViewModel> previous)
      {
        Styles = styles;
        PreviousSelection = previous;
      }

      private StylesViewModel Styles            { get; }
      public  List<StyleViewModel>               PreviousSelection { get; }
    }

    #endregion

    /// <summary>
    /// Styles removed from the list while changes are deferred; OnApply deletes them from the
    /// document and clears the list, both under m_lock_delete_styles_list.
    /// </summary>
    readonly List<StyleViewModel>               m_delete_styles    = new List<StyleViewModel>();
    /// <summary>
    /// Cache behind InstanceDefinitionCollection, filled on first use and handed to every style as
    /// its arrow block list.
    /// </summary>
    Collection<InsertInstanceOptions>           m_instance_definitions;
    /// <summary>
    /// Set when table events arrive while inactive and after deletes or a purge; OnActivate(true)
    /// rebuilds only while it is set, and Initialize clears it.
    /// </summary>
    bool                                        m_dirty            = true;
    bool                                        m_active;
    readonly uint                               m_doc_sn;
    /// <summary>
    /// Backing field for Current; Initialize assigns it directly, which skips the setter's events
    /// and its write to the document.
    /// </summary>
    StyleViewModel                              m_current;
    object                                      m_lock_delete_styles_list = new object();


    public ObservableCollection<StyleViewModel> SelectedItems { get; } = new ObservableCollection<StyleViewModel>();
    /// <summary>
    /// Builds the list at once; if no document has this serial number, Initialize leaves it empty.
    /// </summary>
    public StylesViewModel(uint docSerialNumber)
    {
      m_doc_sn = docSerialNumber;
      Initialize();
    }
    /// <summary>
    /// Prompts on the command line for an annotation style and makes the
    /// chosen one the current annotation style.
    /// </summary>
    public Result GetStyle(RhinoDoc doc, RunMode mode)
    {
      // Calls for any other document fail without prompting.
      if( doc.RuntimeSerialNumber != m_doc_sn )
        return Result.Failure;

      GetOption go = new GetOption();
      go.AcceptNothing(true);
      // Each style becomes a command option, and the dictionary maps the index AddOption returns
      // to its view model so the picked option can be resolved later.
      Dictionary<int, StyleViewModel> dict = AnnotationStyles.ToDictionary(s => go.AddOption(RhinoGet.StringToCommandOptionName(s.Name)));

      // The option list shows the same names with the document's current style preselected; the
      // index stays -1 when that style is not in the list, for example a reference style that
      // Initialize skipped.
      var list = new List<LocalizeStringPair>();
      int i = 0;
      Guid currentId = doc.DimStyles.Current.Id;
      int currentListItemIndex = -1;
      foreach (var dim in AnnotationStyles)
      {
        list.Add(new LocalizeStringPair(dim.Name, dim.Name));
        if (currentId == dim.DimensionStyleGet.Id)
        {
          currentListItemIndex = i;
        }

        i++;
      }

      go.AddOptionList(new LocalizeStringPair("CurrentStyle", Localization.LocalizeString("CurrentStyle", 1761)), list, currentListItemIndex);

      go.SetCommandPromptDefault(doc.DimStyles.Current?.Name ?? "");
      go.SetCommandPrompt(Localization.LocalizeString("Current style ", 1261));

      Result rc = Result.Success;
      go.Get();

      // Great, user chose a DimensionStyle
      StyleViewModel dimStyle = null;
      // Enter (Nothing) leaves the current style unchanged; a picked option whose index is not a
      // key of dict, such as the CurrentStyle list, leaves dimStyle null, so nothing is changed.
      switch( go.Result() )
      {
        case GetResult.Nothing:
          return Result.Success;
        case GetResult.Option:
          if( null != go.Option() )
            dict.TryGetValue( go.Option().Index, out dimStyle );
          break;
      }
      // CommandResult turns a cancel or other non-option result into a non-success value, which is
      // returned as is.
      rc = go.CommandResult();
      if( rc != Result.Success )
        return rc;

      // The style is looked up again by id, so one no longer in the table reports Failure instead
      // of throwing.
      if( null != dimStyle && !dimStyle.IsCurrentStyle )
      {
        DimensionStyle ds = doc.DimStyles.FindId( dimStyle.Id );
        if( null == ds || !doc.DimStyles.SetCurrent(ds.Index, false) )
          rc = Result.Failure;
      }

      return rc;
    }

    /// <summary>
    /// Loops until Enter, building a new GetOption on each pass so the CurrentStyle option shows
    /// the name chosen on the previous pass; any result other than an option or Enter returns
    /// Cancel.
    /// </summary>
    public override Result RunScript(RhinoDoc doc, RunMode mode)
    {
      if( doc.RuntimeSerialNumber != m_doc_sn )
        return Result.Failure;

      string currentStyle = doc.DimStyles.Current.Name;
      bool modelScaling = doc.ModelSpaceAnnotationScalingEnabled;
      bool layoutScaling = doc.LayoutSpaceAnnotationScalingEnabled;

      var disabled = Localization.LocalizeCommandOptionValue("Disabled", 2458);
      var enabled = Localization.LocalizeCommandOptionValue("Enabled", 2459);

      OptionToggle optModelScaling = new OptionToggle(modelScaling, disabled, enabled);
      OptionToggle optLayoutScaling = new OptionToggle(layoutScaling, disabled, enabled);

      while (true)
      {
        GetOption go = new GetOption();
        go.AcceptNothing(true);
        go.SetCommandPrompt(Localization.LocalizeString("Annotation options", 1766));
        int currentStyleOptionIndex = go.AddOption(Localization.LocalizeCommandOptionName("CurrentStyle", 2448), currentStyle);
        int modelScalingIndex = go.AddOptionToggle(Localization.LocalizeCommandOptionName("ModelSpaceScaling", 2449), ref optModelScaling);
        int layoutScalingIndex = go.AddOptionToggle(Localization.LocalizeCommandOptionName("LayoutSpaceScaling", 2457), ref optLayoutScaling);
        go.Get();

        if (go.Result() == GetResult.Nothing)
          break;

        if (go.Result() != GetResult.Option)
        {
          doc.Views.Redraw();
          return Result.Cancel;
        }

        var option = go.Option();
        if (option != null)
        {
          if (option.Index == modelScalingIndex)
          {
            // Toggles write straight into the document; the toggle objects keep their values
            // across passes because they are created once, before the loop.
            doc.ModelSpaceAnnotationScalingEnabled = optModelScaling.CurrentValue;
          }
          else if (option.Index == layoutScalingIndex)
          {
            doc.LayoutSpaceAnnotationScalingEnabled = optLayoutScaling.CurrentValue;
          }
          else if (option.Index == currentStyleOptionIndex)
          {
            // The result of GetStyle is not checked; the displayed name is always read back from
            // the document.
            GetStyle(doc, mode);
            currentStyle = doc.DimStyles.Current.Name;
          }
        }
      }

      doc.Views.Redraw();
      return Result.Success;
    }

    /// <summary>
    /// Asks the dialog for a new style; returns quietly without a document or when the dialog gives
    /// nothing back.
    /// </summary>
    public void CreateNewStyle()
    {
      if (Document == null)
        return;

      var style = NewStyleDialog.GetNewStyle(this, EtoParentWindow, null);
      // return if we didn't get a new style
      if (style == null)
        return;

      // With immediate updates, the style only goes into the document table; the view model is
      // left to the Added case of OnDimensionStyleTableEvent.
      if (UpdateOnSelectionChange)
      {
        Document.DimStyles.Add(style, false);
        return;
      }

      // When deferring, the style exists only as a view model until OnApply writes it to the
      // document.
      var vm = AddAnnotationStyle(style);
      if (vm != null) NewStyleCreated?.Invoke(vm, EventArgs.Empty);

      SetEnableProperties();
    }

    public event EventHandler<EventArgs> NewStyleCreated;

    public void SelectedItemsMatch()
    {
      if (Document == null || SelectedItems.Count < 1)
        return;
      // The dialog's result is copied into every selected style and then disposed by the using
      // block.
      using (var newStyle = NewStyleDialog.GetNewStyle(this, EtoParentWindow, SelectedItems))
      {
        if (newStyle == null)
          return;
        foreach (var s in SelectedItems)
        {
          s.CopyFrom(newStyle);
          ItemMatched?.Invoke(s, EventArgs.Empty);
          if (UpdateOnSelectionChange)
          {
            // With immediate updates, each matched style is written to the document as soon as it
            // is copied.
            s.UpdateStyleTable();
          }
        }
      }
    }

    public event EventHandler<EventArgs> ItemMatched;

    /// <summary>
    /// Reads all styles from a chosen 3dm file, lets the user pick some, then replaces same-named
    /// styles and adds the rest.
    /// </summary>
    public void Import()
    {
      var fileName = RhinoGet.GetFileName(GetFileNameMode.OpenFileName, string.Empty, Localization.LocalizeString("Import Annotation and Text Styles", this, 1113), WindowHandle);
      if (string.IsNullOrWhiteSpace(fileName) || !System.IO.File.Exists(fileName))
        return;

      var fileStyles = File3dm.ReadDimensionStyles(fileName);
      if (fileStyles == null)
      {
        ErrorMessage(Localization.LocalizeString("Unable to read \"" + fileName + "\".", this, 1114));
        return;
      }
      if (fileStyles.Length < 1)
      {
        ErrorMessage(Localization.LocalizeString("No annotation styles found in \"" + fileName + "\".", this, 1115));
        return;
      }

      if (!ImportAnnotationStylesDialog.Show(EtoParentWindow, fileStyles, out var userStyles))
        return;

      // Replacements are keyed by the existing view model; styles with blank or unmatched names go
      // to addNew.
      var replaceOld = new Dictionary<StyleViewModel, DimensionStyle>();
      var addNew = new List<DimensionStyle>();
      var replaceResult = YesNoResult.Cancel;
      foreach (var style in userStyles)
      {
        // Names are compared case-sensitively, so an imported "default" does not replace an
        // existing "Default" and is added as a new style.
        var existing = string.IsNullOrWhiteSpace(style.Name) ? null : AnnotationStyles.FirstOrDefault(item => style.Name.Equals(item.Name, StringComparison.Ordinal));
        if (null == existing)
        {
          addNew.Add(style);
          continue;
        }
        // Once the user picks NoToAll, every later conflict is skipped; YesToAll replaces the rest
        // without asking again.
        if (replaceResult == YesNoResult.NoToAll)
          continue;
        if (replaceResult != YesNoResult.YesToAll)
        {
          replaceResult = YesNoDialog.Show(EtoParentWindow, Localization.LocalizeString("The annotation style \"" + style.Name + "\" already exists.\nDo you want to replace it", this, 1132),
            Localization.LocalizeString("Import annotation styles", this, 1133), true, true);
        }
        switch (replaceResult)
        {
          case YesNoResult.No:
            continue;
          case YesNoResult.NoToAll:
            continue;
          case YesNoResult.Cancel:
            // Cancel leaves the import before anything is applied, because replacements and
            // additions only happen after this loop.
            return;
        }

        replaceOld.Add(existing, style);
      }

      foreach (var item in replaceOld)
      {
        // Replaced styles keep their view model and only take over the imported settings.
        item.Key.DimensionStyleSet?.CopyFrom( item.Value );
      }
      foreach (var item in addNew)
      {
        var curr = AddAnnotationStyle(item);
        if (curr != null) NewStyleCreated?.Invoke(curr, EventArgs.Empty);
      }
      
      SetEnableProperties();
    }

    /// <summary>
    /// Acts only when exactly one style is selected, and never for a reference style.
    /// </summary>
    public void EditSelectedStyle()
    {
      if (SelectedItems.Count != 1)
        return;
      var selected = SelectedItems.First();
      if (selected.DimensionStyleGet?.IsReference ?? false)
        // can't edit reference styles
        return;
      EditPage?.Invoke(selected, EventArgs.Empty);
    }

    public event EventHandler EditPage;

    /// <summary>
    /// With immediate updates, moves the selection to the replacement style, or clears it when
    /// there is none.
    /// </summary>
    void UpdateSelectedOnDelete(StyleViewModel style)
    {
      if (UpdateOnSelectionChange)
      {
        SelectedObjects = style == null ? null : new[] { style };
      }
    }

    /// <summary>
    /// Deletes the selection after confirmation, while always keeping at least one style in the
    /// list.
    /// </summary>
    public void DeleteSelectedItems()
    {
      if (Document == null)
        return;
      if (SelectedItems.Count < 1 || AnnotationStyles.Count < 1)
        return;

      if (AnnotationStyles.Count < 2)
      {
        ErrorMessage(
          Localization.LocalizeString("You can not delete the only annotation style", this, 1100), 
          Localization.LocalizeString("Delete Error", 1101));
        return;
      }
      
      var withDims = new List<StyleViewModel>();
      var noDims = new List<StyleViewModel>();
      var notStyles = new List<StyleViewModel>();
      
      // Sorts the selection into three lists: entries missing from the list or from the document
      // table, styles used by annotation objects, and unused styles.
      foreach (var item in SelectedItems)
      {
        int index = AnnotationStyles.IndexOf(item);
        var dimStyle = Document.DimStyles.FindId(item.Id);
        if (index < 0 || dimStyle == null)
        {
          notStyles.Add(item);
        }
        else if (DimensionsHaveThisStyle(dimStyle))
        {
          withDims.Add(item);
          continue;
        }
        else
        {
          noDims.Add(item);
        }
      }

      // find another style we can make current
      StyleViewModel currStyle = SelectedItems.Contains(Current) ? null : Current;
      if (null == currStyle)
      {
        foreach (var item in AnnotationStyles)
        {
          if (SelectedItems.Contains(item))
            continue;
          currStyle = item;
          break;
        }
      }

      // Current's position is saved before anything is removed so FixCurrentIndex can choose a
      // neighbour at that spot.
      int currentIndex = null == Current ? -1 : AnnotationStyles.IndexOf(Current);

      var updated = new List<StyleViewModel>();
      // delete nonexistent styles
      if (notStyles.Count > 0)
      {
        UpdateSelectedOnDelete(currStyle);
      }
      // Entries with no document style are removed without asking the user.
      foreach (var item in notStyles)
      {
        item.IsCurrentStyle = false;
        if (AnnotationStyles.Contains(item))
          AnnotationStyles.Remove(item);
        updated.Add(item);
      }

      // if we have styles to delete, ask the user if they want to delete the ones that
      // are in use
      if (withDims.Count > 0 || noDims.Count > 0)
      {
        // The dialog returns the subset of used and unused styles the user agreed to delete.
        if (ConfirmDeleteDialog.Show(EtoParentWindow, withDims, noDims, out List<StyleViewModel> deleteList))
        {
          // user said yes delete styles
          // if we didn't have anything in the 'notStyles' list and the user chose to delete
          // one of our current styles, change the focused style
          if (notStyles.Count < 1 && deleteList.Count > 0)
          {
            UpdateSelectedOnDelete(currStyle);
          }

          var doc = Document;
          // An undo record is opened only when deleting from the document right away; 0 means no
          // record was opened, and EndUndoRecord is skipped.
          uint undo_sn = UpdateOnSelectionChange ? doc.BeginUndoRecord(Localization.LocalizeString("Annotation style deleted",2004)) : 0;
          bool redraw = false;

          foreach (var item in deleteList)
          {
            if (UpdateOnSelectionChange)
            {
              int index = item?.DimensionStyleGet?.Index ?? -1;
              if (index >= 0)
              {
                // A style the document refuses to delete stays in the list and is not reported as
                // deleted.
                if (!item.DeleteStyleFromDocument())
                  continue; // couldn't delete style (may be in use by props)
                m_dirty = redraw = true;
              }
            }

            item.IsCurrentStyle = false;
            if (AnnotationStyles.Contains(item))
              AnnotationStyles.Remove(item);
            if (!UpdateOnSelectionChange)
            {
              // When deferring, the style is queued so OnApply deletes it from the document.
              lock (m_lock_delete_styles_list)
              {
                m_delete_styles.Add(item);
              }
            }
            updated.Add(item);
          }

          if (undo_sn > 0) doc.EndUndoRecord(undo_sn);
          if (redraw) doc.Views.Redraw();
        }
      }

      if (updated.Count < 1)
        // no styles deleted
        return;

      FixCurrentIndex(currentIndex);

      StylesViewModelDeleted?.Invoke(updated, EventArgs.Empty);

      SetEnableProperties();
    }

    public event EventHandler<EventArgs> StylesViewModelDeleted;

    /// <summary>
    /// Example: Current was at index 3 and two styles were deleted, leaving 3 items, so Current
    /// becomes the last item; had it been at index 1 of a list that still has 3, the item now at
    /// index 1 takes its place.
    /// </summary>
    void FixCurrentIndex(int current)
    {
      if (null != Current && AnnotationStyles.Contains(Current))
        return;

      if (current < 0)
        Current = AnnotationStyles.First();
      else if (current < AnnotationStyles.Count)
        Current = AnnotationStyles[current];
      else
        Current = AnnotationStyles.Last();

      if( null != Current )
        Current.IsCurrentStyle = true;
    }

    /// <summary>
    /// Scans the document annotation objects to see if the dimension style
    /// in the style argument is used by any of them. If it is being used, true
    /// is returned.
    /// </summary>
    bool DimensionsHaveThisStyle(DimensionStyle style)
    {
      if (style == null) return false;
      var objs = Document.Objects.GetObjectList(ObjectType.Annotation);
      if (objs != null)
      {
        foreach (var obj in objs)
        {
          var o = obj == null ? null : AnnotationStyleFromObject(obj);
          if (o == null) continue;
          if (o.Id == style.Id) return true;
        }
      }
      return false;
    }

    DimensionStyle AnnotationStyleFromObject(RhinoObject obj)
    {
      // Reads the style through reflection, trying a property named AnnotationStyle and then
      // DimensionStyle, with non-public getters allowed; objects that have neither count as not
      // using the style.
      var prop = obj?.GetType().GetProperty("AnnotationStyle") ?? obj?.GetType().GetProperty("DimensionStyle");
      var method = prop?.GetGetMethod(true);
      return method?.Invoke(obj, null) as DimensionStyle;
    }

    /// <summary>
    /// Built from the document on first use and then reused; null while there is no document.
    /// </summary>
    Collection<InsertInstanceOptions> InstanceDefinitionCollection => Document == null ? null : m_instance_definitions ?? (m_instance_definitions = new Collection<InsertInstanceOptions>(InsertInstanceOptions.FromDocument(Document)));

    /// <summary>
    /// Purge the unused annotation styles
    /// </summary>
    public void Purge()
    {
      // Entries whose ids the table no longer finds after the purge are reported as deleted before
      // the whole list is rebuilt.
      Document.DimStyles.PurgeUnused();
      m_dirty = true;
      // Remove deleted styles from panel
      var items = new List<StyleViewModel>();
      foreach (var item in AnnotationStyles)
      {
        if (null == Document.DimStyles.Find(item.Id, true))
          items.Add(item);
      }
      StylesViewModelDeleted?.Invoke(items, EventArgs.Empty);
      Initialize();
      RaisePropertyChanged(nameof(AnnotationStyles));
      RaisePropertyChanged(nameof(FilteredAnnotationStyles));
      Document?.Views?.Redraw();
    }

    /// <summary>
    /// Replaces both collections with new instances, so callers other than the constructor raise
    /// property changes for them afterwards; the filter hides entries whose DimensionStyleGet is
    /// null.
    /// </summary>
    void Initialize()
    {
      m_dirty = false;
      AnnotationStyles = new ObservableCollection<StyleViewModel>();
      FilteredAnnotationStyles = new FilterCollection<StyleViewModel>(AnnotationStyles)
      {
        Filter = item =>
        {
          var dim = item?.DimensionStyleGet;
          return null != dim;
        }
      };

      var doc = Document;
      if (null == doc)
        return;

      var blockCollection = InstanceDefinitionCollection;
      var currentId = doc.DimStyles.CurrentId;
      // Styles are added in name order; because AnnotationStyles was just replaced, every style
      // gets a new view model here.
      foreach (var dim in doc.DimStyles.Where(item => !item.IsChild && !item.IsDeleted && !item.IsReference).OrderBy(item => item.Name))
      {
        var curr = FindOrAddAnnotationStyle(dim);
        curr.ArrowBlockList = blockCollection;
        curr.IsCurrentStyle = currentId == dim.Id;
        if (curr.IsCurrentStyle)
          m_current = curr;
      }
      RaisePropertyChanged(nameof(Current));
      // Setup the SelectedDimensionStyle. First try to synch with the old one. If that
      // fails, use the current style
      object[] newSelectedStyles = SelectedItems.Select(item => AnnotationStyles.FirstOrDefault(style => style.Id == item.Id)).Where(style => style != null).Cast<object>().ToArray();
      if (newSelectedStyles.Length < 1 && null != m_current)
        newSelectedStyles = new object[] { m_current };
      if (newSelectedStyles.Length > 0)
      {
        SelectedObjects = newSelectedStyles;
      }
      else RaisePropertyChanged(nameof(SelectedObjects));
      SetEnableProperties();
    }

    /// <summary>
    /// Forwards each style's name changes, and makes a style Current when its current flag turns
    /// on, which in turn clears the previous style's flag.
    /// </summary>
    StyleViewModel AddAnnotationStyle(DimensionStyle style)
    {
      if (null == style)
        throw new ArgumentNullException(nameof(style));

      var curr = new StyleViewModel(Document, style);
      AnnotationStyles.Add(curr);
      curr.NameChanged += (sender, args) =>
      {
        if( sender is StyleViewModel m )
          NameChanged?.Invoke(m, args);
      };
      curr.IsCurrentStyleChanged += (sender, args) =>
      {
        if( sender is StyleViewModel m && m.IsCurrentStyle )
          Current = m;
      };
      return curr;
    }

    public event EventHandler<EventArgs> NameChanged;

    /// <summary>
    /// Reuses the entry with the same id, which keeps table events from adding duplicates.
    /// </summary>
    StyleViewModel FindOrAddAnnotationStyle(DimensionStyle style)
    {
      if (null == style)
        throw new ArgumentNullException(nameof(style));
      return FromAnnotationStyle(style) ?? AddAnnotationStyle(style);
    }

    StyleViewModel FromAnnotationStyle(DimensionStyle style)
    {
      return null == style ? null : AnnotationStyles.FirstOrDefault(item => style.Id == item.Id);
    }


    /// <summary>
    /// Records whether the panel is shown, and rebuilds the list on activation only if something
    /// marked it dirty.
    /// </summary>
    public void OnActivate(bool active)
    {
      m_active = active;
      if (active && m_dirty)
      {
        Initialize();
        RaisePropertyChanged(nameof(AnnotationStyles));
        RaisePropertyChanged(nameof(FilteredAnnotationStyles));
      }
    }

    public void MarkDirty()
    {
      m_dirty = true;
    }

    /// <summary>
    /// Does nothing while inactive; the next activation rebuilds instead.
    /// </summary>
    public void RefreshIfDirty()
    {
      if (m_active)
        OnActivate(true);
    }

    /// <summary>
    /// Applies deferred work in a fixed order: queued deletions first, then existing styles, then
    /// new styles.
    /// </summary>
    public void OnApply()
    {
      lock (m_lock_delete_styles_list)
      {
        foreach (var item in m_delete_styles)
        {
          item.DeleteStyleFromDocument();
        }
        m_delete_styles.Clear();
      }

      var newList = new List<StyleViewModel>();

      bool update = false;
      foreach (var item in AnnotationStyles)
      {
        if (item.IsNewStyle)
        {
          newList.Add(item);
          continue;
        }
        if (CallUpdateStyle(item))
          update = true;
      }

      foreach (var item in newList)
      {
        if (CallUpdateStyle(item))
          update = true;
      }

      if (update)
        Document?.Views?.Redraw();

      // Make sure our current style is really the current doc style
      if (null != Current?.DimensionStyleGet)
        Document?.DimStyles.SetCurrent(Current.DimensionStyleGet.Index, false);
    }

    /// <summary>
    /// Returns true, and raises StyleModified, only when UpdateStyleTable reports true; a null
    /// style returns false.
    /// </summary>
    bool CallUpdateStyle(StyleViewModel style)
    {
      if (true != style?.UpdateStyleTable())
        return false;
      StyleModified?.Invoke(this, new StyleModifiedEventArgs(this, style));
      return true;
    }

    public event EventHandler<StyleModifiedEventArgs> StyleModified;

    /// <summary>
    /// Events from other documents are ignored; while active the list is updated in place,
    /// otherwise the dirty flag is set for the next activation.
    /// </summary>
    public void OnDimensionStyleTableEvent(object sender, DimStyleTableEventArgs dimStyleTableEventArgs)
    {
      if (dimStyleTableEventArgs.Document?.RuntimeSerialNumber != m_doc_sn)
        return;
      switch (dimStyleTableEventArgs.EventType)
      {
        case DimStyleTableEventType.Deleted:
          if (m_active)
            StyleDeleted(dimStyleTableEventArgs.NewState);
          else
            m_dirty = true;
          break;
        case DimStyleTableEventType.Added:
          // Reference styles are ignored here, as they are in Initialize.
          if (!(dimStyleTableEventArgs.NewState?.IsReference ?? false))
          {
            if (m_active)
              FindOrAddAnnotationStyle(dimStyleTableEventArgs.NewState);
            else
              m_dirty = true;
          }
          break;
        case DimStyleTableEventType.Current:
          if (m_active)
            MakeCurrent(dimStyleTableEventArgs.NewState);
          else
            m_dirty = true;
          break;
        case DimStyleTableEventType.Undeleted:
          // An undeletion only marks the list dirty, and only with immediate updates while
          // inactive.
          if (UpdateOnSelectionChange && !m_active)
            m_dirty = true;
          break;
        case DimStyleTableEventType.Modified:
          // Modified events are passed only to the current style's view model.
          if (m_active)
            Current?.OnDimensionStyleTableEvent(sender, dimStyleTableEventArgs);
          else
            m_dirty = true;
          break;
        case DimStyleTableEventType.Sorted:
          break;
        default:
          // Any event type not handled above throws.
          throw new ArgumentOutOfRangeException();
      }
    }

    void StyleDeleted(DimensionStyle style)
    {
      var found = FromAnnotationStyle(style);
      if (null != found && AnnotationStyles.Contains(found))
        AnnotationStyles.Remove(found);
    }

    /// <summary>
    /// A null style ends with a null assignment, which the Current setter ignores, so the current
    /// style stays as it was.
    /// </summary>
    void MakeCurrent(DimensionStyle style)
    {
      if (style == null)
      {
        Current = null;
        return;
      }
      Current = FindOrAddAnnotationStyle(style);
    }

    public RhinoDoc Document => RhinoDoc.FromRuntimeSerialNumber(m_doc_sn);

    public ObservableCollection<StyleViewModel> AnnotationStyles { get; private set; }
    public FilterCollection<StyleViewModel> FilteredAnnotationStyles { get; private set; }

    public bool EnableEdit => SelectedItems.Count == 1;
    /// <summary>
    /// Example: with 3 styles and all 3 selected this is false, because delete always leaves at
    /// least one style.
    /// </summary>
    public bool EnableDelete => SelectedItems.Count > 0 && SelectedItems.Count < AnnotationStyles.Count;
    public bool ModelSpaceAnnotationScalingEnabled
    {
      get => Document.ModelSpaceAnnotationScalingEnabled;
      set
      {
        Document.ModelSpaceAnnotationScalingEnabled = value;
        RaisePropertyChanged(nameof(ModelSpaceAnnotationScalingEnabled));
        Document.Views.Redraw();
      }
    }

    public bool LayoutSpaceAnnotationScalingEnabled
    {
      get => Document.LayoutSpaceAnnotationScalingEnabled;
      set
      {
        Document.LayoutSpaceAnnotationScalingEnabled = value;
        RaisePropertyChanged(nameof(LayoutSpaceAnnotationScalingEnabled));
        Document.Views.Redraw();
      }
    }

    public bool EnableMatch => SelectedItems.Count > 0;

    void SetEnableProperties()
    {
      RaisePropertyChanged(nameof(EnableEdit));
      RaisePropertyChanged(nameof(EnableDelete));
      RaisePropertyChanged(nameof(EnableMatch));
    }

    /// <summary>
    /// Ordinal, case-sensitive match; a blank name is never reported as present.
    /// </summary>
    public bool ContainsStyleNamed(string name) => !string.IsNullOrWhiteSpace(name) && AnnotationStyles.Any(style => name.Equals(style.Name, StringComparison.Ordinal));

    public IEnumerable<object> SelectedObjects
    {
      get => SelectedItems;
      // Copies the old selection, replaces it with the StyleViewModel items in the value, then
      // raises notices and SelectionChanged.
      set
      {
        var old = new List<StyleViewModel>(SelectedItems.ToArray());

        SelectedItems.Clear();
        if (value != null)
        {
          foreach (var item in value.OfType<StyleViewModel>())
            SelectedItems.Add(item);
        }

        SetEnableProperties();

        RaisePropertyChanged(nameof(SelectedObjects));

        SelectionChanged?.Invoke(this, new SelectionChangedArgs(this, old));
      }
    }

    public event EventHandler<EventArgs> SelectionChanged;

    /// <summary>
    /// Null or an unchanged value is ignored; otherwise the old style's flag is cleared and the new
    /// one's set before notices are raised.
    /// </summary>
    public StyleViewModel Current
    {
      get => m_current;
      set
      {
        if( null == value || m_current == value )
          return;
        var prev = m_current;
        m_current = value;
        if( null != prev )
          prev.IsCurrentStyle = false;
        if( null != m_current && !m_current.IsCurrentStyle )
          m_current.IsCurrentStyle = true;

        RaisePropertyChanged(nameof(Current));
        CurrentChanged?.Invoke(this, EventArgs.Empty);
        SetEnableProperties();

        // With immediate updates, the document's current style is changed too, and the document is
        // marked modified if its index differs.
        if (!UpdateOnSelectionChange || Document == null)
          return;

        var ds = m_current?.DimensionStyleGet;
        if (null == ds || ds.Index == Document.DimStyles.CurrentIndex)
          return;
        Document.DimStyles.SetCurrent(ds.Index, false);
        Document.Modified = true;
      }
    }

    public event EventHandler CurrentChanged;

    /// <summary>
    /// True on macOS, where changes go to the document at once; elsewhere they wait for OnApply.
    /// </summary>
    public static bool UpdateOnSelectionChange => HostUtils.RunningOnOSX;

  }
}
