/*
 * Builds a Rhino panel for environment map analysis, with a toolbar for adding or removing objects
 * and managing map images, a display toggle and checkboxes bound to an EmapAnalysisViewModel, and
 * a grid of round thumbnails for choosing the active image. The view model is the DataContext and
 * is replaced by the document's own view model when the panel is shown for a document. The path in
 * selectedImagePath, the thumbnail cache and the list of thumbnail drawables are shared by the
 * click, wheel and paint handlers. When the set of images changes (browse, delete, restore,
 * middle-click), CreateUI rebuilds all content. A change of selection only sets the view model's
 * file name and repaints the existing thumbnails.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino.DocObjects;
using Rhino.Display;
using Rhino.ApplicationSettings;
using Rhino.Resources;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Theme;
using System.IO;
using System.Runtime.InteropServices;
using Rhino;
using OpenFileDialog = Eto.Forms.OpenFileDialog;

namespace Commands.UI.EmapAnalysis
{
  /// <summary>
  /// Panel for the environment map (Emap) analysis display.
  /// </summary>
  [Guid("CA1753B1-AE23-4880-AD93-39B5299522E6")]
  [RhinoPanelStyle(PanelStyles.ScrollingContent)]
  public class EmapAnalysisPanel : AnalysisDisplayPanel, IHelp
  {
    /// <summary>
    /// Path of the highlighted thumbnail; compared by exact string equality against each
    /// thumbnail's path when painting, and null when nothing is selected.
    /// </summary>
    private string selectedImagePath;

    public override void PanelShown(uint documentSerialNumber, ShowPanelReason reason)
    {
      if (0 < documentSerialNumber)
      {
        // Only a nonzero serial number is used to look up a document, so a zero serial keeps the
        // existing view model.
        ViewModel = EmapAnalysisViewModel.FromDoc(RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber));
        DataContext = ViewModel;
        // Restore this document's Emap analysis display.
        ViewModel.SyncConduitVisibleFromState();
      }
      RhinoDoc.DocumentPropertiesChanged += RhinoDoc_DocumentPropertiesChanged;
      base.PanelShown(documentSerialNumber, reason);
    }

    protected override void SyncDisplayToggle() =>
      ViewModel?.SyncConduitVisibleFromState();

    public override void PanelHidden(uint documentSerialNumber, ShowPanelReason reason)
    {
      // Unsubscribes the handler that PanelShown added, so repeated show/hide cycles do not stack
      // subscriptions.
      RhinoDoc.DocumentPropertiesChanged -= RhinoDoc_DocumentPropertiesChanged;
      base.PanelHidden(documentSerialNumber, reason);
    }

    public override void PanelClosing(uint documentSerialNumber, bool onCloseDocument)
    {
      base.PanelClosing(documentSerialNumber, onCloseDocument);
      // The base closing logic runs first; if the serial no longer maps to a document, the objects
      // and display suppression are left untouched.
      var doc = RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber);
      if (null == doc)
        return;
      RemoveAllObjects(doc);
      // Clears this document's Emap display suppression after the analysis mode has been taken off
      // every object, then redraws once.
      UnsafeNativeMethods.CRhinoVisualAnalysisMode_SetEmapDisplaySuppressed(
        documentSerialNumber, false);
      doc.Views.Redraw();
    }

    /// <summary>
    /// Removes the Emap analysis mode from all objects in the document.
    /// </summary>
    private static void RemoveAllObjects(RhinoDoc doc)
    {
      if (null == doc)
        return;

      // Returns with no change when the Emap analysis mode is not registered.
      var mode = VisualAnalysisMode.Find(VisualAnalysisMode.RhinoEmapAnalysisModeId);
      if (null == mode)
        return;

      // Locked and hidden objects are included as well as normal ones, so the mode is removed even
      // from objects the user cannot currently see or select.
      var settings = new ObjectEnumeratorSettings
      {
        NormalObjects = true,
        LockedObjects = true,
        HiddenObjects = true
      };

      // Redraw is turned off for the loop so that disabling the mode on many objects causes one
      // redraw at the end, not one per object.
      doc.Views.RedrawEnabled = false;
      foreach (var rhinoObject in doc.Objects.GetObjectList(settings))
      {
        if (rhinoObject.InVisualAnalysisMode(mode))
          rhinoObject.EnableVisualAnalysisMode(mode, false);
      }
      doc.Views.RedrawEnabled = true;
      doc.Views.Redraw();
    }

    private void RhinoDoc_DocumentPropertiesChanged(object sender, DocumentEventArgs e)
    {
      var isMain = RhinoApp.IsOnMainThread;
    }

    /// <summary>
    /// Keyed by (file path, pixel size), so the same file at two sizes is cached twice. Rebuilding
    /// the UI reuses the images and does not reload them from disk.
    /// </summary>
    private readonly Dictionary<(string, int), Image> _thumbnailCache = new Dictionary<(string, int), Image>();
    /// <summary>
    /// Drawables of the current thumbnail grid. They are cleared whenever the grid is rebuilt and
    /// invalidated together to move the selection highlight.
    /// </summary>
    private readonly List<Drawable> _thumbnailDrawables = new List<Drawable>();
    /// <summary>
    /// Starts as a standalone view model and is replaced per document in the constructor or
    /// PanelShown.
    /// </summary>
    private EmapAnalysisViewModel ViewModel = new EmapAnalysisViewModel();

    public EmapAnalysisPanel(RhinoDoc doc) : base(VisualAnalysisMode.RhinoEmapAnalysisModeId) // The Emaps UI Panel
    {
      if (doc != null)
      {
        ViewModel = EmapAnalysisViewModel.FromDoc(doc);
      }
      DataContext = ViewModel;

      // Seeds the selection from the stored Emap file name, so the current map is highlighted when
      // the panel first appears.
      selectedImagePath = Rhino.ApplicationSettings.EmapAnalysisSettings.FileName;

      //load images and create UI here
      CreateUI();
    }

    /// <summary>
    /// Lets the user pick one or more images. Every picked file that exists and has a supported
    /// extension is added through SetFileName, and the first such file becomes the selection.
    /// Returns false when the dialog is cancelled or no picked file qualifies.
    /// </summary>
    public bool Browse()
    {
      var openFileDialog = new OpenFileDialog
      {
        Title = Localization.LocalizeString("Open bitmap", 3172),
        MultiSelect = true
      };

      // The combined filter lists .tga, which has no filter of its own below.
      openFileDialog.Filters.Add(new FileFilter(Localization.LocalizeString("Supported Image Files", 3173), ".jpg", ".jpeg", ".png", ".pcx", ".tga", ".tif", ".tiff", ".bmp"));
      openFileDialog.Filters.Add(new FileFilter("JPEG", ".jpg", ".jpeg"));
      openFileDialog.Filters.Add(new FileFilter("PNG", ".png"));
      openFileDialog.Filters.Add(new FileFilter("PCX", ".pcx"));
      openFileDialog.Filters.Add(new FileFilter("TIFF", ".tif", ".tiff"));
      openFileDialog.Filters.Add(new FileFilter("Windows Bitmap", ".bmp"));
      openFileDialog.CurrentFilterIndex = 0;  // Show all supported images by default.

      if (openFileDialog.ShowDialog(RhinoEtoApp.MainWindow) != DialogResult.Ok)
        return false;

      // The picked files are checked again by extension because the user can switch filters or
      // type a name. The comparer ignores case, so "photo.JPG" passes as ".jpg".
      var validExtensions = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
      {
        ".jpg", ".jpeg", ".png", ".pcx", ".tga", ".tif", ".tiff", ".bmp"
      };

      string newImageToUse = null;

      foreach (var file in openFileDialog.Filenames)
      {
        var fileInfo = new FileInfo(file);

        if (fileInfo.Exists && validExtensions.Contains(fileInfo.Extension))
        {
          ViewModel.SetFileName(file);

          // Pick the first file that exists.
          if (null == newImageToUse)
            newImageToUse = file;
        }
      }

      if (null == newImageToUse)
      {
        // Nothing in the view model or UI changes on this path, because SetFileName only ran for
        // qualifying files and none qualified.
        MessageBox.Show(ParentWindow, Localization.LocalizeString("Emap requires an image file (.jpg, .jpeg, .png, .pcx, .tga, .tif, .tiff, .bmp) that exists.", 3174), MessageBoxType.Warning);
        return false;
      }

      // SetFileName is called again for the chosen file so that it, and not the last added file,
      // ends up as the active one; the UI is then rebuilt to show the new thumbnails.
      selectedImagePath = newImageToUse;
      ViewModel.SetFileName(newImageToUse);

      //update UI
      CreateUI();

      return true;
    }

    /// <summary>
    /// Loads the file and scales it to a size-by-size square on the first request, then returns the
    /// cached image. Load errors propagate to the caller; LoadImages catches them per file.
    /// </summary>
    private Image GetThumbnail(string filePath, int size)
    {
      var key = (filePath, size);
      if (_thumbnailCache.TryGetValue(key, out var cached))
        return cached;

      var bitmap = new Bitmap(filePath);
      var thumb = bitmap.WithSize(size, size);
      _thumbnailCache[key] = thumb;
      return thumb;
    }

    /// <summary>
    /// Replaces the panel's whole Content with new controls. It is called from the constructor and
    /// again whenever the image list changes, so handlers hook only the newly built controls.
    /// </summary>
    private void CreateUI()
    {
      ImageButton CreateImageButton(string toolTip, string resource)
      {
        return new ImageButton(resource, toolTip);
      }

      var rightTable = new Eto.Forms.TableLayout();
      rightTable.Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Large);
      rightTable.Padding = RhinoLayout.Padding(RhinoLayout.PaddingType.MedInset);

      // Some UI icons
      var helpButton = CreateImageButton(Localization.LocalizeString("Help", 3175), ResourceIds.Svg_namedItemHelpSvg);
      helpButton.Click += delegate (object sender, System.EventArgs e)
      {
        CallForHelp();
      };
      //This is an icon (svg)
      var addButton = CreateImageButton(Localization.LocalizeString("Add Objects", 3176), ResourceIds.PlusCircleSvg);
      addButton.Click += delegate (object sender, System.EventArgs e)
      {
        // The display is switched on only when the add operation reports success, so a cancelled
        // pick leaves the toggle as it was.
        if (OnAddRemoveObjects(true))
          ViewModel.ConduitVisible = true;
      };

      var removeObjectsButton = CreateImageButton(Localization.LocalizeString("Remove Objects", 3177), ResourceIds.RemoveObjectsSvg);
      removeObjectsButton.Click += delegate (object sender, System.EventArgs e)
      {
        OnAddRemoveObjects(false);
      };

      var removeButton = new ImageButton(ResourceIds.Svg_namedItemDeleteHotSvg, ResourceIds.Svg_namedItemDeleteGraySvg, Localization.LocalizeString("Remove All Objects", 4250));
      removeButton.Click += delegate (object sender, System.EventArgs e)
      {
        // Takes the document from the view model's serial number, not from the active document, so
        // it acts on the document the panel is bound to.
        RemoveAllObjects(RhinoDoc.FromRuntimeSerialNumber(ViewModel.DocumentSerialNumber));
      };

      var adjustMeshButton = CreateImageButton(Localization.LocalizeString("Adjust Mesh", 3178), ResourceIds.Svg_MeshFromSurfacePolysurfaceSvg);
      adjustMeshButton.Click += delegate (object sender, System.EventArgs e)
      {
        ViewModel?.AdjustMesh();
      };

      var browseButton = CreateImageButton(Localization.LocalizeString("Browse", 3179), ResourceIds.Svg_namedItemImportFrom3dmFileHotSvg);
      browseButton.Click += delegate (object sender, System.EventArgs e) { Browse(); };

      var deleteButton = CreateImageButton(Localization.LocalizeString("Delete", 3180), ResourceIds.Svg_TrashBinSvg);
      deleteButton.Click += delegate (object sender, System.EventArgs e)
      {
        //from the selected list
        if (string.IsNullOrEmpty(selectedImagePath))
          return;

        // Removes only the highlighted image; with no selection the click does nothing.
        ViewModel.RemoveFileName(selectedImagePath);
        selectedImagePath = null;
        CreateUI();
      };

      var resetButton = CreateImageButton(Localization.LocalizeString("Restore Default Emaps", 3181), ResourceIds.Svg_namedItemRestoreHotSvg);
      resetButton.Click += delegate (object sender, System.EventArgs e)
      {
        // Clears the selection because the restored list may not contain the old path; the rebuild
        // then shows the default thumbnails.
        ViewModel.RestoreDefaults();
        selectedImagePath = null;
        CreateUI();
      };
      // Layout

      var topRowButtonLayout = new TopRowButtonLayout
      {
        ItemPadding = Padding.Empty
      };
      topRowButtonLayout.Items.Add(addButton);
      topRowButtonLayout.Items.Add(removeObjectsButton);
      topRowButtonLayout.Items.Add(removeButton);
      topRowButtonLayout.Items.Add(adjustMeshButton);
      topRowButtonLayout.Items.Add(browseButton);
      topRowButtonLayout.Items.Add(deleteButton);
      topRowButtonLayout.Items.Add(resetButton);
      topRowButtonLayout.Items.Add(helpButton);

      // Visibility ToggleSwitch with label, padded and centered vertically

      var toggleSwitch = new ToggleSwitch()
      {
        ToolTip = Localization.LocalizeString("Toggle Environment Map Analysis Display", 4153)
      };
      // Two-way binding between the switch and ConduitVisible, so the add button setting
      // ConduitVisible also flips the switch.
      toggleSwitch.BindDataContext(c => c.IsOn, (EmapAnalysisViewModel m) => m.ConduitVisible);
      // Center the toggle vertically in its 'cell'
      var toggleSwitchWrapper = new Eto.Forms.TableLayout
      {
        Padding = new Padding(0, 5, 0, 0),
        Rows =
        {
          null,
          new TableRow(new TableCell(toggleSwitch, false)),
          null
        }
      };

      // Wrap top row button layout and toggle switch in a stack layout so they can be padded and positioned vertically

      var topWrappingStack = new Eto.Forms.StackLayout
      {
        Orientation = Eto.Forms.Orientation.Horizontal,
        Padding = new Padding(5, 5, 10, 5),
        Spacing = 4,
        VerticalContentAlignment = VerticalAlignment.Top,
        Items = {
          new StackLayoutItem(topRowButtonLayout, true),
          toggleSwitchWrapper
        }
      };

      //checkbox for blend with object color
      var blendWithObjectColorCheckbox = new CheckBox { Text = Localization.LocalizeString("Blend with object color", 3182) };
      blendWithObjectColorCheckbox.CheckedBinding.BindDataContext((EmapAnalysisViewModel m) => m.BlendWithObjectColor);

      // Show wires checkbox (isoparams)
      var showIsoparamsCheckbox = new CheckBox { Text = Localization.LocalizeString("Show wires", 3183) };
      showIsoparamsCheckbox.CheckedBinding.BindDataContext((EmapAnalysisViewModel m) => m.ShowIsoparams);

      // Rebuilds the thumbnail grid at 36 pixels from the current file list, which also resets the
      // drawable list used for highlight repaints.
      var thumbGrid = CreateThumbnailGrid(LoadImages(), 36);
      // The wheel handler is attached to this new grid; removing it first guards against a double
      // subscription on the same instance.
      thumbGrid.MouseWheel -= ThumbGrid_MouseWheel;
      thumbGrid.MouseWheel += ThumbGrid_MouseWheel;

      rightTable.Rows.Add(thumbGrid);

      // add the other controls

      rightTable.Rows.Add(new Eto.Forms.TableLayout
      {
        Padding = new Padding(5, 0),
        Rows = {
            blendWithObjectColorCheckbox
        }
      });

      rightTable.Rows.Add(new Eto.Forms.TableLayout
      {
        Padding = new Padding(5, 0),
        Rows = {
            showIsoparamsCheckbox
        }
      });

      // A null row takes up the leftover height so the rows above stay at the top.
      rightTable.Rows.Add(null);

      // Puts the button row above the scrolling content through the base panel's helper.
      Content = CreateToolbarContent(topWrappingStack, rightTable);

      // Update layout in case the thumbnail grid is incorrectly sized when the panel is initially shown
      rightTable.Invalidate();
    }

    //handle the scroll wheel over thumbnails (rotate through thumbnails and update the view model)
    private void ThumbGrid_MouseWheel(object sender, MouseEventArgs e)
    {
      // Uses the same sorted order as the grid, so scrolling moves through the thumbnails as they
      // appear on screen.
      var images = LoadImages();
      int count = images.Count;
      if (count == 0) return;

      // An unselected or unlisted path starts from index 0, so the first wheel step lands on the
      // last or the second image.
      int currentIndex = images.FindIndex(img => img.FilePath == selectedImagePath);
      if (currentIndex < 0) currentIndex = 0;

      // Wraps around at both ends. With 4 images and index 0, scrolling up gives (0 - 1 + 4) % 4 =
      // 3, and scrolling down from 3 gives (3 + 1) % 4 = 0. A zero vertical delta keeps the index.
      if (e.Delta.Height > 0)
      {
        // Scroll up (previous)
        currentIndex = (currentIndex - 1 + count) % count;
      }
      else if (e.Delta.Height < 0)
      {
        // Scroll down (next)
        currentIndex = (currentIndex + 1) % count;
      }

      // Selects the new image in the view model and sets SelectedFileNameIndex to its position in
      // the unsorted FileNames array (-1 if absent), then repaints thumbnails for the highlight.
      selectedImagePath = images[currentIndex].FilePath;
      ViewModel.SetFileName(selectedImagePath);


      //set the dropdwon index to the selected index as well
      ViewModel.SelectedFileNameIndex = Array.FindIndex(ViewModel.FileNames, f => f.m_path == selectedImagePath);

      // Refresh the thumbnail grid highlight
      foreach (var d in _thumbnailDrawables)
        d.Invalidate();

      // Marks the event handled so the wheel changes the image and the surrounding scroll area is
      // not scrolled as well.
      e.Handled = true;
    }

    /// <summary>
    /// The panel id is read from the Guid attribute on the class.
    /// </summary>
    public static Guid PanelId => typeof(EmapAnalysisPanel).GUID;

    /// <summary>Help topic for this panel.</summary>
    public string HelpUrl => "commands/emap.htm";

    /// <summary>
    /// Shows help for this panel.
    /// </summary>
    private void CallForHelp()
    {
      RhinoHelp.Show(HelpUrl);
    }



    /// <summary>
    /// Pairs a file path with its scaled thumbnail for one grid cell.
    /// </summary>
    private class ImageData
    {
      public string FilePath { get; set; }
      public Eto.Drawing.Image Thumbnail { get; set; }
    }

    /// <summary>
    /// Returns one entry per view-model file name whose image could be loaded, sorted by file name
    /// (not full path) with case ignored. A file that fails is reported on the command line and
    /// skipped; any other failure returns the entries collected so far.
    /// </summary>
    private List<ImageData> LoadImages(int thumbnailSize = 36)
    {
      var results = new List<ImageData>();

      try
      {
        // The entries are read through dynamic so that their m_path member can be used directly;
        // copying into a new list keeps the sort from reordering the view model's array.
        var sortedFileNames = new List<dynamic>(ViewModel.FileNames);
        sortedFileNames.Sort((a, b) => string.Compare(Path.GetFileName(a.m_path), Path.GetFileName(b.m_path), StringComparison.OrdinalIgnoreCase));

        foreach (var item in sortedFileNames)
        {
          try
          {
            var image = GetThumbnail(item.m_path, thumbnailSize);
            results.Add(new ImageData
            {
              FilePath = item.m_path,
              Thumbnail = image
            });
          }
          catch (Exception ex)
          {
            RhinoApp.WriteLine($"Error loading image {item}: {ex.Message}");
          }
        }
      }
      catch
      {
        // Ignore errors
      }

      return results;
    }

    /// <summary>
    /// Builds one fixed-size Drawable per image. Each one paints its thumbnail inside a circle and
    /// reacts to clicks, and it is recorded in _thumbnailDrawables so that a selection change can
    /// repaint all of them.
    /// </summary>
    private ControlGridLayout CreateThumbnailGrid(List<ImageData> images, int thumbnailSize = 36)
    {


      var grid = new ControlGridLayout
      {
        ItemSize = new Eto.Drawing.Size(thumbnailSize, thumbnailSize),
        ItemPadding = new Padding(0),
        Width = 0
      };

      _thumbnailDrawables.Clear();

      for (int i = 0; i < images.Count; i++)
      {
        var img = images[i];

        var drawable = new Drawable
        {
          Size = new Size(thumbnailSize, thumbnailSize),
          ToolTip = System.IO.Path.GetFileName(img.FilePath)
        };

        // Paint event to draw around the group
        drawable.Paint += (sender, e) =>
        {
          // With the default size of 36 and a 3-pixel margin, the inset rectangle is (3, 3, 30,
          // 30), which leaves room for the 2-pixel highlight ring inside the cell.
          var rect = new RectangleF(0, 0, thumbnailSize, thumbnailSize);

          // Define the margin (3 pixels all around thumbnails)
          float margin = 3f;

          // Inset the rectangle by the margin on all sides
          var adjustedRect = new RectangleF(
              rect.X + margin,
              rect.Y + margin,
              rect.Width - margin * 2,
              rect.Height - margin * 2
          );

          var path = new GraphicsPath();
          path.AddEllipse(adjustedRect);
          // The clip makes the square image show as a circle. The clip is reset before the
          // highlight is drawn so that the ring is not cut off.
          e.Graphics.SetClip(path);
          e.Graphics.DrawImage(img.Thumbnail, adjustedRect);
          e.Graphics.ResetClip();

          // Each drawable compares its own path with the shared selection when it paints, so
          // invalidating every drawable is enough to move the highlight.
          if (img.FilePath == selectedImagePath)
          {
            using (var highlightPen = new Pen(ThemeSettings.Content.Highlight, 2f))
            {
              e.Graphics.DrawEllipse(highlightPen, adjustedRect);
            }
          }
        };

        drawable.MouseDown += (s, e) =>
        {
          // A middle-click removes the image and rebuilds the whole UI, because the grid must lose
          // a cell. A primary click only changes the selection and repaints. Other buttons do
          // nothing.
          if (e.Buttons == MouseButtons.Middle) // Middle-click removes the image
          {
            // Remove from ViewModel
            ViewModel.RemoveFileName(img.FilePath);

            // If deleted image was selected, clear selection
            if (selectedImagePath == img.FilePath)
              selectedImagePath = null;

            // Rebuild UI
            CreateUI();
          }
          else if (e.Buttons == MouseButtons.Primary)
          {
            selectedImagePath = img.FilePath;
            // Repainting every drawable both clears the ring on the previously selected thumbnail
            // and draws it on this one.
            ViewModel.SetFileName(img.FilePath);

            // Update highlight for all thumbnails
            foreach (var d in _thumbnailDrawables)
              d.Invalidate();
          }
        };

        grid.Items.Add(drawable);
        _thumbnailDrawables.Add(drawable);
      }

      return grid;
    }
  }
}
