using System;
using Rhino.Runtime.Code.Display;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Platform
{
    /// <summary>
    /// Represents a project identity.
    /// </summary>
    public sealed class ProjectIdentity
        : ISerializable
    {
        /// <summary>
        /// Represents an image associated to the current platform, like a logo.
        /// </summary>
        public ImageSet Image
        {
            // Returns the stored field, which the setter and the field initializer keep non-null.
            get
            {
                return _image;
            }
            set
            {
                // A null image becomes ImageSet.Empty, so Equals and Write can call members on
                // _image without a null check.
                _image = value ?? ImageSet.Empty;
                // Raised after the field is stored, so handlers that read the property see the new
                // value.
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Represents the current name assigned to the current project.
        /// </summary>
        public string Name
        {
            get
            {
                return _name;
            }
            set
            {
                // Null becomes an empty string so GetHashCode and Equals can call members on the
                // name without a null check.
                _name = value ?? string.Empty;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Represents the semantic version assigned to the current project.
        /// </summary>
        public ProjectVersion Version
        {
            get
            {
                return _version;
            }
            set
            {
                _version = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Describes the project
        /// </summary>
        public string Description
        {
            get
            {
                return _description;
            }
            set
            {
                // Null becomes an empty string; Write treats empty and whitespace-only text as
                // absent and omits the key.
                _description = value ?? string.Empty;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Represents the copyright of this project
        /// </summary>
        public string Copyright
        {
            get
            {
                return _copyright;
            }
            set
            {
                _copyright = value ?? string.Empty;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Represents the license for this project
        /// </summary>
        public string License
        {
            get
            {
                return _license;
            }
            set
            {
                _license = value ?? string.Empty;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Represents the publisher URL for this project
        /// </summary>
        public Uri Url
        {
            get
            {
                return _url;
            }
            set
            {
                // EmptyUri stands for "no URL" here; Write leaves out the url key when the value
                // equals it.
                _url = value ?? StorageExtensions.EmptyUri;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Represents the publisher identity
        /// </summary>
        public PublisherIdentity Publisher
        {
            get
            {
                return _publisher;
            }
            set
            {
                // Null becomes the shared PublisherIdentity.Empty; Write skips it because it has
                // no email.
                _publisher = value ?? PublisherIdentity.Empty;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Raised when any property changed
        /// </summary>
        public event ProjectIdentityEventHandler Changed;

        /// <summary>
        /// Each field starts at a non-null default, so hashing, comparing and writing a new
        /// identity never meet null.
        /// </summary>
        private ImageSet _image = ImageSet.Empty;
        private string _name = string.Empty;
        private ProjectVersion _version = ProjectVersion.Default;
        private PublisherIdentity _publisher = PublisherIdentity.Empty;
        private string _description = string.Empty;
        private string _copyright = string.Empty;
        private string _license = string.Empty;
        private Uri _url = StorageExtensions.EmptyUri;

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectIdentity"/> class.
        /// </summary>
        [DataConstructor]
        public ProjectIdentity()
        { }
        
        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectIdentity"/> class with the specified name and versions.
        /// </summary>
        /// <param name="name">The name of the associated project.</param>
        /// <param name="version">The version of the associated project.</param>
        public ProjectIdentity(
            string name,
            ProjectVersion version)
        {
            // The fields are assigned directly, so Changed is not raised while the identity is
            // being built.
            _name = name;
            _version = version;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectIdentity"/> class with the specified identity.
        /// </summary>
        /// <param name="identity">The identity for copying.</param>
        public ProjectIdentity(
            ProjectIdentity identity)
        {
            // Image, version and URL take the same values as the source. The publisher is rebuilt
            // through its copying constructor, so later edits to one identity's publisher do not
            // show up on the other.
            _image = identity._image;
            _name = identity._name;
            _version = identity._version;
            _publisher = new PublisherIdentity(identity._publisher);

            _description = identity._description;
            _copyright = identity._copyright;
            _license = identity._license;
            _url = identity._url;
        }

        /// <summary>
        /// Determines if the specified identities are not equal.
        /// </summary>
        /// <param name="left">The left hand side of the not equal operator.</param>
        /// <param name="right">The right hand side of the not equal operator.</param>
        /// <returns>True if the specified identities are not equal; otherwise, false.</returns>
        public static bool operator !=(ProjectIdentity left, ProjectIdentity right)
        {
            return !(left == right);
        }

        /// <summary>
        /// Determines if the specified identities are equal.
        /// </summary>
        /// <param name="left">The left hand side of the equal operator.</param>
        /// <param name="right">The right hand side of the equal operator.</param>
        /// <returns>True if the specified identities are equal; otherwise, false.</returns>
        public static bool operator ==(ProjectIdentity left, ProjectIdentity right)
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
        /// Determines if the specified object is equal to this instance.
        /// </summary>
        /// <param name="other">The object to be compared.</param>
        /// <returns>True if the specified object is equal to this instance; otherwise, false.</returns>
        public bool Equals(ProjectIdentity other)
        {
            if (other is null)
            {
                return false;
            }

            // The hash covers name, version and publisher, so those three are compared only
            // through it. The remaining fields are compared directly after the cheaper hash check
            // passes.
            return GetHashCode() == other.GetHashCode()
                && _description.Equals(other._description)
                && _copyright.Equals(other._copyright)
                && _license.Equals(other._license)
                && _url.Equals(other._url)
                && _image.Equals(other._image);
        }

        /// <summary>
        /// Determines if the specified object is equal to this instance.
        /// </summary>
        /// <param name="obj">The object to be compared.</param>
        /// <returns>True if the specified object is equal to this instance; otherwise, false.</returns>
        public override bool Equals(object obj)
        {
            return Equals(obj as ProjectIdentity);
        }

        /// <summary>
        /// Serves as a hash function for a particular type.
        /// </summary>
        /// <returns>A hash code for this instance that is suitable for use in hashing algorithms and data structures such as a hash table.</returns>
        public override int GetHashCode()
        {
            // This is the usual 17/23 multiply-add combine. The order of the terms affects the
            // result, so keep it stable.
            int hash = 17;
            hash = hash * 23 + _name.GetHashCode();
            hash = hash * 23 + _version.GetHashCode();
            hash = hash * 23 + _publisher.GetHashCode();
            return hash;
        }

        /// <summary>
        /// Returns a string that represents the current object.
        /// </summary>
        /// <returns>A string that represents the current object.</returns>
        public override string ToString()
        {
            return $"{Name} ({Version})";
        }

        private void OnPropertyChanged()
        {
            // The identity itself is passed as the sender, so one handler can serve several
            // identities.
            Changed?.Invoke(this);
        }

        /// <summary>
        /// Reads properties into the <see cref="ProjectIdentity"/> class.
        /// </summary>
        /// <param name="reader">The <see cref="IReader"/> to be read.</param>
        public void Read(IReader reader)
        {
            // Name and version are read unconditionally. Every key after them is optional and
            // keeps its current value when it is absent.
            _name = reader.ReadString("name");
            _version = reader.Read<ProjectVersion>("version");

            // A stored publisher without an email fails IsValid and is ignored, leaving the
            // current publisher in place.
            if (reader.TryRead<PublisherIdentity>("publisher", out var publisher) && publisher.IsValid)
            {
                _publisher = publisher;
            }

            if (reader.TryReadString("description", out var description))
            {
                _description = description;
            }

            if (reader.TryReadString("copyright", out var copyright))
            {
                _copyright = copyright;
            }

            if (reader.TryReadString("license", out var license))
            {
                _license = license;
            }
            
            if (reader.TryReadUri("url", out var url))
            {
                _url = url;
            }
            
            // An image is applied only when the key is present; otherwise the existing image
            // stays.
            if(reader.TryRead<ImageSet>("image", out var image))
            {
                _image = image;
            }
        }

        /// <summary>
        /// Writes properties from the <see cref="ProjectIdentity"/> class.
        /// </summary>
        /// <param name="writer">The <see cref="IWriter"/> to be written.</param>
        public void Write(IWriter writer)
        {
            // Name and version are always written, matching Read, which expects both.
            writer.WriteString("name", _name);
            writer.Write("version", _version);

            // Only a publisher with an email is saved, so an empty publisher produces no key.
            if (Publisher != null && _publisher.IsValid)
            {
                writer.Write("publisher", _publisher);
            }

            // Optional text is written only when it has visible content, so a whitespace-only
            // value is not saved.
            if (!string.IsNullOrWhiteSpace(_description))
            {
                writer.WriteString("description", _description);
            }

            if (!string.IsNullOrWhiteSpace(_copyright))
            {
                writer.WriteString("copyright", _copyright);
            }

            if (!string.IsNullOrWhiteSpace(_license))
            {
                writer.WriteString("license", _license);
            }

            if (_url != null && !_url.Equals(StorageExtensions.EmptyUri))
            {
                writer.WriteUri("url", _url);
            }

            // An image set that holds no image is not written, so a reload keeps ImageSet.Empty.
            if(_image.HasImage)
            {
                writer.Write("image", _image);
            }
        }
    }
}
