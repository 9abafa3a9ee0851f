#pragma warning disable CS1591

using System;
using Rhino;
using Rhino.DocObjects;
using Rhino.UI;
using Eto.Drawing;
using Rhino.UI.Internal;

namespace Commands.UI.DocumentProperties
{
  class HatchItem:ViewModel
  {
    private string m_name;
    private Bitmap m_image;

    public string Name
    {
      get => m_name;
      set 
      {
        if(!SetProperty(value, ref m_name))
          return;

        if (!string.IsNullOrEmpty(value))
        {
          // Commas are removed before trimming, so " a, b " is stored as "a b". This write goes
          // straight to the field after SetProperty, so the stored name can differ from the value
          // assigned.
          var str = value.Replace(",", "");
          var tempStr = str.Trim();

          m_name=tempStr;
        }
        else
        {
          m_name=value;
        }
      }
    }

    public int PatternLinesCount { get; set; }

    public UnitSystem PatternUnitSystem { get; set; }

    public bool AlwaysModelDistances { get; set; }

    public HatchPattern HatchPattern { get; set; }

    public int HatchIndex { get; set; }
    public bool Import  { get; set; }
    public bool NewHatchPattern  { get; set; }
    public bool CanDelete  { get; set; }

    /// <summary>Whether the lists show a preview picture of the pattern for the item.</summary>
    public bool GeneratePreview { get; set; }

    /// <summary>The text the lists show for the item: its name.</summary>
    public string Text => Name;

    /// <summary>
    /// Drops the cached preview so the next read builds it again; the placeholder without a
    /// pattern keeps its picture.
    /// </summary>
    public void ResizeImage()
    {
      if (HatchPattern is null)
        return;
      m_image = null;
      RaisePropertyChanged(nameof(Image));
    }

    public Bitmap Image
    {
      get 
      {
        // The preview is built once and cached. Changing HatchPattern later keeps the old picture,
        // and a null pattern gives a null image.
        if (m_image is null && HatchPattern is not null)
          m_image=BitmapHelpers.GetHatchPreviewBmp(new Size(80,20), SystemColors.ControlText, SystemColors.ControlText, HatchPattern);

        return m_image; 
      }
      set => SetProperty(value, ref m_image);
    }
  }
}
