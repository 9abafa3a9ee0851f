using System;
using System.Collections.Generic;
using System.Text;
using System.Drawing;

namespace TheSwarm
{
  ///<summary>The SwarmProjectData class holds information about a Swarm entry's project</summary>
  public class SwarmProjectData : GH_IO.GH_ISerializable
  {
    internal Guid m_id;
    internal int m_stat;
    internal int m_rate;
    internal string m_name;
    internal string m_desc;
    internal Color m_color;
    internal Bitmap m_icon;
    internal SwarmProjectType m_type;
    /// <summary>
    /// Read leaves this empty when the archive holds no keywords.
    /// </summary>
    internal List<string> m_keys = new List<string>();

    public SwarmProjectData()
    {
      // Transparent (alpha 0) marks the colour as not yet computed. The Color getter treats any
      // alpha other than 255 as unset.
      m_color = Color.Transparent;
    }

    ///<summary>True if the data in this instance is considered valid</summary>
    public bool IsValid
    {
      get {
        // Only null fails here; unlike the author name, an empty project name or description still
        // counts as valid.
        if (m_name == null) return false;
        if (m_desc == null) return false;
        if (m_id == Guid.Empty) return false;
        return true;
      }
    }

    ///<summary>True if all fields are set</summary>
    public bool IsCompleteRecord
    {
      get {
        if (m_desc == null) return false;
        if (m_keys == null) return false;
        if (m_icon == null) return false;
        if (m_type == SwarmProjectType.unset) return false;
        if (m_stat < 0) return false;
        if (m_rate < 0) return false;
        return true;
      }
    }

    ///<summary>Name of the Project</summary>
    public string Name
    {
      get {
        return m_name;
      }
      set {
        m_name = value;
      }
    }

    ///<summary>Description of the Project</summary>
    public string Description
    {
      get {
        return m_desc;
      }
      set {
        m_desc = value;
      }
    }

    ///<summary>Keywords associated with the Project</summary>
    public IList<string> Keywords
    {
      get {
        return m_keys;
      }
    }

    ///<summary>Icon image to be displayed for the project</summary>
    public Bitmap Icon
    {
      get {
        return m_icon;
      }
      set {
        m_icon = value;
      }
    }

    ///<summary>Dominant color of the project Icon. A previously determined opaque color is returned as is. 
    ///If the Icon is null then white is returned. Otherwise the alpha-weighted average color of the Icon is returned, or gray if the Icon is too transparent.</summary>
    public Color Color
    {
      get {

        // return a predetermined color if set 
        if (m_color.A == 255) return m_color;

        // return white as default color if the icon is undefined
        if (m_icon == null) return Color.White;

        // check the alpha of each pixel
        double _r = 0;
        double _g = 0;
        double _b = 0;
        double _n = 0;

        // GetPixel is called once per pixel. The result is cached, so this cost is paid only until
        // an opaque colour is stored.
        for (int i = 0; i < m_icon.Width; i++) {
          for (int j = 0; j < m_icon.Height; j++) {
            Color _p = m_icon.GetPixel(i, j);
            // Pixels below alpha 25 are skipped. The rest are weighted by alpha/255: A=51 adds 0.2
            // to _n and 0.2·R to _r.
            if (_p.A < 25) continue;

            double _f = ((double)_p.A / 255.0);
            _r += _f * (double)_p.R;
            _g += _f * (double)_p.G;
            _b += _f * (double)_p.B;
            _n += _f;
          }
        }

        // if the icon is too transparent, we'll retunr gray
        if (_n <= 1.0) {
          // A total weight of at most one fully opaque pixel gives gray. Gray is opaque, so it is
          // cached like a computed colour.
          m_color = Color.Gray;
        }

        // otherwise return the dominant color
        else {
          // Weighted mean clamped to 0..255 and truncated. Two opaque pixels with R=100 and R=200
          // give _r=300, _n=2, so R=150.
          int _1 = (int)Math.Min(Math.Max(_r / _n, 0), 255);
          int _2 = (int)Math.Min(Math.Max(_g / _n, 0), 255);
          int _3 = (int)Math.Min(Math.Max(_b / _n, 0), 255);
          // FromArgb with three components yields alpha 255, so later calls return this value.
          // Only Read resets it; the Icon setter does not.
          m_color = Color.FromArgb(_1, _2, _3);
        }
        return m_color;
      }
    }

    public bool UpdateRecord()
    {
      return false;
    }

    #region IO

    ///<summary>Writes the current project to a GH_IO writer which then can be saved</summary>
    ///<param name="writer">A GH_IO writer on which to write the project data</param>
    ///<returns>true if the serialization was successful</returns>
    public bool Write(GH_IO.Serialization.GH_IWriter writer)
    {
      if (m_id != Guid.Empty) writer.SetGuid("ID", m_id);
      if (m_name != null) writer.SetString("Name", m_name);
      if (m_desc != null) writer.SetString("Desc", m_desc);
      // The enum is stored as an int. Unset is left out, and Read falls back to unset.
      if (m_type != SwarmProjectType.unset) writer.SetInt32("Type", (int)m_type);
      if (m_icon != null) writer.SetDrawingBitmap("Icon", m_icon);
      // Keywords are indexed items 0..Count-1. Read stops at the first missing index, so the
      // indices must be contiguous.
      if (m_keys != null) for (int i = 0; i < m_keys.Count; i++) writer.SetString("Keyword", i, m_keys[i]);
      // Always written, because Read fetches Rate and Stat without checking ItemExists.
      writer.SetInt32("Rate", m_rate);
      writer.SetInt32("Stat", m_stat);
      return true;
    }

    ///<summary>Reads a project from a GH_IO reader</summary>
    ///<param name="reader">A GH_IO reader from which to read the project data</param>
    ///<returns>true if the deserialization was successful</returns>
    public bool Read(GH_IO.Serialization.GH_IReader reader)
    {

      // Reset existing values
      m_id = Guid.Empty;
      m_name = null;
      m_desc = null;
      m_keys = new List<string>();
      m_type = SwarmProjectType.unset;
      m_icon = null;
      m_color = Color.Transparent;

      // deserialize
      if (reader.ItemExists("ID")) m_id = reader.GetGuid("ID");
      if (reader.ItemExists("Name")) m_name = reader.GetString("Name");
      if (reader.ItemExists("Desc")) m_desc = reader.GetString("Desc");
      if (reader.ItemExists("Type")) m_type = (SwarmProjectType)reader.GetInt32("Type");
      if (reader.ItemExists("Icon")) m_icon = reader.GetDrawingBitmap("Icon");
      for (int i = 0; i < int.MaxValue; i++) {
        if (!reader.ItemExists("Keyword", i)) break;
        if (m_keys == null) m_keys = new List<string>();
        m_keys.Add(reader.GetString("Keyword", i));
      }
      m_rate = reader.GetInt32("Rate");
      m_stat = reader.GetInt32("Stat");

      return IsValid;
    }
    #endregion
  } // class
} // namespace
