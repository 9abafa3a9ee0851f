/*
 * Chains handlers onto a binding's Changed event that run only when the event's update mode equals
 * the given one, then returns the binding so calls can chain.
 */
using System;
using Eto.Drawing;
using Eto.Forms;

namespace Eto.ExtendedRichTextArea.TestApp
{
	static class BindingExtensions
	{
		public static T OnChange<T>(this T binding, BindingUpdateMode? updateMode, Action update) where T : Binding
		{
			binding.Changed += (s, e) =>
			{
				if (e.UpdateMode == updateMode)
					update();
			};
			return binding;
		}

		public static T SetFocusOnChange<T>(this T binding, BindingUpdateMode? updateMode, Eto.Forms.Control control) where T : Binding
		{
			return binding.OnChange(updateMode, control.Focus);
		}
	}
}
