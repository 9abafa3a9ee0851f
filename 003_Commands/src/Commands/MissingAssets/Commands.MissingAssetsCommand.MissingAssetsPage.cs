using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.UI;
using System;
using System.Collections.Generic;

namespace Commands.Commands.MissingAssets
{
  public abstract class MissingAssetsPage : TabPage
  {
    public enum PageType
    {
      Unknown = 0,
      Blocks = 1,
      Images = 2,
      Fonts = 3
    }

    public abstract PageType Type { get; }
    public abstract string Title { get; }

    /// <summary>
    /// Set if the item exists (if it is has been registered in the Rhino document)
    /// </summary>
    /// <param name="item"></param>
    /// <returns></returns>
    public abstract bool ExistsInDocument(MissingAssetsPage.AssetListTreeGridItem item);

    private TreeGridView m_assetsTree = null;

    public MissingAssetsPage()
    {
      InitializeComponents();
      InitializeLayout();
    }

    public class AssetListTreeGridItem : TreeGridItem
    {
      private readonly Eto.Drawing.Icon m_missingImg;
      private readonly Char unix_slash = '/';

      public AssetListTreeGridItem(string name)
      {
        Name = name;
        m_missingImg = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.Svg_WarningSvg, new Eto.Drawing.Size(16, 16));
      }

      /// <summary>
      /// The TreeGridView to whom this item belongs to
      /// </summary>
      public TreeGridView TreeGrid { get; set; } = null;

      public string Name { get; private set; }

      public string DisplayName => GetDisplayName();

      public bool Exists { get; set; }

      public bool OnlyMissingAssetsUiState { get; set; } = false;

      /// <summary>
      /// Red marks a missing item only when all items are shown; in the missing-only view every row
      /// uses the normal theme text colour.
      /// </summary>
      public Eto.Drawing.Color TextColor => Exists || OnlyMissingAssetsUiState ? ThemeSettings.Content.Text.Enabled : Eto.Drawing.Colors.Red;

      /// <summary>
      /// The tree's Tag is set to the onlyMissing flag in DisplayData. If the Tag is not a bool no
      /// icon is shown, and the icon only appears on missing rows in the show-all view.
      /// </summary>
      public Eto.Drawing.Image MissingIcon => TreeGrid?.Tag is bool onlyMissing && !Exists && !onlyMissing ? m_missingImg : null;

      /// <summary>
      /// The width is measured with a monospace font at the default system size, so it only
      /// approximates the label's real width.
      /// </summary>
      static int StrWidth(string s)
      {
        var font = Eto.Drawing.Fonts.Monospace(Eto.Drawing.SystemFonts.Default().Size);
        return (int)font.MeasureString(s).Width;
      }

      /// <summary>
      /// Replaces path's Windows style back slashes with Unix style forward ones
      /// </summary>
      /// <param name="path"></param>
      /// <returns></returns>
      private string Normalize(string path)
      {
        // Backslashes become '/' so the shortening code can split on one separator; UnNormalize
        // turns them back before display.
        if (Rhino.Runtime.HostUtils.RunningOnWindows)
        {
          string normal_path = "";
          for (int i=0; i<path.Length; ++i)
          {
            if (path[i] == '\\')
              normal_path += unix_slash;
            else
              normal_path += path[i];
          }
          return normal_path;
        }
        else
        {
          return path;
        }
      }

      /// <summary>
      /// Replaces normalized path back to Windows style
      /// </summary>
      /// <param name="normal_path"></param>
      /// <returns></returns>
      private string UnNormalize(string normal_path)
      {
        if (Rhino.Runtime.HostUtils.RunningOnWindows)
        {
          string path = "";
          for (int i = 0; i < normal_path.Length; ++i)
          {
            if (normal_path[i] == unix_slash)
              path += "\\";
            else
              path += normal_path[i];
          }
          return path;
        }
        else
        {
          return normal_path;
        }
      }

      private string GetDisplayName()
      {
        // Before layout the width is zero, so the full name is shown rather than shortening
        // against a width of 40 or less.
        if (TreeGrid == null || TreeGrid.Width == 0)
          return Name;

        string path = Normalize(Name);

        if (TreeGrid != null)
        {
          const string dot_dot_dot = "...";

          // Each pass keeps about the first 60% of the segments, minus one, then "...", then the
          // rest after the 60% index. For example, a/b/c/d/e/f has 6 tokens and a split index of
          // 3, giving a/b/.../e/f. A "..." from an earlier pass is dropped so it never repeats.
          while (StrWidth(path) > TreeGrid.Width - 40)
          {
            string[] tokens = path.Split(unix_slash);
            int num_tokens = tokens.Length;
            // With fewer than three segments nothing more can be cut, so a long two-part path is
            // shown too wide instead of looping forever.
            if (num_tokens < 3)
              break;
            path = "";
            int num_tokens_first_half = (num_tokens * 60) / 100;
            // With three or four tokens the index is 1, so no head or marker is added and only the
            // segments after index 1 remain.
            if (num_tokens_first_half > 1)
            {
              for (int i = 0; i < (num_tokens_first_half - 1); ++i)
              {
                if (tokens[i] != dot_dot_dot)
                  path += (tokens[i] + unix_slash);
              }
              path += (dot_dot_dot + unix_slash);
            }
            for (int i = (num_tokens_first_half + 1); i < num_tokens; ++i)
            {
              if (tokens[i] != dot_dot_dot)
              {
                path += tokens[i];
                if (i < (num_tokens - 1))
                  path += unix_slash;
              }
            }
          }
        }

        return UnNormalize(path);
      }
    }

    public class TreeGridItemDisplayNameComparer : IComparer<ITreeGridItem>
    {
      public int Compare(ITreeGridItem x, ITreeGridItem y)
      {
        AssetListTreeGridItem itemx = x as AssetListTreeGridItem;
        if (itemx != null)
        {
          AssetListTreeGridItem itemy = y as AssetListTreeGridItem;
          if (itemy != null)
            return itemx.DisplayName.CompareTo(itemy.DisplayName);
        }
        return 0;
      }
    }

    public class TreeGridItemFilenameComparer : IComparer<ITreeGridItem>
    {
      public int Compare(ITreeGridItem x, ITreeGridItem y)
      {
        AssetListTreeGridItem itemx = x as AssetListTreeGridItem;
        if (itemx != null)
        {
          AssetListTreeGridItem itemy = y as AssetListTreeGridItem;
          if (itemy != null)
            return itemx.Name.CompareTo(itemy.Name);
        }
        return 0;
      }
    }

    /// <summary>
    /// Unique and consistent ID for this panel type
    /// </summary>
    public Guid Id => GetType().GUID == Guid.Empty ? Guid.NewGuid() : GetType().GUID;

    /// <summary>
    /// ID of the RhinoDoc this panel is displaying settings for
    /// </summary>
    public uint RhinoDocumentId { get; private set; }

    /// <summary>
    /// The RhinoDoc this panel is currenty displaying settings for
    /// </summary>
    public RhinoDoc RhinoDocument => RhinoDoc.FromRuntimeSerialNumber(RhinoDocumentId);

    public TreeGridView TreeGridViewControl
    {
      get { return m_assetsTree; }
    }
    public int ItemCount
    {
      get { return m_assetsTree?.DataStore?.Count ?? 0; }
    }

    private void InitializeComponents()
    {
      m_assetsTree = new TreeGridView();
      m_assetsTree.ShowHeader = false;
      m_assetsTree.AllowMultipleSelection = true;
      m_assetsTree.AllowColumnReordering = false;
      m_assetsTree.GridLines = Eto.Forms.GridLines.None;
      var cell = new CustomCell
      {
        CreateCell = (e) =>
        {
          var label = new Label() { TextAlignment = Eto.Forms.TextAlignment.Left };
          label.BindDataContext(c => c.Text, (AssetListTreeGridItem m) => m.DisplayName, DualBindingMode.OneWay);
          label.BindDataContext(c => c.ToolTip, (AssetListTreeGridItem m) => m.Name, DualBindingMode.OneWay);
          label.BindDataContext(c => c.TextColor, (AssetListTreeGridItem m) => m.TextColor, DualBindingMode.OneWay);
          return label;
        }
      };
      var column = new GridColumn()
      {
        DataCell = cell,
        Editable = false,
        AutoSize = true
      };
      m_assetsTree.Columns.Add(column);
    }

    private void InitializeLayout()
    {
      TableLayout layout = new TableLayout
      {
        Padding = new Eto.Drawing.Padding(0),
        Spacing = new Eto.Drawing.Size(0, 0),
        Rows =
        {
          new TableRow(new TableCell(m_assetsTree, true)){ ScaleHeight=true}
        }
      };
      Content = layout;
    }

    /// <summary>
    /// Shows items used in the doc
    /// </summary>
    /// <param name="doc">Rhino doc to build the usage data from</param>
    /// <param name="onlyMissing">A value of true displays only missing items</param>
    public void DisplayData(RhinoDoc doc, bool onlyMissing)
    {
      RhinoDocumentId = doc.RuntimeSerialNumber;
      // The selection is saved before DisplayDataInternal rebuilds the rows and then restored.
      var selected = TreeGridViewControl.SelectedRows;
      // Set before the rebuild so MissingIcon reads the new mode when the rows bind.
      m_assetsTree.Tag = onlyMissing; // Read by AssetListTreeGridItem.MissingIcon
      DisplayDataInternal(onlyMissing);
      TreeGridViewControl.SelectedRows = selected;
    }
    /// <summary>
    /// Does nothing here; derived pages fill the tree.
    /// </summary>
    protected virtual void DisplayDataInternal(bool onlyMissing)
    {
    }

    /// <summary>
    /// Returns a list of tuples showing where this asset is used
    /// </summary>
    public virtual List<Tuple<string, string>> Usage
    {
      get { return new List<Tuple<string, string>>(); }
    }

    /// <summary>
    /// Replaces all items in the list with the new selection
    /// </summary>
    /// <param name="numReplaced">number of replaced items returned as an out parameter</param>
    /// <param name="numRecovered">number of replaced items returned as an out parameter</param>
    /// <param name="typeChanged">type changed</param>
    /// <returns>true if we actually tried to replace anything, otherwise false if user cancelled</returns>
    public virtual bool ReplaceBulk(out int numReplaced, out int numRecovered, out bool typeChanged)
    {
      numReplaced = 0;
      numRecovered = 0;
      typeChanged = false;
      return false;
    }

    /// <summary>
    /// We handle the ESC key in multiple ways in this dialog. We may need to display subdialogs
    /// from within here, those subdialog handle the ESC key and we want to return to this dialog
    /// without exiting our dialog
    /// </summary>
    public virtual void OnEscapeKeyPressed()
    {
    }

    /// <summary>
    /// Launching rename dialog for this asset
    /// </summary>
    public virtual void Replace()
    {
    }

    /// <summary>
    /// Removing this asset from the document
    /// </summary>
    public virtual bool Remove()
    {
      // Reports success without removing anything unless a derived page overrides it.
      return true;
    }

    /// <summary>
    /// Replaces all instances of the asset
    /// </summary>
    /// <param name="numReplaced">number of replaced items returned as an out parameter</param>
    /// <returns>True on success</returns>
    public virtual bool Gather(out int numReplaced)
    {
      numReplaced = 0;
      return true;
    }

    /// <summary>
    /// Edit is able to edit any items that don't exist
    /// </summary>
    /// <param name="item">The name of the selected font as a tuple</param>
    /// <returns>True if editing of this pages special case is supported</returns>
    public virtual bool Edit(Tuple<string, string> item)
    {
      return false;
    }

    /// <summary>
    /// Sets the text of the quick tips window for the current page
    /// </summary>
    /// <param name="tipControl">The ui element that the help quicktip is related to</param>
    public virtual void TipText(MissingImagesDlg.TipControls tipControl, out string normalOne, out string normalMany)
    {
      normalOne = "";
      normalMany = "";
      return;
    }
  }
}
