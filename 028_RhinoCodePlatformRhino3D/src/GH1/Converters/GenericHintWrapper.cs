/*
 * Adapts a Grasshopper type hint into a parameter value converter. The constructor creates the
 * hint, takes the identity's id and name from it when none are given, and reads the icon and
 * description from a new instance of the parameter type. Conversion is handed to the hint's Cast,
 * except that outgoing nulls pass through unchanged. CanExpand reports false for any data.
 */
using System;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;

using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Display;
using Rhino.Runtime.Code.Execution;

namespace RhinoCodePlatform.Rhino3D.GH1.Converters
{
  public interface IGeometryConverter : IParamValueConverter
  {
    bool CanExpand(object data);
  }

  public abstract class GenericHintWrapper<THint, TParam, TType> : IGeometryConverter 
    where THint : IGH_TypeHint, new()
    where TParam : IGH_Param, new()
  {
    private readonly THint _hint;

    public ParamConverterIdentity Id { get; }


    public ImageSet Image { get; }

    public GenericHintWrapper(string category, Guid id = default, string name = null, string family ="rhino", string icon = null)
    {
      _hint = new THint();
      // An id equal to default(Guid) or a null or empty name falls back to the hint's HintID or
      // TypeName.
      if (id == default) id = _hint.HintID;
      if (string.IsNullOrEmpty(name)) name = _hint.TypeName;
      // The family forms the identity suffix, so "rhino" gives "teltera.gh1.rhino".
      Id = new ParamConverterIdentity(id, name, "teltera.gh1." + family);

      var param = new TParam();
      Category = category;
      Image = ConverterUtils.GetParamImage(param, icon);
      Description = ConverterUtils.GetParamDescription(param);

      TargetType = new ParamType(typeof(TType));
      TypeName = TargetType.Name;
    }

    public ParamType TargetType { get; }

    public bool UseDefaultWhenNull { get; set; }

    public bool CanExpand(object data) => false;

    public string Category { get; }

    public string Description { get; }

    public string TypeName { get; protected set; }

    public bool Cast(ConvertDirection direction, object data, out object target)
    {
      // An outgoing null succeeds as null, but an incoming null still goes to the hint, and the
      // hint's result decides success.
      if (data == null && direction == ConvertDirection.Outgoing)
      {
        target = data;
        return true;
      }

      target = null;
      return _hint.Cast(data, ref target);
    }
  }
}
