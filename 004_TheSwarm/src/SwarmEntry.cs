namespace TheSwarm
{
  ///<summary>The SwarmEntry Class is the main data structure for each Swarm entry</summary>
  public class SwarmEntry : GH_IO.GH_ISerializable
  {
    internal SwarmGUIData m_gui = new SwarmGUIData();
    internal SwarmAuthorData m_author = new SwarmAuthorData();
    internal SwarmProjectData m_project = new SwarmProjectData();

    ///<summary>True if the data in this instance is considered valid</summary>
    public bool IsValid
    {
      get {
        // Only author and project decide validity; m_gui plays no part here and is neither written
        // nor read.
        return m_author.IsValid && m_project.IsValid;
      }
    }

    ///<summary>ProjectData object which holds all information about the project</summary>
    public SwarmProjectData Project
    {
      get {
        return m_project;
      }
    }

    ///<summary>AuthorData object which holds information about the author</summary>
    public SwarmAuthorData Author
    {
      get {
        return m_author;
      }
    }

    ///<summary>Writes the current project to a GH_IO writer which then can be saved</summary>
    ///<param name="writer">A GH_IO writer on which to write the project data</param>
    ///<returns>true if the serialization was successful</returns>
    public bool Write(GH_IO.Serialization.GH_IWriter writer)
    {
      // Both chunks are always created, even for empty data. Their names must match the ones Read
      // looks up.
      GH_IO.Serialization.GH_IWriter _author = writer.CreateChunk("Author");
      GH_IO.Serialization.GH_IWriter _project = writer.CreateChunk("Project");

      m_author.Write(_author);
      m_project.Write(_project);

      return true;
    }

    ///<summary>Reads a new project from a GH_IO reader</summary>
    ///<param name="reader">A GH_IO reader from which to read the project data</param>
    ///<returns>true if the deserialization was successful</returns>
    public bool Read(GH_IO.Serialization.GH_IReader reader)
    {
      GH_IO.Serialization.GH_IReader _author = reader.FindChunk("Author");
      GH_IO.Serialization.GH_IReader _project = reader.FindChunk("Project");

      m_author.Read(_author);
      m_project.Read(_project);

      // Returns IsValid rather than the sub-readers' results, because author Read always reports
      // true.
      return IsValid;
    }
  }
}
