/*
 * Keeps locally registered parameter value converters keyed by their identity and merges them with
 * the converters supplied by the runtime's platforms. Query lists platform converters first and
 * local ones after. The filtering methods build new registries either from that stream or from the
 * local entries plus the converters of the selected platforms.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.Runtime.Code.Platform;
using Rhino.Runtime.Code.Registry;

namespace Rhino.Runtime.Code.Execution
{
  public sealed class ParamConverterRegistry : SimpleRegistry<IParamValueConverter, ParamConverterIdentity, ParamConverterSpec, ParamConverterRegistry>
  {
    public ParamConverterRegistry()
    {

    }

    private ParamConverterRegistry(IDictionary<ParamConverterIdentity, IParamValueConverter> registry) : base(registry)
    {
    }
    

    public override void Register(IParamValueConverter converter)
    {
      // The duplicate check covers only local registrations, so a converter that a platform also
      // supplies can still be registered here.
      if (m_registry.ContainsKey(converter.Id))
        throw new AlreadyRegisteredException($"Converter with id {converter.Id} is already registered");

      m_registry[converter.Id] = converter;
      RhinoCode.Logger.Info($"Converter Registered: {converter.Id}");

      OnRegistered(converter);
    }

    public override IEnumerable<IParamValueConverter> Query()
    {
      foreach (var p in RhinoCode.Platforms.WherePasses(PlatformSpec.Any))
      {
        foreach (var con in p.GetConverters())
          yield return con;
      }

      foreach (var con in m_registry.Values)
        yield return con;
    }

    public override ParamConverterRegistry WherePasses(ParamConverterSpec paramConverterSpec)
    {
      if (paramConverterSpec is null)
        throw new ArgumentNullException(nameof(paramConverterSpec));
      return WherePasses(q => paramConverterSpec.Matches(q.Id));
    }

    public override ParamConverterRegistry WherePasses(Func<IParamValueConverter, bool> predicate)
    {
      if (predicate is null)
        throw new ArgumentNullException(nameof(predicate));

      // Query can yield the same id twice, for example once from a platform and once locally;
      // the first one in Query order is kept.
      return new ParamConverterRegistry(Query().Where(q => predicate(q)).GroupBy(s => s.Id).ToDictionary(g => g.Key, g => g.First()));
    }

    public override ParamConverterRegistry OfType<T>()
    {
      return WherePasses(q => q is T);
    }

    public ParamConverterRegistry OfAnyPlaform()
    {
      return OfPlaform(PlatformSpec.Any);
    }

    public ParamConverterRegistry OfPlaform(PlatformSpec platformSpec)
    {
      // Local converters are copied first, and platform converters are added only under ids not
      // yet present, so here a local converter wins over a platform one with the same id, the
      // reverse of WherePasses.
      var registry = new ParamConverterRegistry(m_registry.Values.ToDictionary(s => s.Id));
      foreach (var p in RhinoCode.Platforms.WherePasses(platformSpec))
      {
        foreach (var con in p.GetConverters())
        {
          if (!registry.m_registry.ContainsKey(con.Id))
            registry.m_registry[con.Id] = con;
        }
      }
      return registry;
    }
    
    public bool TryGetConverter(Guid id, out IParamValueConverter converter)
    {
      converter = null;
      foreach (var c in Query())
      {
        // Matches on the Guid alone, ignoring name and taxonomy, and returns the first hit in
        // Query order, where platform converters come before local ones.
        if(c.Id.Id == id)
        {
          converter = c;
          return true;
        }
      }
      return false;
    }

    public bool TryGetConverter(ParamConverterIdentity id, out IParamValueConverter converter)
    {
      converter = null;
      // Searches platform converters only; converters added through Register are not found by this
      // overload.
      foreach (var p in RhinoCode.Platforms.Query())
      {
        foreach (var con in p.GetConverters())
        {
          if (con.Id == id)
          {
            converter = con;
            return true;
          }
        }
      }
      return false;
    }

  }
}
