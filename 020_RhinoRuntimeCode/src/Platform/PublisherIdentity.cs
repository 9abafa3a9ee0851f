using System;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Platform
{
    /// <summary>
	/// Represents a publisher identity for a platform.
	/// </summary>
    public sealed class PublisherIdentity
		: IEquatable<PublisherIdentity>, ISerializable
    {
        /// <summary>
        /// Gets an empty platform publisher identity.
        /// </summary>
        public static PublisherIdentity Empty { get; } = new PublisherIdentity();

        /// <summary>
		/// Gets an email
        /// </summary>        
        public string Email
        {
            get;
            set;
        } = string.Empty;

        /// <summary>
        /// Gets a boolean value indicating whether the email is set or not.
        /// </summary>
        public bool HasEmail
        {
            get
            {
                return !string.IsNullOrEmpty(Email);
            }
        }

        /// <summary>
        /// Gets a name
        /// </summary>        
        public string Name
        {
            get;
            set;
        } = string.Empty;

        /// <summary>
        /// Gets a boolean value indicating whether the name is set or not.
        /// </summary>
        public bool HasName
        {
            get
            {
                return !string.IsNullOrEmpty(Name);
            }
        }

        /// <summary>
        /// Gets a company
        /// </summary>
        public string Company
        {
            get;
            set;
        } = string.Empty;

        /// <summary>
        /// Gets a boolean value indicating whether the company is set or not.
        /// </summary>
        public bool HasCompany
        {
            get
            {
                return !string.IsNullOrEmpty(Company);
            }
        }

        /// <summary>
        /// Gets the phone.
        /// </summary>
        public string Phone
        {
            get;
            set;
        } = string.Empty;

        /// <summary>
        /// Gets a boolean value indicating whether the phone is set or not.
        /// </summary>
        public bool HasPhone
        {
            get
            {
                return !string.IsNullOrEmpty(Phone);
            }
        }

        /// <summary>
        /// Gets a address
        /// </summary>
        public string Address
        {
            get;
            set;
        } = string.Empty;

        /// <summary>
        /// Gets a boolean value indicating whether the address is set or not.
        /// </summary>
        public bool HasAddress
        {
            get
            {
                return !string.IsNullOrEmpty(Address);
            }
        }

        /// <summary>
        /// Gets a country
        /// </summary>
        public string Country
        {
            get;
            set;
        } = string.Empty;

        /// <summary>
        /// Gets a boolean value indicating whether the country is set or not
        /// </summary>
        public bool HasCountry
        {
            get
            {
                return !string.IsNullOrEmpty(Country);
            }
        }

        /// <summary>
        /// Gets a URL associated to this publisher (website)
        /// </summary>
        public Uri Url
        {
            get;
            set;
        } = StorageExtensions.EmptyUri;

        /// <summary>
        /// Gets a boolean value indicating whether the URL is set or not.
        /// </summary>
        public bool HasUrl
        {
            get
            {
                // Null and the default EmptyUri both count as unset.
                return Url != null && !Url.Equals(StorageExtensions.EmptyUri);
            }
        }

        /// <summary>
        /// Gets a valid publisher identity for project publishers
        /// </summary>
        public bool IsValid
        {
            get
            {
                // Validity depends only on the email. ProjectIdentity drops publishers that lack
                // one on both read and write.
                return HasEmail;
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="PublisherIdentity"/> class.
        /// </summary>
        [DataConstructor]
        private PublisherIdentity()
        { }

        /// <summary>
        /// Initializes a new instance of the <see cref="PublisherIdentity"/> class with the specified email.
        /// </summary>
        /// <param name="email">The publisher email.</param>
        public PublisherIdentity(
            string email)
        {
            Email = email;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="PublisherIdentity"/> class with the specified identity.
        /// </summary>
        /// <param name="identity">The identity for copying.</param>
        public PublisherIdentity(
            PublisherIdentity identity)
        {
            // A field-by-field copy, so later edits to either identity do not change the other.
            Email = identity.Email;
            Name = identity.Name;
            Company = identity.Company;
            Phone = identity.Phone;
            Address = identity.Address;
            Country = identity.Country;
            Url = identity.Url;
        }

        /// <summary>
        /// Determines if the specified identities are not equal.
        /// </summary>
        /// <param name="left">The left hand side of the not equal operator.</param>
        /// <param name="right">The right hand side of the not equal operator.</param>
        /// <returns>True if the specified identities are not equal; otherwise, false.</returns>
		public static bool operator !=(PublisherIdentity left, PublisherIdentity right)
        {
            return !(left == right);
        }

        /// <summary>
        /// Determines if the specified identities are equal.
        /// </summary>
        /// <param name="left">The left hand side of the equal operator.</param>
        /// <param name="right">The right hand side of the equal operator.</param>
        /// <returns>True if the specified identities are equal; otherwise, false.</returns>
		public static bool operator ==(PublisherIdentity left, PublisherIdentity right)
        {
            // Nulls are handled here so that null == null is true and Equals is never called on a
            // null left side.
            if (left is null)
            {
                if (right is null)
                {
                    return true;
                }

                return false;
            }

            return left.Equals(right);
        }

        /// <summary>
        /// Determines the AND on the specified identities.
        /// </summary>
        /// <param name="left">The left hand side of the AND operator.</param>
        /// <param name="right">The right hand side of the AND operator.</param>
        /// <returns>The AND on the specified identities.</returns>
		public static PublisherIdentity operator &(PublisherIdentity left, PublisherIdentity right)
        {
            // When one side is null, the other side is returned as is, which may itself be null.
            if (left == null || right == null)
            {
                return left ?? right;
            }

            var res = new PublisherIdentity();
            // Each field is kept only where both sides agree; otherwise it gets the default. The
            // same email with different names keeps the email and leaves the name empty.
            res.Email = right.Email == left.Email ? left.Email : res.Email;
            res.Name = right.Name == left.Name ? left.Name : res.Name;
            res.Company = right.Company == left.Company ? left.Company : res.Company;
            res.Phone = right.Phone == left.Phone ? left.Phone : res.Phone;
            res.Address = right.Address == left.Address ? left.Address : res.Address;
            res.Country = right.Country == left.Country ? left.Country : res.Country;
            res.Url = right.Url == left.Url ? left.Url : res.Url;

            return res;
        }

        /// <summary>
        /// Determines the OR on the specified identities.
        /// </summary>
        /// <param name="left">The left hand side of the OR operator.</param>
        /// <param name="right">The right hand side of the OR operator.</param>
        /// <returns>The OR on the specified identities.</returns>
		public static PublisherIdentity operator |(PublisherIdentity left, PublisherIdentity right)
        {
            // When one side is null, the other side is returned as is, which may itself be null.
            if(left == null || right == null)
            {
                return left ?? right;
            }

            // For each field, the right side wins when it is set, and the left side fills the
            // gaps. A left name "A" with a right name that is empty gives "A".
            return new PublisherIdentity()
            {
                Email = right.HasEmail ? right.Email : left.Email,
                Name = right.HasName ? right.Name : left.Name,
                Company = right.HasCompany ? right.Company : left.Company,
                Phone = right.HasPhone ? right.Phone : left.Phone,
                Address = right.HasAddress ? right.Address : left.Address,
                Country = right.HasCountry ? right.Country : left.Country,
                Url = right.HasUrl ? right.Url : left.Url
            };
        }

        /// <summary>
        /// Determines the complement OR on the specified identities.
        /// </summary>
        /// <param name="left">The left hand side of the ^ operator.</param>
        /// <param name="right">The right hand side of the ^ operator.</param>
        /// <returns>The complement OR result on the specified identities.</returns>
		public static PublisherIdentity operator ^(PublisherIdentity left, PublisherIdentity right)
        {
            // When one side is null, the other is returned; when both are present, the result is
            // the right side itself, not a copy.
            if (left == null || right == null)
            {
                return left ?? right;
            }

            return right;
        }

        /// <summary>
        /// Determines if the specified object is equal to this instance.
        /// </summary>
        /// <param name="other">The object to be compared.</param>
        /// <returns>True if the specified object is equal to this instance; otherwise, false.</returns>
		public bool Equals(PublisherIdentity other)
        {
            if (other is null)
            {
                return false;
            }

            // Equality compares every field.
            return Email == other.Email
                && Name == other.Name
                && Company == other.Company
                && Phone == other.Phone
                && Address == other.Address
                && Country == other.Country
                && Equals(Url, other.Url);
        }

        /// <summary>
        /// Determines if the specified object is equal to this instance.
        /// </summary>
        /// <param name="obj">The object to be compared.</param>
        /// <returns>True if the specified object is equal to this instance; otherwise, false.</returns>
		public override bool Equals(object obj)
        {
            return Equals(obj as PublisherIdentity);
        }

        /// <summary>
        /// Serves as a hash function for a particular type.
        /// </summary>
        /// <returns>A hash code for this instance that is suitable for use in hashing algorithms and data structures such as a hash table.</returns>
		public override int GetHashCode()
        {
            int hash = 17;
            hash = hash * 23 + Email.GetHashCode();
            hash = hash * 23 + Name.GetHashCode();
            hash = hash * 23 + Company.GetHashCode();
            hash = hash * 23 + Phone.GetHashCode();
            hash = hash * 23 + Address.GetHashCode();
            hash = hash * 23 + Country.GetHashCode();

            // A null URL contributes nothing to the hash, so it hashes the same as leaving the
            // term out.
            if (Url != null)
            {
                hash = hash * 23 + Url.GetHashCode();
            }

            return hash;
        }

        /// <summary>
        /// Reads properties into the <see cref="PublisherIdentity"/> class.
        /// </summary>
        /// <param name="reader">The <see cref="IReader"/> to be read.</param>
        public void Read(IReader reader)
        {
            // The email is read unconditionally. The other keys are optional and keep their
            // current values when absent.
            Email = reader.ReadString("email");

            if (reader.TryReadString("name", out var name))
            {
                Name = name;
            }

            if (reader.TryReadString("company", out var company))
            {
                Company = company;
            }

            if (reader.TryReadString("phone", out var phone))
            {
                Phone = phone;
            }

            if (reader.TryReadString("address", out var address))
            {
                Address = address;
            }

            if (reader.TryReadString("country", out var country))
            {
                Country = country;
            }

            if (reader.TryReadUri("url", out var url))
            {
                Url = url;
            }
        }

        /// <summary>
        /// Writes properties from the <see cref="PublisherIdentity"/> class.
        /// </summary>
        /// <param name="writer">The <see cref="IWriter"/> to be written.</param>
        public void Write(IWriter writer)
        {
            // The email is always written, matching Read. The other fields are written only when
            // they have visible content.
            writer.WriteString("email", Email);

            if (!string.IsNullOrWhiteSpace(Name))
            {
                writer.WriteString("name", Name);
            }

            if (!string.IsNullOrWhiteSpace(Company))
            {
                writer.WriteString("company", Company);
            }

            if (!string.IsNullOrWhiteSpace(Phone))
            {
                writer.WriteString("phone", Phone);
            }

            if (!string.IsNullOrWhiteSpace(Address))
            {
                writer.WriteString("address", Address);
            }

            if (!string.IsNullOrWhiteSpace(Country))
            {
                writer.WriteString("country", Country);
            }

            // The URL is left out when it is null or equal to EmptyUri, so a reload keeps the
            // default.
            if (Url != null && !Url.Equals(StorageExtensions.EmptyUri))
            {
                writer.WriteUri("url", Url);
            }
        }
    }
}
