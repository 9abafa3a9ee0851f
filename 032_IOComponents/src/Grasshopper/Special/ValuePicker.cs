/*
 * Declares a value-set parameter over Grasshopper goo, listed under Params > Input at secondary
 * exposure; its identity is a fixed GUID, and InstantiateT yields an empty GH_ObjectWrapper as the
 * item type.
 */
namespace Grasshopper.Special
{
  using System;
  using Kernel;
  using Kernel.Types;

  public class ValuePicker : ValueSet<IGH_Goo>
  {
    #region Private Members
    private static readonly Guid _ComponentGuid = new Guid("AFB12752-3ACB-4ACF-8102-16982A69CDAE");
    #endregion

    #region Properties

    public override Guid ComponentGuid => _ComponentGuid;

    public override GH_Exposure Exposure => GH_Exposure.secondary;

	public override string TypeName => "Data";
    #endregion

    #region Methods
    protected override IGH_Goo InstantiateT() => new GH_ObjectWrapper();
    #endregion

    #region Constructor
    public ValuePicker() : base("Value Picker", string.Empty, "A value picker for comparable values", "Params", "Input") {}
    #endregion
  }
}
