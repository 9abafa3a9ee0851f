using System;

namespace Rhino.Runtime.Code.Editing
{
  /// <summary>
  /// Handles an event of an edit context: the context raising it and its data.
  /// </summary>
  public delegate void EditContextHandler<TArgs>(object sender, TArgs args) where TArgs : EventArgs;
}
