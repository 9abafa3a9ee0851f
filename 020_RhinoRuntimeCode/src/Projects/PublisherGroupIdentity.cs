using System;
using System.Collections.Generic;
using System.Linq;

using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Projects
{
  /// <summary>
  /// Group identity. This identity is composed of multiple member identities. 
  /// Since it can have a group email, it can be implicitly converted from a project identity of a group type manifest.
  /// </summary>
  public class PublisherGroupIdentity : PublisherIdentity
  {
    /// <summary>
    /// Members of this group.
    /// </summary>
    public PublisherIdentity[] Members { get; protected set; }

    /// <summary>
    /// Deserialization constructor. Used internally to deserialize an empty group, that is then read using the Read() method.
    /// </summary>
    [DataConstructor]
    protected PublisherGroupIdentity() { }

    /// <summary>
    /// Build from values with preconfigured members. This constructor throws an argument exception if members is empty.
    /// </summary>
    public PublisherGroupIdentity(string email, IEnumerable<PublisherIdentity> members,
      string name = null, string company = null, string phone = null, string address = null, string country = null, Uri url = null)
      : base(email, name, company, phone, address, country, url)
    {
      // Materialises members once so the enumerable is not enumerated twice and the stored array
      // is fixed at construction.
      var memberArray = members.ToArray();
      if (memberArray.Length == 0)
        throw new ArgumentException("members can not be empty");

      this.Members = memberArray;
    }

    /// <summary>
    /// Build from another group identity.
    /// </summary>
    public PublisherGroupIdentity(PublisherGroupIdentity group)
      : base(group)
    {
      // Shares the same array instance with the source group rather than copying it.
      this.Members = group.Members;
    }

    public override bool Equals(PublisherIdentity other)
    {
      if (!base.Equals(other))
        return false;

      // When the other identity is not a group, only the base fields are compared, so a group can
      // equal a plain identity.
      if (!(other is PublisherGroupIdentity group))
        return true;

      return Members.SequenceEqual(group.Members);
    }

    public override void Read(IReader reader)
    {
      base.Read(reader);
      // Members stays as-is if the key is absent, which after the data constructor leaves it null.
      if (reader.TryReadArray<PublisherIdentity>("members", out var members))
        this.Members = members;
    }

    public override void Write(IWriter writer)
    {
      base.Write(writer);
      writer.WriteArray("members", this.Members);
    }
  }


  public class PublisherIdentitySerializer : DataSerializer<PublisherIdentity>
  {
    public override bool TryWrite(IWriter writer, PublisherIdentity data)
    {
      if (data is PublisherGroupIdentity group)
      {
        // Groups are wrapped as type "group" plus a nested "data" object; plain identities are
        // written flat with no type key.
        writer.WriteString("type", "group");
        writer.Write("data", group);
      }
      else
      {
        data.Write(writer);
      }
      return true;

    }

    public override bool TryRead(IReader reader, out PublisherIdentity data)
    {
      // Any missing or non-"group" type is treated as a plain identity and read from the same
      // level.
      if (reader.TryReadString("type", out string type) && type == "group")
      {
        data = reader.Read<PublisherGroupIdentity>("data");
        return true;
      }
      
      data = new PublisherIdentity(string.Empty, null, null, null, null, null, (Uri)null);
      data.Read(reader);
      return true;
    }
  }
}
