/*
 * Defines the cached swarm data: a SwarmRecord holding a timestamp and a list of SwarmEntry
 * objects, each pairing author data and project data with GUI data. SaveToCache writes the record
 * as XML through a GH_LooseChunk into a file under the user's application data folder, with one
 * indexed Entry chunk per entry, each holding Author and Project sub-chunks. LoadFromCache
 * reverses this and keeps only entries whose author and project pass IsValid. Optional fields are
 * written only when set, and each Read resets its fields first, so absent items come back as null
 * or empty.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Text;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Windows.Forms;
using TheSwarm.Properties;
using GH_IO;
using GH_IO.Serialization;

namespace TheSwarm
{
  #region DBaseRecord
  public class SwarmRecord
  {
    /// <summary>
    /// DateTime.MinValue means never set; Age reports that case as TimeSpan.MinValue.
    /// </summary>
    internal DateTime m_time = DateTime.MinValue;
    internal List<SwarmEntry> m_entries = new List<SwarmEntry>();

    public SwarmRecord()
    {
    }

    public DateTime LastUpdated
    {
      get { return m_time; }
    }

    public TimeSpan Age
    {
      get 
      { 
        if (m_time == DateTime.MinValue) 
          return TimeSpan.MinValue; 
        // Measured against local time, matching the DateTime.Now stamp the browser sets when
        // loading fails.
        return (DateTime.Now - m_time);
      }
    }

    public IList<SwarmEntry> Entries
    {
      // Returns the live list, so additions and removals by callers change what SaveToCache
      // writes.
      get { return (IList<SwarmEntry>)m_entries; }
    }

    internal static string DBaseCacheFolder
    {
      get
      {
        string local = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
        // The trailing backslash matters because DBaseCacheFile appends the file name by plain
        // concatenation.
        return Path.Combine(local, "Grasshopper\\");
      }
    }

    internal static string DBaseCacheFile
    {
      get
      {
        return DBaseCacheFolder + "theswarm.cache";
      }
    }

    internal void RemapEntries(PointF origin, double radius)
    {
      if (m_entries != null)
      {
        foreach (SwarmEntry entry in m_entries)
        {
          entry.m_gui.Remap(origin, radius);
        }
      }
    }

    public bool SaveToCache()
    {
      try
      {
        GH_LooseChunk data = new GH_LooseChunk("SwarmCache");
        // Stores m_time as it is; saving does not refresh the timestamp.
        data.SetDate("CacheAge", m_time);

        GH_IWriter all_ent = data.CreateChunk("Entries");
        for (int i = 0; i < m_entries.Count; i++)
        {
          // Entries are indexed 0 to Count-1 with no gaps, which LoadFromCache relies on to find
          // the end of the list.
          GH_IWriter ent = all_ent.CreateChunk("Entry", i);
          m_entries[i].Write(ent);
        }

        string cache_folder = DBaseCacheFolder;
        if (!Directory.Exists(cache_folder))
          Directory.CreateDirectory(cache_folder);
        string file_name = DBaseCacheFile;
        string chunk = data.Serialize_Xml();
        File.WriteAllText(file_name, chunk);

        return true;
      }
      catch (Exception ex)
      {
        System.Console.WriteLine(string.Format("Exception in DBaseRecord.SaveToCache(): {0}", ex.Message));
        return false;
      }
    }

    public bool LoadFromCache()
    {
      // Resetting first means a missing folder or file returns false with an empty record and a
      // MinValue time.
      m_time = DateTime.MinValue;
      m_entries.Clear();
      try
      {
        string cache_folder = DBaseCacheFolder;
        bool dir_exists = Directory.Exists(cache_folder);
        if (!dir_exists)
          return false;

        string file_name = DBaseCacheFile;
        bool file_exists = File.Exists(file_name);
        if (!file_exists)
          return false;

        string chunk = File.ReadAllText(file_name);
        if (chunk == null)
          return false;

        GH_LooseChunk data = new GH_LooseChunk("SwarmCache");
        data.Deserialize_Xml(chunk);
        m_time = data.GetDate("CacheAge");
        GH_IReader all_ent = data.FindChunk("Entries");
        // Reads Entry 0, 1, 2 and so on until the first missing index; e.g. saved indices 0 to 4
        // give five reads and stop at 5.
        for (int i = 0; i <= Int32.MaxValue; i++)
        {
          GH_IReader ent_chunk = all_ent.FindChunk("Entry", i);
          if (ent_chunk == null)
            break;
          
          SwarmEntry ent = new SwarmEntry();
          // Entries whose author or project fails IsValid are dropped without a message.
          if (ent.Read(ent_chunk))
            m_entries.Add(ent);
        }

        return true;
      }
      catch (Exception ex)
      {
        System.Console.WriteLine(string.Format("Exception in DBaseRecord.ReaderFromCache(); {0}", ex.Message));
        return false;
      }
    }
  }
  #endregion

  #region GH0_ProjectEntry
  public class SwarmEntry : GH_ISerializable
  {
    /// <summary>
    /// Not touched by Write or Read, so it starts fresh after every load.
    /// </summary>
    internal SwarmGUIData m_gui = new SwarmGUIData();
    internal SwarmAuthorData m_author = new SwarmAuthorData();
    internal SwarmProjectData m_project = new SwarmProjectData();

    public SwarmEntry()
    {
    }

    public bool IsValid
    {
      get
      {
        if (m_author.IsValid == false)
          return false;
        if (m_project.IsValid == false)
          return false;
        return true;
      }
    }

    public SwarmProjectData Project
    {
      get { return m_project; }
    }

    public SwarmAuthorData Author
    {
      get { return m_author; }
    }

    public bool Write(GH_IWriter writer)
    {
      // Both chunks are created before either is filled; Read looks them up by the same names.
      GH_IWriter au_writer = writer.CreateChunk("Author");
      GH_IWriter pr_writer = writer.CreateChunk("Project");
      m_author.Write(au_writer);
      m_project.Write(pr_writer);
      return true;
    }

    public bool Read(GH_IReader reader)
    {
      GH_IReader au_reader = reader.FindChunk("Author");
      GH_IReader pr_reader = reader.FindChunk("Project");
      m_author.Read(au_reader);
      m_project.Read(pr_reader);
      // The author and project Read results are ignored; validity alone decides whether
      // LoadFromCache keeps the entry.
      return IsValid;
    }
  }

  public class SwarmAuthorData : GH_ISerializable
  {
    internal Guid m_id;
    internal string m_name;
    internal string m_mail;
    internal string m_address;
    internal string m_company;
    internal string m_website;
    internal string m_fullname;
    internal System.Drawing.Bitmap m_avatar;

    /// <summary>
    /// Simple entries must have a name and an id.
    /// </summary>
    public bool IsValid
    {
      get
      {
        // Unlike the project check, an empty author name fails here as well as a null one.
        if (m_name == null)
          return false;
        if (m_name.Length == 0)
          return false;
        if (m_id == Guid.Empty)
          return false;
        return true;
      }
    }

    public bool IsCompleteRecord
    {
      get
      {
        // Checks only the optional fields; it does not imply IsValid, since name and id are not
        // tested.
        if (m_mail == null)
          return false;
        if (m_address == null)
          return false;
        if (m_company == null)
          return false;
        if (m_website == null)
          return false;
        if (m_fullname == null)
          return false;
        if (m_avatar == null)
          return false;
        return true;
      }
    }

    public string Name
    {
      get { return m_name; }
      set { m_name = value; }
    }

    public string FullName
    {
      get { return m_fullname; }
      set { m_fullname = value; }
    }

    public string EMail
    {
      get { return m_mail; }
      set { m_mail = value; }
    }

    public string Website
    {
      get { return m_website; }
      set { m_website = value; }
    }

    public string Address
    {
      get { return m_address; }
      set { m_address = value; }
    }

    public string Company
    {
      get { return m_company; }
      set { m_company = value; }
    }

    public System.Drawing.Bitmap Avatar
    {
      get { return m_avatar; }
      set { m_avatar = value; }
    }

    public bool UpdateRecord()
    {
      return false;
    }

    #region I/O

    public bool Write(GH_IWriter writer)
    {
      // Unset values are skipped rather than written as empty, so the ItemExists checks in Read
      // bring them back as null or Guid.Empty.
      if (m_id != Guid.Empty)
        writer.SetGuid("ID", m_id);
      if (m_name != null)
        writer.SetString("Name", m_name);
      if (m_mail != null)
        writer.SetString("Mail", m_mail);
      if (m_address != null)
        writer.SetString("Address", m_address);
      if (m_company != null)
        writer.SetString("Company", m_company);
      if (m_website != null)
        writer.SetString("Website", m_website);
      if (m_fullname != null)
        writer.SetString("FullName", m_fullname);
      if (m_avatar != null)
        writer.SetDrawingBitmap("Avatar", m_avatar);
      return true;
    }

    public bool Read(GH_IReader reader)
    {
      // Clearing every field first keeps values from an earlier read from surviving when an item
      // is absent; the method always returns true, leaving validation to the caller.
      m_id = Guid.Empty;
      m_name = null;
      m_mail = null;
      m_address = null;
      m_company = null;
      m_website = null;
      m_fullname = null;
      m_avatar = null;

      if (reader.ItemExists("ID"))
        m_id = reader.GetGuid("ID");
      if (reader.ItemExists("Name"))
        m_name = reader.GetString("Name");
      if (reader.ItemExists("Mail"))
        m_mail = reader.GetString("Mail");
      if (reader.ItemExists("Address"))
        m_address = reader.GetString("Address");
      if (reader.ItemExists("Company"))
        m_company = reader.GetString("Company");
      if (reader.ItemExists("Website"))
        m_website = reader.GetString("Website");
      if (reader.ItemExists("FullName"))
        m_fullname = reader.GetString("FullName");
      if (reader.ItemExists("Avatar"))
        m_avatar = reader.GetDrawingBitmap("Avatar");

      return true;
    }

    #endregion
  }

  public class SwarmProjectData : GH_ISerializable
  {
    internal Guid m_id;
    internal int m_stat;
    internal int m_rate;
    internal string m_name;
    internal string m_desc;
    internal System.Drawing.Color m_color;
    internal System.Drawing.Bitmap m_icon;
    internal SwarmProjectType m_type;
    internal List<string> m_keys = new List<string>();

    public SwarmProjectData()
    {
      // Transparent, with alpha 0, marks the colour as not yet computed, so the Color getter
      // derives it from the icon.
      m_color = System.Drawing.Color.Transparent;
    }

    /// <summary>
    /// Simple entries must have a name, an id and a description.
    /// </summary>
    public bool IsValid
    {
      get
      {
        if (m_name == null)
          return false;
        // Only null fails; an empty name or description still counts as valid.
        if (m_desc == null)
          return false;
        if (m_id == Guid.Empty)
          return false;
        return true;
      }
    }

    public bool IsCompleteRecord
    {
      get
      {
        if (m_desc == null)
          return false;
        if (m_icon == null)
          return false;
        // Requires a set type and non-negative Stat and Rate; name and id are left to IsValid.
        if (m_type == SwarmProjectType.unset)
          return false;
        if (m_stat < 0)
          return false;
        if (m_rate < 0)
          return false;
        return true;
      }
    }

    public string Name
    {
      get { return m_name; }
      set { m_name = value; }
    }

    public string Description
    {
      get { return m_desc; }
      set { m_desc = value; }
    }

    public IList<string> Keywords
    {
      get { return (IList<string>)m_keys; }
    }

    public System.Drawing.Bitmap Icon
    {
      get { return m_icon; }
      set { m_icon = value; }
    }

    public System.Drawing.Color Color
    {
      get
      {
        // Any fully opaque colour, whether computed earlier or restored, is returned as is; a
        // computed result is cached below, so later calls skip the pixel scan.
        if (m_color.A == 255)
          return m_color;

        if (m_icon == null)
          return System.Drawing.Color.White;

        double rgb_r = 0;
        double rgb_g = 0;
        double rgb_b = 0;
        double rgb_w = 0;
        for (int i = 0; i < m_icon.Width; i++)
        {
          for (int j = 0; j < m_icon.Height; j++)
          {
            System.Drawing.Color px = m_icon.GetPixel(i, j);
            // Nearly transparent pixels, with alpha below 25 of 255, are ignored; the rest are
            // weighted by their opacity.
            if (px.A < 25)
              continue;
            double alpha = px.A / 255.0;
            rgb_r += (alpha * px.R);
            rgb_g += (alpha * px.G);
            rgb_b += (alpha * px.B);
            rgb_w += alpha;
          }
        }
        // Needs more than one opaque pixel's worth of weight; e.g. an icon whose only visible
        // pixel is fully opaque has weight exactly 1 and yields Gray.
        if (rgb_w <= 1)
          m_color = System.Drawing.Color.Gray;
        else
        {
          // Weighted mean per channel, clamped to 0..255 and truncated; e.g. one opaque red
          // (255,0,0) and one opaque blue (0,0,255) pixel give weight 2 and the colour
          // (127,0,127).
          int r = (int)Math.Min(Math.Max((rgb_r / rgb_w), 0.0), 255.0);
          int g = (int)Math.Min(Math.Max((rgb_g / rgb_w), 0.0), 255.0);
          int b = (int)Math.Min(Math.Max((rgb_b / rgb_w), 0.0), 255.0);
          m_color = System.Drawing.Color.FromArgb(r, g, b);
        }

        return m_color;
      }
    }

    public bool UpdateRecord()
    {
      return false;
    }

    #region I/O

    public bool Write(GH_IWriter writer)
    {
      if (m_id != Guid.Empty)
        writer.SetGuid("ID", m_id);
      if (m_name != null)
        writer.SetString("Name", m_name);
      if (m_desc != null)
        writer.SetString("Desc", m_desc);
      if (m_type != SwarmProjectType.unset)
        writer.SetInt32("Type", (int)m_type);
      if (m_icon != null)
        writer.SetDrawingBitmap("Icon", m_icon);
      // Keywords are written as indexed Keyword items 0 to Count-1; Read stops at the first
      // missing index, so the list order is kept.
      for (int i = 0; i < m_keys.Count; i++)
      {
        writer.SetString("Keyword", i, m_keys[i]);
      }
      // Rate and Stat are always written, even when negative.
      writer.SetInt32("Rate", m_rate);
      writer.SetInt32("Stat", m_stat);
      return true;
    }

    public bool Read(GH_IReader reader)
    {
      m_id = Guid.Empty;
      m_name = null;
      m_desc = null;
      // m_keys stays empty when no Keyword items exist.
      m_keys = new List<string>();
      m_type = SwarmProjectType.unset;
      m_icon = null;
      // Resetting to Transparent forces the Color getter to recompute from the newly read icon.
      m_color = System.Drawing.Color.Transparent;

      if (reader.ItemExists("ID"))
        m_id = reader.GetGuid("ID");
      if (reader.ItemExists("Name"))
        m_name = reader.GetString("Name");
      if (reader.ItemExists("Desc"))
        m_desc = reader.GetString("Desc");
      if (reader.ItemExists("Type"))
        m_type = (SwarmProjectType)reader.GetInt32("Type");
      if (reader.ItemExists("Icon"))
        m_icon = reader.GetDrawingBitmap("Icon");
      for (int i = 0; i < Int32.MaxValue; i++)
      {
        if (reader.ItemExists("Keyword", i) == false)
          break;
        m_keys.Add(reader.GetString("Keyword", i));
      }
      // Write stores these two unconditionally, so they are read without an existence check.
      m_rate = reader.GetInt32("Rate");
      m_stat = reader.GetInt32("Stat");

      // Returning IsValid lets SwarmEntry.Read and LoadFromCache reject projects that lack a name,
      // a description or an id.
      return IsValid;
    }
    #endregion

  }
  #endregion
}
