using System;
using System.Collections.Generic;
using System.Linq;

using GH_IO.Serialization;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;

namespace IOComponents
{
  /// <summary>
  /// Base of the components whose parameters are declared in tables. Every parameter the component
  /// can show is described once, in order, by a <see cref="ParamDefinition"/>; the relevance of a
  /// definition tells whether the parameter is shown on a new component. The others can be added
  /// through the zoomable parameter interface and are put back at their place in the table.
  /// Inputs and outputs are read and written by name, so a parameter the user removed simply gives
  /// its default value, or is not computed.
  /// </summary>
  public abstract class ZuiComponent : GH_Component, IGH_VariableParameterComponent
  {
    protected ZuiComponent(string name, string nickname, string description, string category, string subCategory)
      : base(name, nickname, description, category, subCategory) { }

    #region Definitions
    /// <summary>
    /// How much a parameter matters to the component.
    /// </summary>
    public enum ParamRelevance
    {
      /// <summary>Always present; it cannot be removed.</summary>
      Binding,
      /// <summary>Present on a new component.</summary>
      Primary,
      /// <summary>Not present on a new component; it can be added.</summary>
      Secondary,
      Tertiary,
      Quarternary,
      Occasional,
      Default = Primary,
    }

    /// <summary>
    /// One parameter of the table: a template, twinned each time the parameter is added, its
    /// relevance, and a value the component may attach to it.
    /// </summary>
    public class ParamDefinition
    {
      public readonly IGH_Param Param;
      public readonly ParamRelevance Relevance;
      public readonly object Tag;

      public ParamDefinition(IGH_Param into, ParamRelevance relevance = ParamRelevance.Default, object tag = null)
      {
        Param = into;
        Relevance = relevance;
        Tag = tag;
      }

      public string Name => Param.Name;
    }

    protected abstract ParamDefinition[] Inputs { get; }
    protected abstract ParamDefinition[] Outputs { get; }

    ParamDefinition[] Definitions(GH_ParameterSide side) => side == GH_ParameterSide.Input ? Inputs : Outputs;
    List<IGH_Param> Present(GH_ParameterSide side) => side == GH_ParameterSide.Input ? Params.Input : Params.Output;

    /// <summary>
    /// Index of the definition named <paramref name="name"/>, or -1.
    /// </summary>
    protected static int IndexOf(ParamDefinition[] definitions, string name)
    {
      for (int i = 0; i < definitions.Length; i++)
        if (definitions[i].Param.Name == name)
          return i;
      return -1;
    }

    /// <summary>
    /// A new parameter of the same type and settings as <paramref name="param"/>, with its own
    /// instance id. The settings travel through an archive, as when an object is copied.
    /// </summary>
    public static IGH_Param CreateTwin(IGH_Param param)
    {
      var twin = (IGH_Param) Activator.CreateInstance(param.GetType());
      var chunk = new GH_LooseChunk("Parameter");
      param.Write(chunk);
      twin.Read(chunk);
      // Whether a parameter is optional is kept by the component, not by the parameter's archive.
      twin.Optional = param.Optional;
      twin.NewInstanceGuid();
      return twin;
    }
    #endregion

    #region Registration
    protected override void RegisterInputParams(GH_InputParamManager manager)
    {
      foreach (var definition in Inputs)
        if (definition.Relevance <= ParamRelevance.Primary)
          manager.AddParameter(CreateTwin(definition.Param));
    }

    protected override void RegisterOutputParams(GH_OutputParamManager manager)
    {
      foreach (var definition in Outputs)
        if (definition.Relevance <= ParamRelevance.Primary)
          manager.AddParameter(CreateTwin(definition.Param));
    }
    #endregion

    #region IGH_VariableParameterComponent
    /// <summary>
    /// The first definition that belongs between the parameters at <paramref name="index"/> - 1
    /// and <paramref name="index"/> and is not present, or -1.
    /// </summary>
    int MissingDefinitionAt(GH_ParameterSide side, int index)
    {
      var definitions = Definitions(side);
      var present = Present(side);
      if (index < 0 || index > present.Count) return -1;

      int from = index > 0 ? IndexOf(definitions, present[index - 1].Name) + 1 : 0;
      int to = index < present.Count ? IndexOf(definitions, present[index].Name) : definitions.Length;
      if (from < 0 || to < 0) return -1;

      for (int d = from; d < to; d++)
        if (!present.Any(x => x.Name == definitions[d].Param.Name))
          return d;

      return -1;
    }

    public virtual bool CanInsertParameter(GH_ParameterSide side, int index) => MissingDefinitionAt(side, index) >= 0;

    public virtual bool CanRemoveParameter(GH_ParameterSide side, int index)
    {
      var present = Present(side);
      if (index < 0 || index >= present.Count) return false;

      int d = IndexOf(Definitions(side), present[index].Name);
      return d < 0 || Definitions(side)[d].Relevance != ParamRelevance.Binding;
    }

    public virtual IGH_Param CreateParameter(GH_ParameterSide side, int index)
    {
      int d = MissingDefinitionAt(side, index);
      return d >= 0 ? CreateTwin(Definitions(side)[d].Param) : null;
    }

    public virtual bool DestroyParameter(GH_ParameterSide side, int index) => CanRemoveParameter(side, index);

    /// <summary>
    /// Inputs read back from an archive (a saved document, a copy) take whether they are optional
    /// from their definition, as <see cref="CreateTwin"/> does.
    /// </summary>
    public virtual void VariableParameterMaintenance()
    {
      var inputs = Inputs;
      foreach (var param in Params.Input)
        if (IndexOf(inputs, param.Name) is int d && d >= 0) param.Optional = inputs[d].Param.Optional;
    }
    #endregion

    /// <summary>The input named <paramref name="name"/> when it is present and of type T, else null.</summary>
    protected static T Input<T>(GH_ComponentParamServer parameters, string name) where T : class, IGH_Param
      => parameters.Input.FirstOrDefault(x => x.Name == name) as T;

    #region Top level
    /// <summary>
    /// The object at the top of this component's attributes (the component itself unless it is
    /// nested in another object's attributes).
    /// </summary>
    protected IGH_ActiveObject TopLevelObject => Attributes?.GetTopLevel?.DocObject as IGH_ActiveObject ?? this;

    /// <summary>Expires the solution of the top level object.</summary>
    protected void ExpireTopSolution(bool recompute) => TopLevelObject.ExpireSolution(recompute);
    #endregion

    #region Data access
    /// <summary>
    /// Reads the input named <paramref name="name"/>. An input that is not present, or that holds
    /// no data, gives null. False when the data could not be read. Values of a structure type are
    /// read as nullable values.
    /// </summary>
    protected bool TryGetData<T>(IGH_DataAccess DA, string name, out T value) where T : class
    {
      value = default;
      int index = Params.IndexOfInputParam(name);
      if (index < 0) return true;
      if (Params.Input[index].VolatileData.IsEmpty) return true;

      T data = default;
      if (!DA.GetData(index, ref data)) return false;
      value = data;
      return true;
    }

    /// <inheritdoc cref="TryGetData{T}(IGH_DataAccess, string, out T)"/>
    /// <remarks>Enumerations are read from integers.</remarks>
    protected bool TryGetData<T>(IGH_DataAccess DA, string name, out T? value) where T : struct
    {
      value = default;
      int index = Params.IndexOfInputParam(name);
      if (index < 0) return true;
      if (Params.Input[index].VolatileData.IsEmpty) return true;

      if (typeof(T).IsEnum)
      {
        int number = default;
        if (!DA.GetData(index, ref number)) return false;
        value = (T) Enum.ToObject(typeof(T), number);
        return true;
      }

      T data = default;
      if (!DA.GetData(index, ref data)) return false;
      value = data;
      return true;
    }

    /// <summary>
    /// True when one of the values read is set.
    /// </summary>
    protected static bool AnyHasValue(params object[] values) => values.Any(x => x is object);

    /// <summary>
    /// Reads the list input named <paramref name="name"/>. An input that is not present gives
    /// null; items that are not set are kept as default values, so indices stay aligned.
    /// </summary>
    protected bool TryGetDataList<T>(IGH_DataAccess DA, string name, out T[] list)
    {
      list = default;
      int index = Params.IndexOfInputParam(name);
      if (index < 0) return true;
      if (!ReadList(DA, index, out List<T> items)) return Params.Input[index].VolatileData.IsEmpty;
      list = items.ToArray();
      return true;
    }

    /// <inheritdoc cref="TryGetDataList{T}(IGH_DataAccess, string, out T[])"/>
    /// <param name="asList">Only sets this form apart from the array form where a call says <c>out var</c>.</param>
    protected bool TryGetDataList<T>(IGH_DataAccess DA, string name, out List<T> list, bool asList = true)
    {
      list = default;
      int index = Params.IndexOfInputParam(name);
      if (index < 0) return true;
      if (!ReadList(DA, index, out List<T> items)) return Params.Input[index].VolatileData.IsEmpty;
      list = items;
      return true;
    }

    /// <summary>
    /// Reads the list input named <paramref name="name"/>. False, with no list, when the input is
    /// not present or its data could not be read.
    /// </summary>
    protected bool GetDataList<T>(IGH_DataAccess DA, string name, out List<T> list)
    {
      list = null;
      int index = Params.IndexOfInputParam(name);
      return index >= 0 && ReadList(DA, index, out list);
    }

    /// <inheritdoc cref="GetDataList{T}(IGH_DataAccess, string, out List{T})"/>
    /// <param name="asArray">Only sets this form apart from the list form where a call says <c>out var</c>.</param>
    protected bool GetDataList<T>(IGH_DataAccess DA, string name, out T[] list, bool asArray = true)
    {
      list = null;
      int index = Params.IndexOfInputParam(name);
      if (index < 0 || !ReadList(DA, index, out List<T> items)) return false;
      list = items.ToArray();
      return true;
    }

    /// <summary>
    /// The items of input <paramref name="index"/>; nullable item types are read as their
    /// underlying type, with null for items that are not set or do not convert.
    /// </summary>
    static bool ReadList<T>(IGH_DataAccess DA, int index, out List<T> list)
    {
      list = null;
      if (Nullable.GetUnderlyingType(typeof(T)) is Type underlying)
      {
        var args = new object[] { DA, index, null };
        bool got = (bool) GetNullableListMethod.MakeGenericMethod(underlying).Invoke(null, args);
        list = ((System.Collections.IEnumerable) args[2])?.Cast<T>().ToList();
        return got;
      }

      var items = new List<T>();
      if (!DA.GetDataList(index, items)) return false;
      list = items;
      return true;
    }

    static readonly System.Reflection.MethodInfo GetNullableListMethod =
      typeof(ZuiComponent).GetMethod(nameof(GetNullableList), System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static);

    static bool GetNullableList<U>(IGH_DataAccess DA, int index, out List<U?> list) where U : struct
    {
      list = null;
      var goo = new List<Grasshopper.Kernel.Types.IGH_Goo>();
      if (!DA.GetDataList(index, goo)) return false;

      list = new List<U?>(goo.Count);
      foreach (var item in goo)
      {
        U value = default;
        if (item is object && item.CastTo(out value)) list.Add(value);
        else list.Add(null);
      }
      return true;
    }

    /// <summary>
    /// Writes the output named <paramref name="name"/>. The value is computed only when the output
    /// is present.
    /// </summary>
    /// <remarks>Enumerations are written as integers.</remarks>
    protected bool TrySetData<T>(IGH_DataAccess DA, string name, Func<T> value)
    {
      int index = Params.IndexOfOutputParam(name);
      if (index < 0) return false;
      object data = value();
      if (data is Enum enumeration) data = Convert.ToInt32(enumeration);
      return DA.SetData(index, data);
    }

    /// <inheritdoc cref="TrySetData{T}(IGH_DataAccess, string, Func{T})"/>
    protected bool TrySetDataList<T>(IGH_DataAccess DA, string name, Func<IEnumerable<T>> list)
    {
      int index = Params.IndexOfOutputParam(name);
      if (index < 0) return false;
      return DA.SetDataList(index, list());
    }

    /// <summary>
    /// Writes the output named <paramref name="name"/> as a tree: one branch a list, on the paths
    /// {iteration;0}, {iteration;1}... The branches are computed only when the output is present.
    /// </summary>
    protected bool TrySetDataTree<T>(IGH_DataAccess DA, string name, Func<IEnumerable<IEnumerable<T>>> branches)
    {
      int index = Params.IndexOfOutputParam(name);
      if (index < 0) return false;

      var tree = new Grasshopper.DataTree<T>();
      int branch = 0;
      foreach (var items in branches() ?? Enumerable.Empty<IEnumerable<T>>())
        tree.AddRange(items ?? Enumerable.Empty<T>(), new Grasshopper.Kernel.Data.GH_Path(DA.Iteration, branch++));
      return DA.SetDataTree(index, tree);
    }

    /// <summary>
    /// Writes the output named <paramref name="name"/> as the given tree, on its own paths.
    /// The tree is computed only when the output is present.
    /// </summary>
    protected bool TrySetDataTree<T>(IGH_DataAccess DA, string name, Func<Grasshopper.Kernel.Data.GH_Structure<T>> tree) where T : Grasshopper.Kernel.Types.IGH_Goo
    {
      int index = Params.IndexOfOutputParam(name);
      if (index < 0) return false;
      return DA.SetDataTree(index, tree());
    }

    /// <summary>
    /// True when the number parameter shows angles in degrees.
    /// </summary>
    static bool UsesDegrees(IGH_Param param) => param is Param_Number number && number.AngleParameter && number.UseDegrees;

    /// <summary>
    /// Reads an angle input in radians, whatever unit its parameter shows.
    /// </summary>
    protected bool TryGetRadians(IGH_DataAccess DA, string name, out double? value)
    {
      if (!TryGetData(DA, name, out value)) return false;
      int index = Params.IndexOfInputParam(name);
      if (value is double v && index >= 0 && UsesDegrees(Params.Input[index]))
        value = Rhino.RhinoMath.ToRadians(v);
      return true;
    }

    /// <summary>
    /// Reads an angle input in degrees, whatever unit its parameter shows.
    /// </summary>
    protected bool TryGetDegrees(IGH_DataAccess DA, string name, out double? value)
    {
      if (!TryGetData(DA, name, out value)) return false;
      int index = Params.IndexOfInputParam(name);
      if (value is double v && index >= 0 && !UsesDegrees(Params.Input[index]))
        value = Rhino.RhinoMath.ToDegrees(v);
      return true;
    }

    /// <summary>
    /// Writes an angle given in radians in the unit its output parameter shows.
    /// </summary>
    protected bool TrySetRadians(IGH_DataAccess DA, string name, Func<double?> radians)
    {
      int index = Params.IndexOfOutputParam(name);
      if (index < 0) return false;
      var value = radians();
      if (value is double v && UsesDegrees(Params.Output[index])) value = Rhino.RhinoMath.ToDegrees(v);
      return DA.SetData(index, value);
    }

    /// <summary>
    /// Writes an angle given in degrees in the unit its output parameter shows.
    /// </summary>
    protected bool TrySetDegrees(IGH_DataAccess DA, string name, Func<double?> degrees)
    {
      int index = Params.IndexOfOutputParam(name);
      if (index < 0) return false;
      var value = degrees();
      if (value is double v && !UsesDegrees(Params.Output[index])) value = Rhino.RhinoMath.ToRadians(v);
      return DA.SetData(index, value);
    }
    #endregion
  }
}
