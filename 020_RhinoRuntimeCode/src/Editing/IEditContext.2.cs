/*
 * Edit session exposing the UI control it produces, typed by TControl.
 */
namespace Rhino.Runtime.Code.Editing
{
	public interface IEditContext<out TControl>
	{
		TControl Control { get; }
	}
}
