/*
 * Pairs a control with an optional check. Each read of IsValid reruns Validate, treats a missing
 * check as passing, and fires Valid or Invalid to match.
 */
using System;
using Eto.Forms;

namespace ValidationClient.UI
{
  public class ControlValidator
  {
    public Control Target { get; set; }
    public Func<bool> Validate { get; set; }
    public Action Valid { get; set; }
    public Action Invalid { get; set; }

    public bool IsValid
    {
      get
      {
        if (Validate == null || Validate())
        {
          Valid?.Invoke();
          return true;
        }

        Invalid?.Invoke();
        return false;
      }
    }
  }
}
