using System;
using System.Collections.Generic;
using System.Linq;

using Rhino.Runtime.Code.Collections;
using Rhino.Runtime.Code.Extensions;
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Languages
{
  /// <summary>
  /// A multi-language spec. This allows user to specify multiple languages in a single spec.
  /// <para>Contains <see cref="T:Rhino.Runtime.Code.Languages.LanguageSpec" /> instances. The languages in this spec can
  /// match any or all of the languages in the language collection (<see cref="M:Rhino.Runtime.Code.Languages.MultiLanguageSpec.GetSpecs" />),
  /// see <see cref="M:Rhino.Runtime.Code.Languages.MultiLanguageSpec.Matches(Rhino.Runtime.Code.Registry.RegistrySpec)" /> for how this multi-language spec matches other
  /// concrete language specs.</para>
  /// </summary>
  public class MultiLanguageSpec : LanguageSpec
  {
    /// <summary>
    /// Being a set, duplicate specs (by LanguageSpec equality) are kept once, and the order of
    /// enumeration is not the order they were added.
    /// </summary>
    protected HashSet<LanguageSpec> m_specs;

    /// <summary>
    /// The match condition that determines how other <see cref="T:Rhino.Runtime.Code.Registry.RegistrySpec" /> specs match
    /// this spec instance. The available conditions are belonging to the enumeration: <see cref="T:Rhino.Runtime.Code.Languages.MultiLanguageSpecCondition" />. The default
    /// match condition is <see cref="F:Rhino.Runtime.Code.Languages.MultiLanguageSpecCondition.Any" />.
    /// </summary>
    public MultiLanguageSpecCondition Condition { get; } = MultiLanguageSpecCondition.Any;

    /// <summary>Create a multi-language spec instance.</summary>
    [DataConstructor]
    public MultiLanguageSpec()
      : base(LanguageSpec.Any)
    {
      // The inherited taxon and version stay at Any; matching uses only the specs in this set.
      m_specs = new HashSet<LanguageSpec>();
    }

    /// <summary>
    /// Create a multi-language spec instance with a collection of <see cref="T:Rhino.Runtime.Code.Registry.RegistrySpec" /> and an explicit match condition.
    /// The match condition will be used to check whether languages within this spec are compatible with concrete language spec instances.
    /// </summary>
    /// <param name="condition">The match condition</param>
    /// <param name="specs">The specs</param>
    public MultiLanguageSpec(MultiLanguageSpecCondition condition, IEnumerable<LanguageSpec> specs)
      : base(LanguageSpec.Any)
    {
      // If specs is null, the HashSet constructor throws ArgumentNullException.
      m_specs = new HashSet<LanguageSpec>(specs);
      Condition = condition;
    }

    /// <summary>Create a multi-language spec instance with explicit match condition.</summary>
    /// <param name="condition">The match condition</param>
    /// <param name="specs">The specs</param>
    public MultiLanguageSpec(MultiLanguageSpecCondition condition, params LanguageSpec[] specs)
      : base(LanguageSpec.Any)
    {
      m_specs = new HashSet<LanguageSpec>(specs);
      Condition = condition;
    }

    /// <summary>Adds a spec to the set.</summary>
    public void Add(LanguageSpec spec) => m_specs.Add(spec);

    /// <summary>Gets the specs.</summary>
    /// <returns>The specs</returns>
    public IEnumerable<LanguageSpec> GetSpecs()
    {
      return m_specs.AsEnumerable<LanguageSpec>();
    }

    /// <summary>
    /// Checks for the presence of a concrete <see cref="T:Rhino.Runtime.Code.Registry.RegistrySpec" /> in this spec (see <see cref="M:Rhino.Runtime.Code.Registry.RegistrySpec.Matches(Rhino.Runtime.Code.Registry.RegistrySpec)" />).
    /// </summary>
    /// <param name="other">The other spec (a concrete spec instance)</param>
    /// <returns>
    /// <para>
    /// <c>true</c> if the other spec is compatible with this spec (on taxonomic and version levels),
    /// that is, if the other spec matches this language spec, <c>false</c> otherwise.
    /// </para>
    /// </returns>
    public override bool Matches(RegistrySpec other)
    {
      // Anything that is not a LanguageSpec never matches, whatever the condition.
      if (!(other is LanguageSpec spec))
        return false;
      // With an empty set, All returns true for every language spec, while Any returns false.
      return this.Condition == MultiLanguageSpecCondition.All ? m_specs.All<LanguageSpec>(s => s.Matches((RegistrySpec) spec)) : m_specs.Any<LanguageSpec>(s => s.Matches((RegistrySpec) spec));
    }

    /// <summary>Converts this multi-language spec instance to a <c>string</c>.</summary>
    /// <returns>
    /// <para>The string that represents the current multi-language spec.</para>
    /// </returns>
    public override string ToString()
    {
      // Each spec is joined with "|", so an empty set gives an empty string. The order follows set
      // enumeration.
      return string.Join("|", m_specs.Select<LanguageSpec, string>(s => s.ToString()));
    }

    public override void Read(IReader reader)
    {
      // The whole set is replaced by what is read, and duplicates in the stored array collapse to
      // one.
      m_specs = reader.ReadArray<LanguageSpec>("languages").ToHashSet<LanguageSpec>();
    }

    public override void Write(IWriter writer)
    {
      // The "languages" key must stay the same as the one Read uses.
      writer.WriteArray<LanguageSpec>("languages", m_specs);
    }
  }
}
