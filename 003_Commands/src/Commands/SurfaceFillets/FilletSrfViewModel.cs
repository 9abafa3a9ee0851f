/*
 * View model for the fillet surface form: adds a radius to the shared surface fillet state and
 * reports whether the fillet is initialized through a callback supplied by the command.
 */
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Gumball;

namespace Commands.Commands.SurfaceFillets
{
  class FilletSrfViewModel : SurfaceFilletViewModel
  {
    /// <summary>
    /// Callback the command supplies so the form can ask whether the fillet is initialized.
    /// </summary>
    internal delegate bool FilletInitializedCheckFunction();
    double _radius;
    FilletInitializedCheckFunction _filletInitializedCheckFunction;
    public FilletSrfViewModel(double radius, double innerSlider, double tanSlider, int nBlendType, int nDegree, int nRailDegree, bool bTrim, bool bJoin, bool bExtend, bool bContinueAcrossFaces, bool bZebra, FilletInitializedCheckFunction filletInitializedCheckFunction)
      : base(innerSlider, tanSlider, nBlendType, nDegree, nRailDegree, bTrim, bJoin, bExtend, bContinueAcrossFaces, bZebra)
    {
      _radius = radius;
      _filletInitializedCheckFunction = filletInitializedCheckFunction;
    }

    public double Radius
    {
      get => _radius;
      set
      {
        // An update is raised only when SetProperty reports a change, so assigning the same radius
        // raises nothing.
        if (SetProperty(value, ref _radius))
        {
          RaiseUpdateNeeded();
        }
      }
    }

    /// <summary>
    /// Evaluated on every read, so it reflects the command's current state rather than a stored
    /// flag.
    /// </summary>
    public bool FilletIsInitialized => _filletInitializedCheckFunction();
  }
}
