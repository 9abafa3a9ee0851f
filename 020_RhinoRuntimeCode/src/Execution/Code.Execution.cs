/*
 * Holds the shared contract for running code: build kinds, conversion and caching policies, and
 * enums describing execution events, frames, slots and values. It also declares interfaces for
 * tracers, parameters, value converters and path lookup. A tracer is attached with a Guid and is
 * fed frames within context groups and contexts. A parameter value set stores values by name or
 * Param, pairs each value with a converter, and converts or marshals values against a Code under a
 * ConvertPolicy.
 */
using System;
using System.Collections.Generic;
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Display;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Text;
using Rhino.Runtime.Code.Inspection;
using Rhino.Runtime.Code.Execution.Debugging;
using Rhino.Runtime.Code.Execution.Profiling;
using Rhino.Runtime.Code.Serialization;

#pragma warning disable CS1591, CS1572, CS1573

namespace Rhino.Runtime.Code.Execution
{
  public delegate void ExecTracerEventHandler(IExecTracer tracer);
  public delegate void ExecTracerAttachedEventHandler(Guid id, IExecTracer tracer);
  public delegate void CompileReferenceSetEventHandler(CompileReference reference, CompileReferenceSetEventArgs args);

  /// <summary>
  /// Run, Debug and Profile are 0, 1 and 2, and None is -1; every other member is an alias. So
  /// BuildKind.Release == BuildKind.Run holds, and ToString on a shared value may print any of its
  /// names.
  /// </summary>
  public enum BuildKind
  {
    [EnumValueName("run")] Run,
    [EnumValueName("debug")] Debug,
    [EnumValueName("profile")] Profile,

    // Names older callers use for the same kinds.
    [EnumValueName("none")] None = -1,
    NotSet = None,
    Standard = Run,
    Release = Run,
    Compile = Run,
  }

  public enum ConvertDirection { Incoming, Outgoing }

  /// <summary>
  /// The combined members are computed from the bits below: ConvertAndMarshByLanguage is 1|2 = 3,
  /// ConvertAndMarsh is 1|4 = 5, and Skip is 0. Test a single bit with (policy &amp;
  /// ConvertPolicy.Marsh) != 0.
  /// </summary>
  public enum ConvertPolicy
  {
    ConvertAndMarshByLanguage = Convert | MarshByLanguage,
    ConvertAndMarsh = Convert | Marsh,
    Convert = 1,
    MarshByLanguage = 2,
    Marsh = 4,
    Skip = 0
  }

  public enum CachePolicy { NeverCache, CacheUniqueBuild, CacheUnique };

  public enum ExecEvent { Empty, Call, Line, Return, Exception };

  public enum ExecExpressionTokenKind { Element, Member, Callable };

  public enum ExecFrameStackState { Empty, HasFrames, Returning, Errored };

  /// <summary>
  /// Values are powers of two, so accesses can be combined, e.g. Static | ReadOnly is 3; Default is
  /// 0.
  /// </summary>
  public enum ExecSlotAccess { Default = 0, Static = 1, ReadOnly = 2, Private = 4 }

  public enum ExecSlotKind
  {
    ModuleSlot,
    FrameSlot,
    Element,
    MemberField,
    MemberProperty
  };

  public enum ExecValueKind { OK, None, Missing, Errored };

  public enum ExecuteTraceLineKind
  {
    Exception,
    SourceLink,
    SourceLinkCore,
    Source,
    Text
  };

  public enum ResetStreamPolicy
  {
    ResetToPlatformStream,
    ResetToStandardStream,
    ResetToPreviousStream
  };

  public enum TracerState { Attached, Detached };

  public interface IContextTracker
  {
    bool HasContext { get; }
    ContextIdentity CurrentContextId { get; }
  }

  /// <summary>
  /// Attach takes a Guid, and Attached passes a Guid together with the tracer to handlers. The
  /// context group, context and frame methods mirror the same methods on IProfileDataStream.
  /// </summary>
  public interface IExecTracer
  {
    event ExecTracerAttachedEventHandler Attached;
    event ExecTracerEventHandler Detached;

    bool CanTrace { get; }
    TracerState TracerState { get; }

    void Attach(Guid id);
    void Detach();

    void Trace(ExecFrame frame);
    void BeginContextGroup(ContextIdentity context);
    void BeginContext(ContextIdentity context);
    void EndContext(ContextIdentity context);
  }

  public interface IParamSet
  {
    ConvertDirection Direction { get; }

    IEnumerable<Param> Parameters { get; }
    bool HasParams { get; }
    int Count { get; }

    bool Contains(string paramId);
    bool TryGet(string paramId, out Param param);
    IEnumerable<Param> Except(IParamSet paramSet);

    string Signature { get; }
  }

  public interface IParamValueCollectionConverter
    : IParamValueConverter
  {
    ParamType ElementType { get; }
  }
  public interface IParamValueConverter
  {
    ParamConverterIdentity Id { get; }

    ParamType TargetType { get; }
    bool Cast(ConvertDirection direction, object data, out object target);

    ImageSet Image { get; }
    string Category { get; }
    string Description { get; }
    string TypeName { get; }
  }

  /// <summary>
  /// Each accessor exists in a name form and a Param form, and each non-Try call has a Try
  /// counterpart that reports success as a bool.
  /// </summary>
  public interface IParamValueSet
  {
    ConvertPolicy ConvertPolicy { get; set; }
    bool ResetOnConvertError { get; set; }

    IEnumerable<string> Parameters { get; }

    bool Contains(string name);
    bool Contains(Param param);

    object Get(string name);
    object Get(Param param);
    bool TryGet(string name, out object value);
    bool TryGet(Param param, out object value);

    TValue Get<TValue>(string name);
    TValue Get<TValue>(Param param);
    bool TryGet<TValue>(string name, out TValue value);
    bool TryGet<TValue>(Param param, out TValue value);

    void Set(string name);
    void Set(Param param);
    void Set(string name, object value, bool canMarsh, bool canReset);
    void Set(Param param, object value, bool canMarsh, bool canReset);
    bool TrySet(string name, object value, bool canMarsh, bool canReset);
    bool TrySet(Param param, object value, bool canMarsh, bool canReset);

    IParamValueConverter GetConverter(string name);
    IParamValueConverter GetConverter(Param param);
    bool TryGetConverter(string name, out IParamValueConverter converter);
    bool TryGetConverter(Param param, out IParamValueConverter converter);
    bool TryGetConverter<TConverter>(string name, out TConverter converter);
    bool TryGetConverter<TConverter>(Param param, out TConverter converter);

    void SetConverter(string name, IParamValueConverter converter);
    void SetConverter(Param param, IParamValueConverter converter);
    bool TrySetConverter(string name, IParamValueConverter converter);
    bool TrySetConverter(Param param, IParamValueConverter converter);

    void ConvertAndMarsh(Code code);
    /// <summary>
    /// This overload takes an explicit policy, while Convert() and ConvertAndMarsh(Code) take none;
    /// the settable ConvertPolicy property holds a policy for the set.
    /// </summary>
    void Convert(ConvertPolicy policy, Code code);
    void Convert();
    void Marsh(Code code);

    void Reset();
    void ResetValue(string name);
    void ResetValue(Param param);
    bool TryResetValue(string name);
    bool TryResetValue(Param param);
    void ResetValues();
  }

  /// <summary>
  /// Else takes another resolver and returns a resolver, so resolvers chain as a.Else(b).Else(c).
  /// </summary>
  public interface IPathResolver
  {
    bool TryGet(string key, out string value);
    IPathResolver Else(IPathResolver next);
  }
}
#pragma warning restore CS1591, CS1572, CS1573
