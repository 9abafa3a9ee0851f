// Stand-in for the host's floating form bound to a tether: the tether is its data context, and the
// form closes when the tether does.
using System;
using System.Linq.Expressions;
using Eto.Forms;

namespace Rhino.UI.Tether
{
  public class TetheredForm : Form
  {
    public TetheredForm(Tether tether)
    {
      Tether = tether;
      DataContext = tether;
      ShowInTaskbar = false;
      if (tether != null) tether.Closed += OnTetherClosed;
    }
    public Tether Tether { get; }

    /// <summary>Binds a property of the form to one of its data context (the tether).</summary>
    public DualBinding<TValue> BindDataContext<TContext, TValue>(Expression<Func<TetheredForm, TValue>> formProperty, Expression<Func<TContext, TValue>> contextProperty)
    {
      return BindableExtensions.BindDataContext(this, formProperty, contextProperty);
    }

    void OnTetherClosed(object sender, EventArgs e)
    {
      Tether.Closed -= OnTetherClosed;
      Close();
    }
  }
}
