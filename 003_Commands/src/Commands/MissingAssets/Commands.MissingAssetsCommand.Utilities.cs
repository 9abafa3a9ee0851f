/*
 * Scans a Rhino document for fonts and linked block files, either building tree-grid item lists
 * for the missing-assets pages or answering whether anything is missing. Fonts are gathered from
 * three sources in turn: dimension styles, annotation objects and text dots. The Has* checks walk
 * the same sources as the list builders but return at the first missing entry. Image checks go
 * through ImagesPage.BuildFileList. Each built item is given the tree it will appear in, so its
 * display name can be shortened to that tree's width.
 */
using Eto.Forms;
using Rhino;
using Rhino.DocObjects;
using Rhino.FileIO;
using Rhino.Geometry;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;

namespace Commands.Commands.MissingAssets
{
  public class MissingAssetsUtilities
  {
    /// <summary>
    /// Returns a new settings object on every get. Hidden and locked objects are included, so fonts
    /// used only on hidden annotations are still reported; deleted objects and grips are not.
    /// </summary>
    public static ObjectEnumeratorSettings AnnotationsFilter
    {
      get
      {
        return new ObjectEnumeratorSettings()
        {
          NormalObjects = true,
          ActiveObjects = true,
          HiddenObjects = true,
          LockedObjects = true,
          DeletedObjects = false,
          IncludeGrips = false,
          ObjectTypeFilter = ObjectType.Annotation
        };
      }
    }

    public static ObjectEnumeratorSettings TextDotsFilter
    {
      get
      {
        return new ObjectEnumeratorSettings()
        {
          NormalObjects = true,
          ActiveObjects = true,
          HiddenObjects = true,
          LockedObjects = true,
          DeletedObjects = false,
          IncludeGrips = false,
          ObjectTypeFilter = ObjectType.TextDot
        };
      }
    }

    /// <summary>
    /// Treats two fonts as the same when their FamilyPlusFaceName strings match. The hash uses only
    /// that name, so fonts that compare equal always hash equal.
    /// </summary>
    class FontComparer : IEqualityComparer<Font>
    {
      bool IEqualityComparer<Font>.Equals(Font x, Font y)
      {
        if (ReferenceEquals(x, y))
          return true;
        if (x is null || y is null)
          return false;
        return x.FamilyPlusFaceName == y.FamilyPlusFaceName;
      }

      int IEqualityComparer<Font>.GetHashCode(Font x)
      {
        if (x is null)
          return 0;
        int hashFontName = x.FamilyPlusFaceName == null ? 0 : x.FamilyPlusFaceName.GetHashCode();
        int hashPoints = 888;
        return hashFontName ^ hashPoints;
      }
    }

    /// <summary>
    /// Prefers per-run fonts, so text mixing several fonts yields each of them. FirstCharFont is
    /// the fallback only when there are no runs. Repeats are possible here and are removed later by
    /// Distinct.
    /// </summary>
    private static IEnumerable<Font> GetAllAnnotationFonts(AnnotationBase annotation)
    {
      if (annotation == null)
        yield break;
      var textRuns = annotation.GetTextRuns();
      if (textRuns != null && textRuns.Length > 0)
      {
        foreach (var textRun in textRuns)
        {
          if (textRun == null)
            continue;
          if (textRun.TryGetFont(out var font) && font != null)
            yield return font;
        }
      }
      else
      {
        var font = annotation.FirstCharFont;
        if (font == null)
          yield break;
        yield return font;
      }
    }

    /// <summary>
    /// Returns null for a null document. With onlyMissing false, installed fonts are listed too and
    /// marked as existing. Each item's Tag holds the font's QuartetName.
    /// </summary>
    public static TreeGridItemCollection MissingFonts(RhinoDoc doc, bool onlyMissing, TreeGridView tree, bool sort)
    {
      if (doc == null)
        return null;
      TreeGridItemCollection fontList = new TreeGridItemCollection();
      var fontsUsed = new List<Font>();
      foreach (DimensionStyle ds in doc.DimStyles)
      {
        if (ds.IsDeleted)
          continue;
        Font font = ds.Font;
        if (font != null && (!onlyMissing || !font.IsInstalled))
          fontsUsed.Add(font);
      }

      // Annotation fonts
      foreach (var obj in doc.Objects.FindByFilter(AnnotationsFilter))
      {
        var ab = obj.Geometry as AnnotationBase;
        if (ab is not null)
        {
          foreach (var font in GetAllAnnotationFonts(ab))
          {
            if (!onlyMissing || !font.IsInstalled)
              fontsUsed.Add(font);
          }
        }
      }

      // Text Dot fonts
      foreach (var obj in doc.Objects.FindByFilter(TextDotsFilter))
      {
        if (obj.Geometry is TextDot textDot)
        {
          var fontName = textDot.FontFace;
          if (!string.IsNullOrWhiteSpace(fontName))
          {
            // A text dot stores only a face name, so a Font is built from it just to test
            // IsInstalled.
            var font = new Font(fontName);
            if (!onlyMissing || !font.IsInstalled)
              fontsUsed.Add(font);
          }
        }
      }

      // Distinct keeps the first font seen for each name. For example, Arial from one dimension
      // style and two annotations becomes a single item.
      foreach (Font fn in fontsUsed.Distinct(new FontComparer()))
      {
        if (fn == null)
          continue;
        MissingAssetsPage.AssetListTreeGridItem item = new MissingAssetsPage.AssetListTreeGridItem(fn.FamilyPlusFaceName);
        item.Tag = fn.QuartetName;
        item.TreeGrid = tree;
        item.Exists = fn.IsInstalled;
        item.OnlyMissingAssetsUiState = onlyMissing;
        fontList.Add(item);
      }

      // The comparer orders items by the full Name string.
      if (fontList.Count > 0 && sort) // sort by missing items first, then alphabetically
        fontList.Sort(new MissingAssetsPage.TreeGridItemFilenameComparer());

      return fontList;
    }

    /// <summary>
    /// Returns null for a null document. Only linked or linked-and-embedded definitions are
    /// considered, because only those carry a source file to check. Each item's Tag holds the
    /// definition's Id.
    /// </summary>
    public static TreeGridItemCollection MissingBlockDefinitions(RhinoDoc doc, bool onlyMissing, TreeGridView tree, bool sort)
    {
      if (doc == null)
        return null;
      TreeGridItemCollection blockList = new TreeGridItemCollection();
      foreach (InstanceDefinition idef in doc.InstanceDefinitions)
      {
        if (idef.IsDeleted)
          continue;
        if (InstanceDefinitionUpdateType.LinkedAndEmbedded != idef.UpdateType && InstanceDefinitionUpdateType.Linked != idef.UpdateType)
          continue;
        // A definition with a null or empty source archive is skipped rather than reported as
        // missing.
        string path = idef.SourceArchive != null ? idef.SourceArchive : "";
        if (string.IsNullOrEmpty(idef.SourceArchive))
          continue;
        // File.Exists also returns false when the path cannot be accessed, so such a link is
        // listed as missing.
        bool exists = File.Exists(path);
        if (onlyMissing && exists)
          continue;
        MissingAssetsPage.AssetListTreeGridItem item = new MissingAssetsPage.AssetListTreeGridItem(path);
        item.TreeGrid = tree;
        item.Tag = idef.Id;
        item.Exists = exists;
        item.OnlyMissingAssetsUiState = onlyMissing;
        blockList.Add(item);
      }

      if (sort) // sort by missing items first, then alphabetically
        blockList.Sort(new MissingAssetsPage.TreeGridItemFilenameComparer());
      return blockList;
    }

    /// <summary>
    /// Passes true to BuildFileList, so only missing images are counted. A null result counts as
    /// zero.
    /// </summary>
    public static int MissingImagesCount(RhinoDoc doc)
    {
      if (doc == null)
        return 0;

      var missingImages = ImagesPage.BuildFileList(doc.RuntimeSerialNumber, true);
      return missingImages?.Count() ?? 0;
    }

    /// <summary>
    /// Stops at the first font that is not installed. The sources are checked in the same order as
    /// in MissingFonts.
    /// </summary>
    public static bool HasMissingFonts(RhinoDoc doc)
    {
      if (doc == null)
        return false;

      foreach (DimensionStyle ds in doc.DimStyles)
      {
        if (ds.IsDeleted)
          continue;
        Font font = ds.Font;
        if (font != null && !font.IsInstalled)
          return true;
      }

      // Annotation fonts
      foreach (var obj in doc.Objects.FindByFilter(AnnotationsFilter))
      {
        var ab = obj.Geometry as AnnotationBase;
        if (ab is not null)
        {
          foreach (var font in GetAllAnnotationFonts(ab))
          {
            if (!font.IsInstalled)
              return true;

          }
        }
      }

      // Text Dot fonts
      foreach (var obj in doc.Objects.FindByFilter(TextDotsFilter))
      {
        if (obj.Geometry is TextDot textDot)
        {
          var fontName = textDot.FontFace;
          if (!string.IsNullOrWhiteSpace(fontName))
          {
            var font = new Font(fontName);
            if (!font.IsInstalled)
              return true;

          }
        }
      }

      return false;
    }

    /// <summary>
    /// Uses the same filters as MissingBlockDefinitions and returns true at the first source file
    /// that does not exist.
    /// </summary>
    public static bool HasMissingBlockDefinitions(RhinoDoc doc)
    {
      if (doc == null)
        return false;

      TreeGridItemCollection blockList = new TreeGridItemCollection();
      foreach (InstanceDefinition idef in doc.InstanceDefinitions)
      {
        if (idef.IsDeleted)
          continue;
        if (InstanceDefinitionUpdateType.LinkedAndEmbedded != idef.UpdateType && InstanceDefinitionUpdateType.Linked != idef.UpdateType)
          continue;
        string path = idef.SourceArchive != null ? idef.SourceArchive : "";
        if (string.IsNullOrEmpty(idef.SourceArchive))
          continue;
        if (!File.Exists(path))
          return true;
      }

      return false;
    }

    /// <summary>
    /// A document with at least one missing image returns true; a null document returns false.
    /// </summary>
    public static bool HasMissingImageFiles(RhinoDoc doc)
    {
      if (doc == null)
        return false;

      return MissingImagesCount(doc) > 0 ? true : false;
    }
  }

}
