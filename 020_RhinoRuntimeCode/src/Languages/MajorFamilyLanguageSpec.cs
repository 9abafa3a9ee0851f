using Rhino.Runtime.Code.Registry;

namespace Rhino.Runtime.Code.Languages
{
    /// <summary>
    /// A stateful, simple version specification that requires (or recognizes) a 
    /// specified taxon and major family. Unlike a general <see cref="LanguageSpec"/>, 
    /// does not match a major of "wild" not to be confused with patch "wild".
    /// </summary>
    public class MajorFamilyLanguageSpec : LanguageSpec
    {
        /// <summary>
        /// Major version required of candidates; the taxon check is left to the base wildcard spec.
        /// </summary>
        protected int m_major;
        /// <summary>
        /// Base spec wildcards both version fields, so base.Matches compares family alone.
        /// </summary>
        public MajorFamilyLanguageSpec(string family, int major) : base($"*.*.{family}")
            => m_major = major;
        public override bool Matches(RegistrySpec other)
        {
            if (base.Matches(other))
            {
                // Non-language specs pass on the family match alone.
                if (other is not LanguageSpec otherL)
                    return true;
                // A candidate major of zero or below is treated as wild and rejected, so
                // only a concrete matching major is accepted.
                return otherL.Version.Major > 0 && otherL.Version.Major == m_major;
            }
            return false;
        }
        public override bool Equals(RegistrySpec other)
        {
            // Two such specs are equal only when taxon and major both match; other spec types fall
            // back to base equality.
            if (other is MajorFamilyLanguageSpec specific)
                return Taxon.Equals(specific.Taxon) && m_major == specific.m_major;
            return base.Equals(other);
        }
    }

}
