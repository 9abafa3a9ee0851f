/*
 * Keeps measures in a dictionary keyed by identity, seeded from one static array of eight built-in
 * instances, so every registry shares those same objects. Register adds further measures and
 * rejects duplicate identities, while each filter goes through GetQueryReg and returns a registry
 * holding only the matching measures.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.Runtime.Code.Execution.Profiling.Measures;
using Rhino.Runtime.Code.Registry;

namespace Rhino.Runtime.Code.Execution.Profiling
{
  /// <summary>
  /// The measure registry.
  /// </summary>
  public sealed class MeasureRegistry : SimpleRegistry<IMeasure, MeasureIdentity, MeasureSpec, MeasureRegistry>
  {
    /// <inheritdoc />
    public MeasureRegistry()
    {
      // Seeding uses the indexer, so a repeated built-in Id would replace the earlier entry rather
      // than throw.
      for (int i = 0; i < s_builtinMeasures.Length; i++)
      {
        var builtin = s_builtinMeasures[i];
        m_registry[builtin.Id] = builtin;
      }
    }

    /// <summary>
    /// Built in measures that are provided with the code assembly.
    /// </summary>
    public IEnumerable<IMeasure> BuiltinMeasures => s_builtinMeasures;

    /// <inheritdoc />
    public override void Register(IMeasure measure)
    {
      // The check runs before any change, so a rejected measure leaves the dictionary, the log and
      // the Registered handlers untouched.
      if (m_registry.ContainsKey(measure.Id))
      {
        throw new AlreadyRegisteredException($"Measure with id {measure.Id} is already registered");
      }

      m_registry[measure.Id] = measure;
      var information = $"Measure Registered: {measure.Id}";
      RhinoCode.Logger.Info(information);
      OnRegistered(measure);
    }

    #region Private Functions

    private MeasureRegistry GetQueryReg()
    {
      var self = this;
      // A root registry stays intact because queries get a fresh registry; any other registry is
      // reused and its dictionary replaced, so filtering a query result narrows that same
      // instance.
      if (m_isRoot)
      {
        self = new MeasureRegistry();
      }

      return self;
    }

    #endregion

    #region Public Functions

    /// <inheritdoc />
    public override MeasureRegistry WherePasses(MeasureSpec measureSpec)
    {
      if (measureSpec == null)
      {
        throw new ArgumentNullException(nameof(measureSpec));
      }

      var reg = GetQueryReg();
      reg.m_registry =
        m_registry.Values.Where(m => measureSpec.Matches(m.Id)).ToDictionary(s => s.Id, s => s);

      return reg;
    }

    /// <inheritdoc />
    public override MeasureRegistry WherePasses(Func<IMeasure, bool> filter)
    {
      if (filter == null)
      {
        throw new ArgumentNullException(nameof(filter));
      }

      var reg = GetQueryReg();
      reg.m_registry = m_registry.Values.Where(m => filter(m)).ToDictionary(s => s.Id, s => s);

      return reg;
    }

    /// <inheritdoc />
    public override MeasureRegistry OfType<T>()
    {
      var reg = GetQueryReg();
      reg.m_registry = m_registry.Values.Where(q => q is T).ToDictionary(s => s.Id, s => s);

      return reg;
    }

    public IMeasure Get<T>()
    {
      // Gives null when no measure is of type T; when several are, which one comes first depends
      // on dictionary order.
      return OfType<T>().FirstOrDefault();
    }

    #endregion

    #region Fields

    private static readonly IMeasure[] s_builtinMeasures =
    {
      new ContextMeasure(),
      new MemoryUseMeasure(),
      new RunMeasure(),
      new SourceMeasure(),
      new SourceLineMeasure(),
      new ThreadMeasure(),
      new TimeStampMeasure(),
      new TraceEventMeasure()
    };
    #endregion
  }
}
