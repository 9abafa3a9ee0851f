using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.DocObjects;

namespace Commands.UI
{
  /// <summary>
  /// A block definition as the lists that offer blocks show it (the Insert dialog's block list, the
  /// annotation styles' arrowhead blocks): its name and id.
  /// </summary>
  class InsertInstanceOptions
  {
    public InsertInstanceOptions(InstanceDefinition definition)
    {
      InstanceDefinition = definition;
      Name = definition.Name;
      Id = definition.Id;
      Index = definition.Index;
    }

    public InstanceDefinition InstanceDefinition { get; }
    public string Name { get; }
    public Guid Id { get; }
    public int Index { get; }

    public override string ToString() => Name;

    /// <summary>The document's block definitions that are not deleted, sorted by name.</summary>
    public static IList<InsertInstanceOptions> FromDocument(RhinoDoc doc)
    {
      return doc.InstanceDefinitions
        .Where(definition => definition != null && !definition.IsDeleted)
        .OrderBy(definition => definition.Name, StringComparer.OrdinalIgnoreCase)
        .Select(definition => new InsertInstanceOptions(definition))
        .ToList();
    }
  }
}
