/*
 * Describes who published a project: an email plus optional name, company, phone, address, country
 * and URL. Missing optional values are held as empty strings or the empty URI rather than null,
 * and equality compares all fields, the strings case-insensitively. Serialization writes only the
 * fields that carry content and reads back whichever keys are present, leaving the defaults for
 * the rest.
 */
using Rhino.Runtime.Code.Serialization;
using System;

namespace Rhino.Runtime.Code.Projects
{
  [DataSerializerAttribute(typeof(PublisherIdentitySerializer))]
  public class PublisherIdentity : IEquatable<PublisherIdentity>, ISerializable
  {
    /// <summary>
    /// Whitespace-only values count as absent here, matching what Write omits.
    /// </summary>
    public bool HasEmail { get { return !string.IsNullOrWhiteSpace(Email); } }
    public bool HasName { get { return !string.IsNullOrWhiteSpace(Name); } }
    public bool HasCompany { get { return !string.IsNullOrWhiteSpace(Company); } }
    public bool HasPhone { get { return !string.IsNullOrWhiteSpace(Phone); } }
    public bool HasAddress { get { return !string.IsNullOrWhiteSpace(Address); } }
    public bool HasCountry { get { return !string.IsNullOrWhiteSpace(Country); } }
    public bool HasUrl { get { return !Url.Equals(Storage.StorageExtensions.EmptyUri); } }

    /// <summary>
    /// Shared instance built by the protected constructor, so every field holds its default and
    /// IsValid is false.
    /// </summary>
    public static PublisherIdentity Empty { get; } = new PublisherIdentity();

    /// <summary>
    /// Only the email decides validity; the other fields may all be empty.
    /// </summary>
    public bool IsValid { get { return HasEmail; } }

    public string Email { get; protected set; } = string.Empty;
    public string Name { get; protected set; } = string.Empty;
    public string Company { get; protected set; } = string.Empty;
    public string Phone { get; protected set; } = string.Empty;
    public string Address { get; protected set; } = string.Empty;
    public string Country { get; protected set; } = string.Empty;
    public Uri Url { get; protected set; } = Storage.StorageExtensions.EmptyUri;

    [DataConstructor]
    protected PublisherIdentity() { }

    public PublisherIdentity(
      string email, string name = null, string company = null,
      string phone = null, string address = null, string country = null,
      Uri url = null)
    {
      Email = email;
      // Null optional arguments become empty strings or the empty URI, so the Has checks, Equals
      // and Write never see null for these fields; the email is stored as given.
      Name = name ?? string.Empty;
      Company = company ?? string.Empty;
      Phone = phone ?? string.Empty;
      Address = address ?? string.Empty;
      Country = country ?? string.Empty;
      Url = url ?? Storage.StorageExtensions.EmptyUri;
    }

    /// <summary>
    /// Copies each property from the given identity, sharing the same immutable string and Uri
    /// instances.
    /// </summary>
    public PublisherIdentity(PublisherIdentity identity)
    {
      Email = identity.Email;
      Name = identity.Name;
      Company = identity.Company;
      Phone = identity.Phone;
      Address = identity.Address;
      Country = identity.Country;
      Url = identity.Url;
    }

    #region Equality

    public static bool operator !=(PublisherIdentity? left, PublisherIdentity? right) { return !(left == right); }
    public static bool operator ==(PublisherIdentity? left, PublisherIdentity? right)
    {
      if(left is null) return right is null;
      return left.Equals(right);
    }

    public virtual bool Equals(PublisherIdentity? other)
    {
      if(other == null) { return false; }
      // Strings compare with the invariant culture ignoring case, so a Name of "Ann" equals "ANN";
      // the URL uses Uri.Equals.
      return Email.Equals(other.Email, StringComparison.InvariantCultureIgnoreCase)
             && Name.Equals(other.Name, StringComparison.InvariantCultureIgnoreCase)
             && Company.Equals(other.Company, StringComparison.InvariantCultureIgnoreCase)
             && Phone.Equals(other.Phone, StringComparison.InvariantCultureIgnoreCase)
             && Address.Equals(other.Address, StringComparison.InvariantCultureIgnoreCase)
             && Country.Equals(other.Country, StringComparison.InvariantCultureIgnoreCase)
             && Url.Equals(other.Url);
    }

    public override bool Equals(object? obj)
    {
      if(obj == null) { return false; }
      if(ReferenceEquals(this, obj)) { return true; }

      return Equals(obj as PublisherIdentity);
    }

    public override int GetHashCode()
    {
      // Hashing only the email with the same case-insensitive comparer keeps equal identities
      // hashing alike.
      return StringComparer.InvariantCultureIgnoreCase.GetHashCode(Email);
    }

    #endregion

    #region Serialization

    public virtual void Read(IReader reader)
    {
      Email = reader.ReadString("email");
      // A missing optional key leaves the current value, which is the default empty value for an
      // instance made by the data constructor; a null read also becomes empty.
      if(reader.TryReadString("name", out var name))
      {
        Name = name ?? string.Empty;
      }
      if(reader.TryReadString("company", out var company))
      {
        Company = company ?? string.Empty;
      }
      if(reader.TryReadString("phone", out var phone))
      {
        Phone = phone ?? string.Empty;
      }
      if(reader.TryReadString("address", out var address))
      {
        Address = address ?? string.Empty;
      }
      if(reader.TryReadString("country", out var country))
      {
        Country = country ?? string.Empty;
      }
      if(reader.TryReadUri("url", out var url))
      {
        Url = url ?? Storage.StorageExtensions.EmptyUri;
      }
    }

    public virtual void Write(IWriter writer)
    {
      writer.WriteString("email", Email);
      // Whitespace-only strings are skipped, so a Name of three spaces is not written and reads
      // back as an empty Name.
      if(!string.IsNullOrWhiteSpace(Name))
      {
        writer.WriteString("name", Name);
      }
      if(!string.IsNullOrWhiteSpace(Company))
      {
        writer.WriteString("company", Company);
      }
      if(!string.IsNullOrWhiteSpace(Phone))
      {
        writer.WriteString("phone", Phone);
      }
      if(!string.IsNullOrWhiteSpace(Address))
      {
        writer.WriteString("address", Address);
      }
      if(!string.IsNullOrWhiteSpace(Country))
      {
        writer.WriteString("country", Country);
      }
      // The empty URI is likewise left out and comes back as the default when read.
      if(Url != null && !Url.Equals(Storage.StorageExtensions.EmptyUri))
      {
        writer.WriteUri("url", Url);
      }
    }

    #endregion Serialization
  }
}
