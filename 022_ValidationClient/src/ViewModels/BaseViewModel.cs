/*
 * Base for view models that report property changes to Eto data binding. Setters call SetProperty,
 * which stores the value and raises PropertyChanged only when it differs from the old value;
 * doubles count as equal within CompareEpsilon. Property names come from CallerMemberName or from
 * a lambda such as () => Email. RaiseInvalidPropertyValue queues the notification instead of
 * raising it at once.
 */
using System;
using System.ComponentModel;
using System.Linq.Expressions;
using System.Reflection;
using System.Runtime.CompilerServices;

using Eto.Forms;

using Rhino;

namespace ValidationClient.ViewModels
{
  abstract class BaseViewModel : INotifyPropertyChanged
  {
    protected double CompareEpsilon { get; set; }

    protected BaseViewModel()
    {
      // 2^-32 is about 2.3e-10, so double setters ignore smaller changes.
      CompareEpsilon = Math.Pow(2, -32);
    }

    public event PropertyChangedEventHandler PropertyChanged;

    /// <summary>
    /// The default lets every step close; overrides can return false to refuse.
    /// </summary>
    public virtual bool OkToClose(object parent)
    {
      return true;
    }

    protected virtual void RaisePropertyChanged([CallerMemberName] string propertyName = null)
    {
      PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }

    protected void RaisePropertyChanged<T>(Expression<Func<T>> propertyExpression)
    {
      string propertyName = ExtractPropertyName(propertyExpression);
      RaisePropertyChanged(propertyName);
    }

    /// <summary>
    /// Accepts only an instance property read: () =&gt; Email gives "Email". A null expression, a
    /// field, a method call or a static property each throws.
    /// </summary>
    internal static string ExtractPropertyName<T>(Expression<Func<T>> propertyExpression)
    {
      if (propertyExpression == null)
      {
        throw new ArgumentNullException("propertyExpression");
      }

      var memberExpression = propertyExpression.Body as MemberExpression;
      if (memberExpression == null)
      {
        throw new ArgumentException("The expression is not a member access expression.", "propertyExpression");
      }

      var property = memberExpression.Member as PropertyInfo;
      if (property == null)
      {
        throw new ArgumentException("The member access expression does not access a property.", "propertyExpression");
      }

      var getMethod = property.GetGetMethod(true);
      if (getMethod.IsStatic)
      {
        throw new ArgumentException("The referenced property is a static property.", "propertyExpression");
      }

      return memberExpression.Member.Name;
    }

    protected void RaiseInvalidPropertyValue([CallerMemberName] string propertyName = null)
    {
      // AsyncInvoke posts the notification to run later on the UI loop, outside the current call.
      Application.Instance.AsyncInvoke(() => RaisePropertyChanged(propertyName));
    }

    protected void RaiseInvalidPropertyValue<T>(Expression<Func<T>> propertyExpression)
    {
      string property_name = ExtractPropertyName<T>(propertyExpression);
      Application.Instance.AsyncInvoke(() => RaisePropertyChanged(property_name));
    }

    protected bool SetProperty<T>(T value, ref T member, [CallerMemberName] string propertyName = null)
    {
      if (Equals(member, value))
        return false;

      member = value;
      RaisePropertyChanged(propertyName);

      return true;
    }

    protected bool SetProperty(double value, ref double member, [CallerMemberName] string propertyName = null)
    {
      // Overload resolution sends double properties here instead of to the generic version. For
      // example, 1.0 and 1.0 + 1e-12 count as the same value, so nothing is raised.
      if (RhinoMath.EpsilonEquals(value, member, CompareEpsilon))
        return false;

      member = value;
      RaisePropertyChanged(propertyName);

      return true;
    }
  }
}
