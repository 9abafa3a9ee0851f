using System;
using System.Text;
using System.Drawing;

namespace TheSwarm
{
  ///<summary>The SwarmAuthorData class holds information about the Swarm entry author</summary>
  public class SwarmAuthorData : GH_IO.GH_ISerializable
  {
    internal Guid m_id;
    internal string m_name;
    internal string m_mail;
    internal string m_address;
    internal string m_company;
    internal string m_website;
    internal string m_fullname;
    internal Bitmap m_avatar;

    ///<summary>True if the data in this instance is considered valid</summary>
    public bool IsValid
    {
      get {
        // Only the username and ID decide validity. An empty username fails, while the optional
        // fields may all be null.
        if (m_name == null) return false;
        if (m_name.Length == 0) return false;
        if (m_id == Guid.Empty) return false;

        return true;
      }
    }

    ///<summary>True if all fields are set</summary>
    public bool IsCompleteRecord
    {
      get {
        // Only the optional fields are checked, and only for null, so empty strings still count as
        // set.
        if (m_mail == null) return false;
        if (m_address == null) return false;
        if (m_company == null) return false;
        if (m_website == null) return false;
        if (m_fullname == null) return false;
        if (m_avatar == null) return false;
        return true;
      }
    }

    ///<summary>Author username</summary>
    public string Name
    {
      get {
        return m_name;
      }
      set {
        m_name = value;
      }
    }

    ///<summary>Full name of the author (optional)</summary>
    public string FullName
    {
      get {
        return m_fullname;
      }
      set {
        m_fullname = value;
      }
    }

    ///<summary>Email adress of the author (optional)</summary>
    public string EMail
    {
      get {
        return m_mail;
      }
      set {
        m_mail = value;
      }
    }

    ///<summary>URL to an author's website (optional)</summary>
    public string Website
    {
      get {
        return m_website;
      }
      set {
        m_website = value;
      }
    }

    ///<summary>Physical address of the author (optional)</summary>
    public string Address
    {
      get {
        return m_address;
      }
      set {
        m_address = value;
      }
    }

    ///<summary>Company that the author works for (optional)</summary>
    public string Company
    {
      get {
        return m_company;
      }
      set {
        m_company = value;
      }
    }

    ///<summary>Avatar picture of the author (optional)</summary>
    public Bitmap Avatar
    {
      get {
        return m_avatar;
      }
      set {
        m_avatar = value;
      }
    }

    public bool UpdateRecord()
    {
      return false;
    }

    #region IO
    ///<summary>Writes the current author to a GH_IO writer which then can be saved</summary>
    ///<param name="writer">A GH_IO writer on which to write the author data</param>
    ///<returns>true if the serialization was successful</returns>
    public bool Write(GH_IO.Serialization.GH_IWriter writer)
    {
      // Null fields and an empty ID are left out. Read then finds no item and restores null or
      // Guid.Empty, so a round trip keeps unset fields unset. Keys must match those in Read.
      if (m_id != Guid.Empty) writer.SetGuid("ID", m_id);
      if (m_name != null) writer.SetString("Name", m_name);
      if (m_mail != null) writer.SetString("Mail", m_mail);
      if (m_address != null) writer.SetString("Address", m_address);
      if (m_company != null) writer.SetString("Company", m_company);
      if (m_website != null) writer.SetString("Website", m_website);
      if (m_fullname != null) writer.SetString("FullName", m_fullname);
      if (m_avatar != null) writer.SetDrawingBitmap("Avatar", m_avatar);
      return true;
    }

    ///<summary>Reads a new author from a GH_IO reader</summary>
    ///<param name="reader">A GH_IO reader from which to read the author data</param>
    ///<returns>true if the deserialization was successful</returns>
    public bool Read(GH_IO.Serialization.GH_IReader reader)
    {
      // Reset every field first, so values missing from the archive cannot survive from the
      // instance's earlier state. Reading into a used instance then gives the same result as
      // reading into a new one.
      m_id = Guid.Empty;
      m_name = null;
      m_mail = null;
      m_address = null;
      m_company = null;
      m_website = null;
      m_fullname = null;
      m_avatar = null;

      if (reader.ItemExists("ID")) m_id = reader.GetGuid("ID");
      if (reader.ItemExists("Name")) m_name = reader.GetString("Name");
      if (reader.ItemExists("Mail")) m_mail = reader.GetString("Mail");
      if (reader.ItemExists("Address")) m_address = reader.GetString("Address");
      if (reader.ItemExists("Company")) m_company = reader.GetString("Company");
      if (reader.ItemExists("Website")) m_website = reader.GetString("Website");
      if (reader.ItemExists("FullName")) m_fullname = reader.GetString("FullName");
      if (reader.ItemExists("Avatar")) m_avatar = reader.GetDrawingBitmap("Avatar");

      // Always true, even when the loaded data fails IsValid; callers must check IsValid
      // themselves.
      return true;
    }
    #endregion
  } // class
} // namespace
