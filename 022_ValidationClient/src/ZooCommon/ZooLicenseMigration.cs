namespace ZooCommon
{
  using System;
  using System.Collections.Generic;
  using System.Runtime.Serialization;


  /// <summary>
  /// A Container for a transformation of server UUID values.
  /// </summary>
  [DataContract]
  public class ZooLicenseMigration
  {
    /// <summary>
    /// The UUID of a remote server.
    /// </summary>
    [DataMember]
    public Guid RemoteServerId;

    /// <summary>
    /// The Clusters that are in the cooresponding server.
    /// </summary>
    [DataMember]
    public List<ZooLicenseCluster> Clusters = new List<ZooLicenseCluster>();
  }
}
