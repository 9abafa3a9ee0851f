/*
 * Declares the editor callback shapes: one taking no arguments, one taking a single
 * EventArgs-derived payload.
 */
using System;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Text;

#pragma warning disable CS1591, CS1572, CS1573

namespace Rhino.Runtime.Code.Editing
{
  public delegate void TextEditorHandler();
  public delegate void TextEditorHandler<TArgs>(TArgs args) where TArgs : EventArgs;
}
#pragma warning restore CS1591, CS1572, CS1573
