// Stand-in for the host's view-model base: property change notification.
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace Rhino.UI
{
  public class ViewModel : INotifyPropertyChanged
  {
    public event PropertyChangedEventHandler PropertyChanged;
    protected virtual void RaisePropertyChanged([CallerMemberName] string propertyName = null)
    {
      PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }
    protected void OnPropertyChanged([CallerMemberName] string propertyName = null) { RaisePropertyChanged(propertyName); }
    /// <summary>Raises the change of the property the expression reads (() => Property).</summary>
    protected void RaisePropertyChanged<T>(System.Linq.Expressions.Expression<System.Func<T>> propertyExpression)
    {
      RaisePropertyChanged((propertyExpression.Body as System.Linq.Expressions.MemberExpression)?.Member.Name);
    }
    /// <summary>Raises the change of a property whose new value was refused, so bound controls read the kept value back.</summary>
    protected void RaiseInvalidPropertyValue([CallerMemberName] string propertyName = null) { RaisePropertyChanged(propertyName); }
    protected bool SetProperty<T>(T value, ref T field, [CallerMemberName] string propertyName = null)
    {
      if (EqualityComparer<T>.Default.Equals(field, value)) return false;
      field = value;
      RaisePropertyChanged(propertyName);
      return true;
    }
    /// <summary>The same as SetProperty(value, ref field), with the field first.</summary>
    protected bool SetProperty<T>(ref T field, T value, [CallerMemberName] string propertyName = null) { return SetProperty(value, ref field, propertyName); }
    protected bool SetProperty<T>(T currentValue, T newValue, System.Action<T> setter, [CallerMemberName] string propertyName = null)
    {
      if (EqualityComparer<T>.Default.Equals(currentValue, newValue)) return false;
      setter(newValue);
      RaisePropertyChanged(propertyName);
      return true;
    }

    /// <summary>Sets one coordinate of a point field when it differs and raises the change of the named property.</summary>
    protected bool SetPropertyX(double value, ref Geometry.Point3d point, [CallerMemberName] string propertyName = null)
    {
      if (point.X == value) return false;
      point.X = value;
      RaisePropertyChanged(propertyName);
      return true;
    }
    protected bool SetPropertyY(double value, ref Geometry.Point3d point, [CallerMemberName] string propertyName = null)
    {
      if (point.Y == value) return false;
      point.Y = value;
      RaisePropertyChanged(propertyName);
      return true;
    }
    protected bool SetPropertyZ(double value, ref Geometry.Point3d point, [CallerMemberName] string propertyName = null)
    {
      if (point.Z == value) return false;
      point.Z = value;
      RaisePropertyChanged(propertyName);
      return true;
    }

    /// <summary>The tolerance view models compare edited numbers with before they raise a change.</summary>
    protected const double CompareEpsilon = RhinoMath.SqrtEpsilon;

    /// <summary>Asked when the dialog showing the view model is to close with OK; false keeps it open.</summary>
    public virtual bool OkToClose(object parent) { return true; }

    // units used by unit-parsing controls bound to this view model
    public UnitSystem UnitSystem { get; set; } = UnitSystem.Millimeters;
    public int DistanceDisplayPrecision { get; set; } = 3;
    public void UnitsDistanceDisplayAndPrecisionFromDoc(RhinoDoc doc)
    {
      if (doc == null) return;
      UnitSystem = doc.ModelUnitSystem;
    }
  }
}
