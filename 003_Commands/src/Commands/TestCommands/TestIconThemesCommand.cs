/*
 * Registers a hidden Rhino command that opens a dialog for editing icon color themes. Each theme
 * is a named list of find/replace color pairs kept in Rhino's persistent application settings.
 * ThemeDialog creates a ThemeViewModel, loads the stored themes into it, and binds a theme
 * drop-down and a grid of pairs to it. Editing a pair raises change events from the pair to its
 * theme and then to the view model, which rewrites the settings and repaints toolbar icons. Done
 * saves every theme, and Cancel writes back the copies taken at load time.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Command = Rhino.Commands.Command;
using SaveFileDialog = Rhino.UI.Internal.FileDialogs.SaveFileDialog;
using OpenFileDialog = Rhino.UI.OpenFileDialog;

namespace Commands.Commands.TestCommands
{
  // Inside the namespace, so the alias is found before the plug-in's own Commands.Commands.TabPanels.
  using TabPanels = Rhino.UI.Internal.TabPanels;
  /// <summary>
  /// Style.Hidden keeps the command out of Rhino's command autocomplete list. It still runs when
  /// its English name is typed in full.
  /// </summary>
  [CommandStyle(Style.Hidden)]
  public class TestIconThemesCommand : Command
  {
    public override string EnglishName => "TestIconTheme";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var dialog = new ThemeDialog(doc);
      var owner = RhinoEtoApp.MainWindowForDocument(doc);
      // The result is whatever the dialog closes with: Success from Done, Cancel from Cancel.
      return dialog.ShowSemiModal(doc, owner);
    }

    #region model

    /// <summary>
    /// Holds one color mapping. Each setter stores text that Color.TryParse accepts as lowercase
    /// hex without alpha, so "#FF0000" is stored as "#ff0000". Text that does not parse is stored
    /// as typed, so the grid can hold half-typed input.
    /// </summary>
    private class RhinoSvgPair : INotifyPropertyChanged, IEquatable<RhinoSvgPair>
    {
      public string Find
      {
        get => InternalFind;
        set
        {
          // Normalizing here lets equality and duplicate checks match the same color written in
          // different letter case.
          if (Color.TryParse(value, out var color))
          {
            InternalFind = color.ToHex(false).ToLower();
          }else InternalFind = value;
          
          PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Find)));
          // IsValid depends on both texts, so it is re-announced on every edit; the grid's delete
          // button binds its visibility to it.
          PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(IsValid)));
        }
      }

      public string Replace
      {
        get => InternalReplace;
        set
        {
          if (Color.TryParse(value, out var color))
          {
            InternalReplace = color.ToHex(false).ToLower();
          }else InternalReplace = value;
          
          PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Replace)));
          PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(IsValid)));
        }
      }

      private string InternalFind { get; set;  } = string.Empty;
      private string InternalReplace { get; set; } = string.Empty;

      /// <summary>
      /// A pair is valid only when both sides parse as colors. Serialize writes only such pairs,
      /// RemovePair ignores other pairs, and the grid shows a delete button only for valid pairs.
      /// </summary>
      public bool IsValid
      {
        get
        {
          if (!Color.TryParse(Find, out _)) return false;
          if (!Color.TryParse(Replace, out _)) return false;
          return true;
        }
      }
      
      public RhinoSvgPair(string find, string replace)
      {
        Find = find;
        Replace = replace;
      }
      
      public event PropertyChangedEventHandler PropertyChanged;

      public override bool Equals(object obj)
      {
        return obj is RhinoSvgPair other && Equals(other);
      }

#pragma warning disable CS0659
      /// <summary>
      /// Compares the stored, already-normalized strings. A null argument gives false.
      /// </summary>
      public bool Equals(RhinoSvgPair other)
#pragma warning restore CS0659
      {
        return InternalFind?.Equals(other?.InternalFind) == true && InternalReplace?.Equals(other?.InternalReplace) == true;
      }
      
      public override int GetHashCode() => Find?.GetHashCode() ?? Replace?.GetHashCode() ^ -1 ?? -1;

      public override string ToString() => Find + ", " + Replace;
    }
    
    /// <summary>
    /// A named, ordered list of pairs. Two themes are equal when their names are equal, so the view
    /// model treats same-named themes as one. Every new theme starts with a "-","-" row.
    /// </summary>
    private class RhinoSvgTheme : IEquatable<RhinoSvgTheme>, INotifyPropertyChanged
    {
      /// <summary>
      /// Each access builds a new instance, so callers compare against Default.Name rather than
      /// against the object itself.
      /// </summary>
      public static RhinoSvgTheme Default => new RhinoSvgTheme("Default");

      private string InternalName { get; set; }
      public string Name
      {
        get => InternalName ?? string.Empty;
        set
        {
          InternalName = value;
          PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Name)));
        }
      }
      
      public ObservableCollection<RhinoSvgPair> Pairs { get; } = new ObservableCollection<RhinoSvgPair>();

      public RhinoSvgTheme(string name)
      {
        Name = name;
        Add(new RhinoSvgPair("-", "-"));//for the "-" control so it's always showing
      }

      /// <summary>
      /// Duplicates by pair equality are skipped. Unsubscribing before subscribing keeps the
      /// handler attached at most once. Pair edits are then forwarded as a Pairs change on the
      /// theme.
      /// </summary>
      private void Add(RhinoSvgPair pair)
      {
        if (Pairs.Contains(pair)) return;
        
        Pairs.Add(pair);
        pair.PropertyChanged -= UpdatePairs;
        pair.PropertyChanged += UpdatePairs;
      }

      private void UpdatePairs(object sender, PropertyChangedEventArgs e)
      {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Pairs)));
      }
      
      /// <summary>
      /// Null and invalid pairs are ignored, which keeps the "-" row in place. Matching entries are
      /// found by value equality and have their handler detached before removal.
      /// </summary>
      public void RemovePair(RhinoSvgPair remove)
      {
        if(remove == null) return;
        if (!remove.IsValid) return;
        
        for (var i = 0; i<Pairs.Count; i++)
        {
          var pair = Pairs[i];
          if (!pair.Equals(remove)) continue;
          
          pair.PropertyChanged -= UpdatePairs;
          remove.PropertyChanged -= UpdatePairs;
          Pairs.RemoveAt(i);
        }
      }
      
      /// <summary>
      /// The pair is built before the check so its text is normalized first. With
      /// "#ff0000","#00ff00" already present, AddPair("#FF0000","#00FF00") finds an equal entry and
      /// returns. New pairs are appended, which places them after the "-" row.
      /// </summary>
      public void AddPair(string find, string replace)
      {
        var add = new RhinoSvgPair(find, replace);

        for (var i = 0; i<Pairs.Count; i++)
        {
          var exists = Pairs[i];
          if (!exists.Equals(add)) continue;
          return;
        }
       
        Add(add);
      }

      /// <summary>
      /// Parses "Name:{find,replace}{find,replace}". Null or empty input returns false with theme
      /// set to a fresh Default. Text without ':' becomes a theme of that name holding only the "-"
      /// row. For "Dark:{#000000,#ffffff}", index is 4, '{' is at 5, ',' at 13 and '}' at 21,
      /// giving find Substring(6,7) and replace Substring(14,7).
      /// </summary>
      public static bool TryDeserialize(string data, out RhinoSvgTheme theme)
      {
        theme = Default;
        if (string.IsNullOrEmpty(data)) return false;

        var index = data.IndexOf(":", System.StringComparison.Ordinal);
        if (index < 0)
        {
          theme = new RhinoSvgTheme(data);
          return true;
        }
        
        var themeName = data.Substring(0, index);
        theme = new RhinoSvgTheme(themeName);

        // i jumps to the closing brace and the loop's i++ steps past it. Text between groups is
        // skipped, and an incomplete last group ends parsing.
        for (var i = index; i < data.Length; i++)
        {
          var next = data.IndexOf("{", i, StringComparison.Ordinal);
          if (next < 0) break;

          var comma = data.IndexOf(",", next, StringComparison.Ordinal);
          if (comma  < 0) break;
          
          var end = data.IndexOf("}", comma, StringComparison.Ordinal);
          if (end < 0) break;
          
          var find = data.Substring(next+1, comma - next - 1);
          var replace = data.Substring(comma + 1, end - comma - 1);
          i = end;
          theme.AddPair(find, replace);
        }
        
        // The constructor put the "-" row first. Removing it and adding it again moves it after
        // the parsed pairs, so it stays the last grid row.
        theme.Pairs.Remove(new RhinoSvgPair("-", "-"));
        theme.AddPair("-", "-");
        return true;
      }

      /// <summary>
      /// Output round-trips through TryDeserialize. Invalid pairs, including half-typed rows, are
      /// dropped.
      /// </summary>
      public static string Serialize(RhinoSvgTheme theme)
      {
        var final = theme.Name + ":";
        foreach (var pair in theme.Pairs)
        {
          if (!Color.TryParse(pair.Find, out var _)) continue;
          if (!Color.TryParse(pair.Replace, out var _)) continue;
          final += "{";
          final += pair.Find;
          final += ",";
          final += pair.Replace;
          final += "}";
        }
        
        return final;
      }

#pragma warning disable CS0659
      public override bool Equals(object obj)
#pragma warning restore CS0659
      {
        return obj is RhinoSvgTheme other && Equals(other);
      }

      /// <summary>
      /// AddTheme's Contains check and InitData's lookup both rely on this name-only comparison.
      /// </summary>
      public bool Equals(RhinoSvgTheme other) => Name?.Equals(other?.Name) == true;
      
      public override int GetHashCode() => Name?.GetHashCode() ?? -1;
      
      public event PropertyChangedEventHandler PropertyChanged;

      public override string ToString() => Name;
    }
    
    /// <summary>
    /// Keeps the editable theme list, the current theme and load-time backups. Settings hold a
    /// child node under Key with one string per theme name, plus a CurrentThemeKey string naming
    /// the selected theme.
    /// </summary>
    private class ThemeViewModel : ViewModel
    {
      private const string Key = "Rhino.Options.TabPanels.IconTheme";
      private const string CurrentThemeKey = "Rhino.Options.TabPanels.CurrentTheme";
      public ObservableCollection<RhinoSvgTheme> Themes { get; } = new ObservableCollection<RhinoSvgTheme>();

      /// <summary>
      /// These are separate objects parsed at load time. Cancel writes them back, so edits to the
      /// live themes never reach them.
      /// </summary>
      private List<RhinoSvgTheme> BackupThemes { get; } = new List<RhinoSvgTheme>();
      private RhinoSvgTheme BackupCurrentTheme { get; set; }
      
      public ThemeViewModel(RhinoDoc doc)
      {
        Doc = doc;
        // Default is always in the list first; InitData merges a stored Default into this object.
        var defaultTheme = RhinoSvgTheme.Default;
        AddTheme(defaultTheme);
        CurrentTheme = defaultTheme;
      }

      public RhinoSvgTheme CurrentTheme { get; private set; }
      private RhinoDoc Doc { get; }

      /// <summary>
      /// Removing first replaces an equal-named backup and moves it to the end.
      /// </summary>
      public void AddBackup(RhinoSvgTheme theme)
      {
        BackupThemes.Remove(theme);
        BackupThemes.Add(theme);
      }

      /// <summary>
      /// Null and same-named themes are ignored. Subscribing RefreshIcons means any pair edit or
      /// rename in the theme rewrites settings and repaints icons at once. Raising both properties
      /// rebinds the drop-down items and its selected index.
      /// </summary>
      public void AddTheme(RhinoSvgTheme theme)
      {
        if (theme == null) return;
        if (Themes.Contains(theme)) return;
        
        Themes.Add(theme);
        theme.PropertyChanged += RefreshIcons;
        RaisePropertyChanged(nameof(Themes));
        RaisePropertyChanged(nameof(CurrentTheme));
      }
      
      /// <summary>
      /// Refuses to remove Default or the only remaining theme. CurrentTheme is left unchanged; the
      /// caller picks a new one.
      /// </summary>
      public void RemoveTheme(RhinoSvgTheme theme)
      {
        if(theme == null) return;
        if (theme.Name.Equals(RhinoSvgTheme.Default.Name)) return;
        if (Themes.Count <= 1) return;
        
        Themes.Remove(theme);
        RaisePropertyChanged(nameof(Themes));
        RaisePropertyChanged(nameof(CurrentTheme));
      }

      public void RemovePairFromCurrent(RhinoSvgPair pair)
      {
        if (CurrentTheme == null) return;
        CurrentTheme.RemovePair(pair);
        RaisePropertyChanged(nameof(Themes));
        RaisePropertyChanged(nameof(CurrentTheme));
      }

      /// <summary>
      /// AddTheme does nothing when a theme of that name is already listed, so this normally only
      /// switches the selection.
      /// </summary>
      public void SetCurrentTheme(RhinoSvgTheme theme)
      {
        AddTheme(theme);
        CurrentTheme = theme;
        RaisePropertyChanged(nameof(Themes));
        RaisePropertyChanged(nameof(CurrentTheme));
      }
      
      /// <summary>
      /// Order matters: settings are written first and the theme cache invalidated, then each
      /// toolbar item clears its icon cache and redraws from the new data. Items are gathered from
      /// the four dock edges and the status bar of every dock site.
      /// </summary>
      public void RefreshIcons(object sender, EventArgs e)
      {
        UpdateThemeSettings(Themes, CurrentTheme);

        UnsafeNativeMethods.InvalidateCurrentThemeCache();

        var datastore = TabPanels.TabPanelDockSites.GetDockSites();
        var icons = new List<TabPanels.Controls.ToolBarControlItem>();
        foreach (var d in datastore)
        {
          icons.AddRange(d.Top.Control.Children.OfType<TabPanels.Controls.ToolBarControlItem>());
          icons.AddRange(d.Left.Control.Children.OfType<TabPanels.Controls.ToolBarControlItem>());
          icons.AddRange(d.Right.Control.Children.OfType<TabPanels.Controls.ToolBarControlItem>());
          icons.AddRange(d.Bottom.Control.Children.OfType<TabPanels.Controls.ToolBarControlItem>());
          icons.AddRange(d.StatusBar.Children.OfType<TabPanels.Controls.ToolBarControlItem>());
        }

        foreach(var icon in icons) 
        {
          icon.ClearIconCache();
          icon.Invalidate(true);
        }
      }
      
      /// <summary>
      /// Writes the load-time themes and selection back. Toolbar items are not repainted here.
      /// </summary>
      public void ResetToBackup(object sender, EventArgs e)
      {
        UpdateThemeSettings(BackupThemes, BackupCurrentTheme);
        UnsafeNativeMethods.InvalidateCurrentThemeCache();
      }

      public void SaveThemes(object sender, EventArgs e)
      {
        UpdateThemeSettings(Themes, CurrentTheme);
        UnsafeNativeMethods.InvalidateCurrentThemeCache();
        RaisePropertyChanged(nameof(Themes));
      }
      
      /// <summary>
      /// Deleting and recreating the child node drops themes that were removed or renamed in the
      /// dialog. Each theme is then stored under its own name, and nameless themes are skipped. A
      /// null current theme is stored as Default's name. The settings are then written through the
      /// parent's WriteSettingsHelper.
      /// </summary>
      public static void UpdateThemeSettings(IEnumerable<RhinoSvgTheme> newThemes, RhinoSvgTheme currentTheme)
      {
        var appSettings = PersistentSettings.RhinoAppSettings;
        appSettings.DeleteChild(Key);
        var child = appSettings.AddChild(Key);

        foreach (var item in newThemes)
        {
          if (string.IsNullOrEmpty(item.Name)) continue;
          var serialized = RhinoSvgTheme.Serialize(item);
          child.SetString(item.Name, serialized);
        }
        
        appSettings.SetString(CurrentThemeKey, currentTheme?.Name ?? RhinoSvgTheme.Default.Name);
        appSettings.Parent.WriteSettingsHelper(false, true, false);
        UnsafeNativeMethods.InvalidateCurrentThemeCache();
      }

      /// <summary>
      /// Each stored string is parsed twice on purpose: one object goes into the backup and the
      /// other into the editable list, so the two never share state. The Default theme added in the
      /// constructor stays first, and a stored theme named "Default" has its pairs copied into it
      /// instead of being added again.
      /// </summary>
      internal void InitData()
      {
        var appSettings = PersistentSettings.RhinoAppSettings;
        // With no stored node, only the constructor's Default remains and the stored current-theme
        // name is not read.
        if (!appSettings.TryGetChild(Key, out var child)) return;
        
        foreach (var key in child.Keys)
        {
          var data = child.GetString(key);
          if (!RhinoSvgTheme.TryDeserialize(data, out var backup))
          {
            continue;
          }
          
          if (!RhinoSvgTheme.TryDeserialize(data, out var theme))
          {
            continue;
          }
          
          AddBackup(backup);
          // A stored Default matches the constructor's theme by name. Its "-" row is removed, and
          // the parsed pairs, which end with "-", are merged in so the placeholder ends up last.
          // AddTheme below then ignores the duplicate name.
          var existing = Themes.FirstOrDefault(t => t.Equals(theme));
          if (existing != null)
          {
            existing.Pairs.Remove(new RhinoSvgPair("-", "-"));
            foreach (var pair in theme.Pairs) existing.AddPair(pair.Find, pair.Replace);
          }
          AddTheme(theme);
        }

        if (appSettings.TryGetString(CurrentThemeKey, out var currentThemeData))
        {
          // Matching is by exact name; if no theme matches, Default stays current.
          var theme = Themes.Where(t => t.Name.Equals(currentThemeData)).FirstOrDefault();
          if (theme != null)
          {
            // The live object is referenced rather than a copy; ResetToBackup uses only its Name.
            BackupCurrentTheme = theme;
            CurrentTheme = theme;
          }
        }
        
        RaisePropertyChanged(nameof(CurrentTheme));
        RaisePropertyChanged(nameof(Themes));
      }
    }
    

    #endregion
    
    #region view

    /// <summary>
    /// The constructor creates controls first, then attaches bindings to them, and only then sets
    /// the DataContext that fills those bindings.
    /// </summary>
    private class ThemeDialog : Dialog<Result>
    {
      public ThemeDialog(RhinoDoc doc)
      {
        Title = "Icon Themes";
        InitLayout();
        InitBindings();
        InitData(doc);
        DefaultButton = new Button();
        AbortButton = new Button();
      }

      private ThemeViewModel Model => DataContext as ThemeViewModel;
      private Button RenameThemeButton { get; set; }
      private DropDown ThemeSelector { get; set; }
      private Button AddNewThemeButton { get; set; }
      private Button DeleteThemeButton { get; set; }
      private GridView ReplacementsGrid { get; set; }
      private Button DoneButton { get; set; }
      private Button CancelButton { get; set; }
      private Button ExportThemeButton { get; set; }
      private Button ImportThemeButton { get; set; }

      private void InitData(RhinoDoc doc)
      {
        DataContext = new ThemeViewModel(doc);
        Model.InitData();
      }

      private void InitLayout()
      {
        Padding = new Padding(20, 20);
        Height = 600;
        Width = 360;
        Resizable = true;
        Maximizable = false;
        Minimizable = false;

        ThemeSelector = new DropDown() { AllowDrop = false };

        RenameThemeButton = new Button() { Text = "Rename", Width = 60};
        AddNewThemeButton = new Button() { Text = "+", Width = 24 };
        DeleteThemeButton = new Button() { Text = "-", Width = 24 };

        var dropdown = new DynamicLayout() { Spacing = new Size(4, 4) };
        dropdown.BeginHorizontal(true);
        dropdown.Add(RenameThemeButton, false, false);
        dropdown.Add(ThemeSelector, true, true);
        dropdown.Add(AddNewThemeButton);
        dropdown.Add(DeleteThemeButton);
        dropdown.EndHorizontal();

        DoneButton = new Button()
        {
          Text = "Done",
          ToolTip = "All changes across all themnes will be saved",
        };

        // Writes every theme and the current selection, then closes with Success.
        DoneButton.Click += (s, e) =>
        {
          Model.SaveThemes(s, e);
          Close(Result.Success);
        };

        CancelButton = new Button()
        {
          Text = "Cancel",
          ToolTip = "This resets the data to how it was before any changes were made"
        };

        // Restores storage from the backups. The edited in-memory themes are discarded with the
        // dialog.
        CancelButton.Click += (s, e) =>
        {
          Model.ResetToBackup(s, e);
          Close(Result.Cancel);
        };

        ExportThemeButton = new Button() { Text = "Export", Width = 30 };
        ExportThemeButton.Click += (s, e) =>
        {
          // Writes the current theme as one Serialize line, valid pairs only.
          if(Model?.CurrentTheme == null) return;
          var dialog = new SaveFileDialog()
          {
            Filter = ("Rhino Theme File (*.rhthm)|*.rhthm"),
            DefaultExt = "rhthm",
            InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop),
            Title = "Save Theme",
            FileName = Model.CurrentTheme?.Name + ".rhthm"
          };
          if (dialog.ShowSaveDialog())
          {
            var serialized = RhinoSvgTheme.Serialize(Model.CurrentTheme);
            File.WriteAllText(dialog.FileName, serialized);
          }
        };

        ImportThemeButton = new Button() { Text = "Import" , Width = 30};
        ImportThemeButton.Click += (s, e) =>
        {
          var dialog = new OpenFileDialog()
          {
            Filter = "Rhino Theme File (*.rhthm)|*.rhthm",
            DefaultExt = ".rhthm",
            InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop),
            MultiSelect = false,
            Title = "Import Theme"
          };
          if (dialog.ShowOpenDialog())
          {
            // Every line of the chosen file is parsed as a theme. The file's theme name is
            // ignored, and its pairs are merged into the current theme. Duplicates, including the
            // "-" row, are skipped, and empty lines are skipped. Imported pairs land after the "-"
            // row.
            foreach (var file in dialog.FileNames)
            {
              var lines = File.ReadAllLines(file);

              foreach (var line in lines)
              {
                if (!RhinoSvgTheme.TryDeserialize(line, out var theme))
                {
                  continue;
                }

                foreach (var pair in theme.Pairs)
                {
                  Model.CurrentTheme.AddPair(pair.Find, pair.Replace);
                }
              }
            }
          }
        };

        var donebtns = new DynamicLayout() { Spacing = new Size(4, 4) };
        donebtns.BeginHorizontal(false);
        donebtns.Add(ExportThemeButton, true, false);
        donebtns.Add(ImportThemeButton, true, false);
        donebtns.AddSpace(true, false);
        donebtns.Add(DoneButton, true, true);
        donebtns.Add(CancelButton, true, false);
        donebtns.EndHorizontal();

        // Draws a filled circle of the row's Find color; rows whose text does not parse stay
        // blank. A 30 by 28 cell gives d = 28, a centered square that Inflate(-1) shrinks to 26.
        var findRender = new DrawableCell();        
        findRender.Paint += (s, e) =>
        {
          if (!(e.Item is RhinoSvgPair pair) || !Color.TryParse(pair.Find, out var color)) return;
          var d = (float)Math.Min(e.ClipRectangle.Width, e.ClipRectangle.Height);
          var rect = RectangleF.FromCenter(e.ClipRectangle.Center, new SizeF(d, d));
          rect.Inflate(-1f, -1f);
          e.Graphics.FillEllipse(color, rect);
        };

        var replaceRenderer = new DrawableCell();

        replaceRenderer.Paint += (s, e) =>
        {
          if (!(e.Item is RhinoSvgPair pair) || !Color.TryParse(pair.Replace, out var color)) return;
          var d = (float)Math.Min(e.ClipRectangle.Width, e.ClipRectangle.Height);
          var rect = RectangleF.FromCenter(e.ClipRectangle.Center, new SizeF(d, d));
          rect.Inflate(-1f, -1f);
          e.Graphics.FillEllipse(color, rect);
        };

        // ConfigureCell sets each button's DataContext to its row's pair, so the IsValid binding
        // hides the button on the "-" row and on half-typed rows.
        var deleteButton = new CustomCell()
        {
          CreateCell = args =>
          {
           var button = new Button()
           {
             Text = "-"
           };
           
           button.BindDataContext(b => b.Visible, Binding.Property((RhinoSvgPair pair) => pair.IsValid));
           
            button.Click += (s, e) =>
            {
              if (args.Item is RhinoSvgPair pair)
              {
                Model.RemovePairFromCurrent(pair);
                // The dialog is redrawn so the grid reflects the removal.
                Invalidate(true);
              }
            };
            return button;
          },
          ConfigureCell = (args, ctrl) =>
          {
            ctrl.DataContext = args.Item;
          }
        };
        ReplacementsGrid = new GridView()
        {
          ShowHeader = true,
          RowHeight = 30,
          Columns =
          {
            new GridColumn()
            {
              // Cells bind by property name, so each committed edit runs the setter. The text is
              // normalized and the theme's change event calls RefreshIcons, which saves and
              // repaints.
              DataCell = new TextBoxCell(nameof(RhinoSvgPair.Find))
              {
                TextAlignment = TextAlignment.Center,
                AutoSelectMode = AutoSelectMode.OnFocus
              },
              Editable = true,
              HeaderText = "Find",
              Expand = false,
              Sortable = true,
              Width = 80,
              HeaderTextAlignment = TextAlignment.Center
            },

            new GridColumn()
            {
              DataCell = new TextBoxCell(nameof(RhinoSvgPair.Replace))
              {
                TextAlignment = TextAlignment.Center,
                AutoSelectMode = AutoSelectMode.OnFocus
              },
              Editable = true,
              HeaderText = "Replace",
              Expand = false,
              Sortable = true,
              Width = 80,
              HeaderTextAlignment = TextAlignment.Center
            },

            new GridColumn()
            {
              DataCell = findRender,
              Editable = true,
              HeaderText = "F",
              Expand = false,
              Sortable = true,
              Width = 30
            },

            new GridColumn()
            {
              DataCell = replaceRenderer,
              Editable = true,
              HeaderText = "R",
              Expand = false,
              Sortable = true,
              Width = 30
            },

            new GridColumn()
            {
              DataCell = deleteButton,
              Editable = true,
              Expand = false,
              Width = 30
            }
          }
        };
        
        // Toggled on each header click. The first click sorts descending because readSort starts
        // false.
        var readSort = false;
        ReplacementsGrid.ColumnHeaderClick += (s, e) =>
        {
          // Headers "Find" and "F" both start with F and sort by Find. "Replace" and "R" sort by
          // Replace. Any other header sorts by an empty key.
          Func<RhinoSvgPair, string> selector = e.Column.HeaderText switch
          {
            var p when e.Column.HeaderText.StartsWith("F") => p => p.Find,
            var p when e.Column.HeaderText.StartsWith("R") => p=>p.Replace,
            _ =>  p => string.Empty
          };
          
          // Only valid pairs are kept. They are re-added as new objects through AddPair so each
          // gets the change subscription, and the "-" row is appended last.
          var dataStore = readSort ? Model.CurrentTheme.Pairs.Where(p=>p.IsValid).OrderBy(selector).ToArray() : Model.CurrentTheme.Pairs.Where(p=>p.IsValid).OrderByDescending(selector).ToArray();
          Model.CurrentTheme.Pairs.Clear();
          foreach (var pair in dataStore)
          {
            Model.CurrentTheme.AddPair(pair.Find, pair.Replace);
          }
          Model.CurrentTheme.AddPair("-", "-");
          readSort = !readSort;
        };
        
        
        var layout = new DynamicLayout();
        layout.BeginVertical(new Padding(2), new Size(4,4), true, true);
        layout.Add(dropdown, true, false);
        layout.AddSpace(true, false);
        layout.Add(ReplacementsGrid, true, true);
        layout.AddSpace(true, false);
        layout.Add(donebtns);
        layout.EndVertical();
        
        Content = layout;
      }

      private void InitBindings()
      {
        // SelectedIndex is recomputed as CurrentTheme's position whenever Themes is announced. The
        // conversion is one-way, so selection changes are handled by the event below.
        ThemeSelector.ItemTextBinding = Binding.Property<string>("Name");
        ThemeSelector.BindDataContext(ts => ts.SelectedIndex,
          Binding.Property<ThemeViewModel, ObservableCollection<RhinoSvgTheme>>(vm => vm.Themes)
            .Convert(t => t.IndexOf(Model.CurrentTheme), null));

                    
        // A negative index can occur while the items are rebinding and is ignored. Selecting a
        // theme makes it current and saves, so the toolbar previews it immediately.
        ThemeSelector.SelectedIndexChanged += (s, e) =>
        {
          if (ThemeSelector.SelectedIndex < 0) return;
          Model.SetCurrentTheme(Model.Themes[ThemeSelector.SelectedIndex]);
          Model.RefreshIcons(this, EventArgs.Empty);
          Invalidate(true);
        };

        // NameDialog returns null for an empty or already-used name. A new theme is saved at once.
        // Cancel later rewrites only the backups, which removes it from storage again.
        AddNewThemeButton.Click += (s, e) =>
        {
          var dialog = new NameDialog(Model, "New Theme");
          var newTheme = dialog.ShowModal(this);
          if (!string.IsNullOrEmpty(newTheme?.Name))
          {
            Model.AddTheme(newTheme);
            Model.SetCurrentTheme(newTheme);
            Model.SaveThemes(this, EventArgs.Empty);
          }
        };

        // Default cannot be removed and its delete button is disabled. After any removal the
        // selection moves to the first theme, which is Default.
        DeleteThemeButton.Click += (s, e) =>
        {
          Model.RemoveTheme(Model.CurrentTheme);
          ThemeSelector.SelectedIndex = 0;
          Model.SetCurrentTheme(Model.Themes.FirstOrDefault());
          Model.SaveThemes(this, EventArgs.Empty);
        };

        // Renaming changes only the name. Because SaveThemes rewrites the whole node, the old
        // name's key is removed. The Name setter also triggers RefreshIcons through the theme's
        // change event.
        RenameThemeButton.Click += (s, e) =>
        {
          var dialog = new NameDialog(Model);
          var result = dialog.ShowModal(this);

          if (result == null) return;
          if (string.IsNullOrEmpty(result?.Name)) return;
          
          var theme = Model.Themes.FirstOrDefault(t => t?.Name.Equals(Model.CurrentTheme?.Name)==true);
          Model.CurrentTheme.Name = theme.Name = result.Name;
          Model.SaveThemes(this, EventArgs.Empty);
        };
        
        // Rename and delete are enabled only while the current theme is not named Default.
        RenameThemeButton.BindDataContext(ts => ts.Enabled, Binding.Property((ThemeViewModel vm) => vm.CurrentTheme).Convert(t => t?.Name.Equals(RhinoSvgTheme.Default.Name) == false), DualBindingMode.TwoWay);
        DeleteThemeButton.BindDataContext(ts => ts.Enabled, Binding.Property((ThemeViewModel vm) => vm.CurrentTheme).Convert(t => t?.Name.Equals(RhinoSvgTheme.Default.Name) == false), DualBindingMode.TwoWay);
        ThemeSelector.BindDataContext(ts => ts.DataStore, Binding.Property((ThemeViewModel vm) => vm.Themes).Cast<object>(), DualBindingMode.TwoWay, null, null);
        // Grid rows follow the current theme's Pairs through a child binding. Collection adds and
        // removes show up as rows appearing and disappearing.
        ReplacementsGrid.BindDataContext(g => g.DataStore, Binding.Property((ThemeViewModel vm) => vm.CurrentTheme).Child(ct => ct.Pairs).Cast<object>(), DualBindingMode.TwoWay, null, null);

      }
    }
    
    /// <summary>
    /// Edits a throwaway theme whose Name is bound to the text box. The add handler keeps that
    /// object as the new theme, while rename copies only its Name.
    /// </summary>
    private class NameDialog : Dialog<RhinoSvgTheme>
    {
      private ThemeViewModel Model { get; }
      public RhinoSvgTheme Context => DataContext as RhinoSvgTheme;

      public NameDialog(ThemeViewModel model, string startingValue = "")
      {
        Input = new TextBox()
        {
          TextAlignment = TextAlignment.Center
        };
        Width = 200;
        Padding = new Padding(8, 8);
        Model = model;
        DefaultButton = new Button() { Text = "Ok" };
        AbortButton = new Button() { Text = "Cancel" };
        DataContext = new RhinoSvgTheme(startingValue);
        InitLayout();
        InitBindings();
        
        
        
      }

      TextBox Input { get; }

      private void InitLayout()
      {
        var layout = new DynamicLayout();
        layout.BeginVertical(new Padding(4, 4), new Size(8, 8), true, true);
        layout.AddSeparateRow(Input);
        layout.AddSeparateRow(new Padding(2,2), new Size(4,4), true, false, new[] { DefaultButton, AbortButton });
        layout.EndVertical();
        Content = layout;
      }

      private void InitBindings()
      {
        Input.BindDataContext(i => i.Text, Binding.Property((RhinoSvgTheme theme) => theme.Name).Cast<string>());
        DefaultButton.Click += CloseAndReturn;
        AbortButton.Click += (s, e) => Close(null);
      }

      /// <summary>
      /// Returns null for an empty name or a name already in Themes. Typing "Default" therefore
      /// yields null, while "default" passes because the comparison is case-sensitive.
      /// </summary>
      private void CloseAndReturn(object sender, EventArgs e)
      {
        if (Context == null || string.IsNullOrEmpty(Context?.Name))
        {
          Close(null);
          return;
        }
        
        if (Model.Themes.Select(t=>t?.Name).Contains(Context?.Name))
        {
          Close(null);
          return;
        }
        
        
        Close(Context);
      }
    }
  }
  #endregion
}
