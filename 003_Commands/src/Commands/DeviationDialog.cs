using System;
using Rhino;
using Rhino.UI;

namespace Commands.Commands
{
// Owns the deviation panel of a fitting command, creating it only when the
// command shows deviation.
sealed class DeviationDialog : IDisposable
{
  readonly RhinoDoc m_doc;
  readonly string m_title;
  readonly DeviationAnalysis m_analysis;
  readonly DeviationDisplay m_display;
  readonly bool m_bHasMode;
  readonly bool m_bHasMeetCurve;

  DeviationForm m_form;

  public DeviationDialog(RhinoDoc doc, string title, DeviationAnalysis analysis, DeviationDisplay display, bool hasMode, bool hasMeetCurve)
  {
    m_doc = doc;
    m_title = title;
    m_analysis = analysis;
    m_display = display;
    m_bHasMode = hasMode;
    m_bHasMeetCurve = hasMeetCurve;
  }

  /// <summary>True when the panel has requested acceptance.</summary>
  public bool AcceptRequested => m_form != null && m_form.AcceptRequested;

  /// <summary>True when the panel has requested cancellation.</summary>
  public bool CancelRequested => m_form != null && m_form.CancelRequested;

  /// <summary>
  /// Takes the one request the panel has made, if any, without waiting for a result.
  /// </summary>
  public bool TakeRequest(out FitRequest request)
  {
    // The out value is default whenever no panel exists.
    request = default(FitRequest);
    return m_form != null && m_form.TakeRequest(out request);
  }

  /// <summary>Takes a request only when the panel reports it as ready.</summary>
  public bool TakeReadyRequest(out FitRequest request)
  {
    request = default(FitRequest);
    return m_form != null && m_form.TakeReadyRequest(out request);
  }

  /// <summary>Shows the panel with the given options, creating it first when deviation is shown.</summary>
  public void ShowOptions(FitOptions options)
  {
    if (m_form == null)
    {
      // The panel is created only when the command shows deviation.
      if (!options.ShowDeviation)
        return;

      m_form = new DeviationForm(m_doc, m_title, m_analysis, m_display, m_bHasMode, m_bHasMeetCurve);
    }

    m_form.ShowOptions(options);
  }

  public void Dispose()
  {
    // Disposing without ever showing deviation is allowed, since the panel may never have been
    // created.
    m_form?.Dispose();
  }
}
}
