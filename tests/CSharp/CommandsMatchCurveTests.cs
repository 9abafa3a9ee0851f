/*
 * Drives the match curve dialog and its panel against a fresh view model in a host session,
 * reaching the private join and merge check boxes by reflection. Checking either box clears the
 * other in both the control and the view model, and the merge box is enabled only while continuity
 * is curvature.
 */
using System;
using Eto.Forms;
using Rhino.Geometry;
using Xunit;

namespace Tests
{
  /// <summary>The match curve dialog and panel of part 003 bound to their view model on the headless Eto platform.</summary>
  [Collection("Host commands")]
  public class CommandsMatchCurveTests
  {
    [Fact]
    public void JoinAndMergeExcludeEachOtherAndMergeNeedsCurvature()
    {
      using (new CommandsTests.Session())
      {
        // The dialog and panel types are looked up by name in the commands assembly and built
        // through Activator: the dialog with its parameterless constructor, allowing a non-public
        // one, and the panel with a uint argument.
        var asm = typeof(Commands.Commands.PointCommand).Assembly;
        foreach (var form in new Form[] {
          (Form)Activator.CreateInstance(asm.GetType("Commands.UI.MatchCurveDialog"), true),
          (Form)Activator.CreateInstance(asm.GetType("Commands.UI.MatchCurvePanel"), (uint)0) })
        {
          var vm = new Commands.ViewModels.MatchCurveViewModel();
          form.Show();
          form.DataContext = vm;
          var type = form.GetType();
          var flags = System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance;
          var join = (CheckBox)type.GetField("m_join_check", flags).GetValue(form);
          var merge = (CheckBox)type.GetField("m_merge_check", flags).GetValue(form);

          merge.Checked = true;
          Assert.True(vm.Merge);
          // Checking join after merge turns merge off in the view model and the box; the next step
          // checks the reverse direction.
          join.Checked = true;
          Assert.True(vm.Join);
          Assert.False(vm.Merge);
          Assert.False(merge.Checked);
          merge.Checked = true;
          Assert.False(vm.Join);
          Assert.False(join.Checked);

          Assert.True(merge.Enabled);
          // The headless radio list makes no buttons, so its change is raised here as the list would.
          vm.Continuity = NurbsCurve.NurbsCurveEndConditionType.Tangency;
          type.GetMethod("ContinuityChanged").Invoke(form, null);
          // Only the control's Enabled flag changes with continuity; the stored Merge value stays
          // true.
          Assert.False(merge.Enabled);
          Assert.True(vm.Merge);
          vm.Continuity = NurbsCurve.NurbsCurveEndConditionType.Curvature;
          type.GetMethod("ContinuityChanged").Invoke(form, null);
          Assert.True(merge.Enabled);
          form.Close();
        }
      }
    }
  }
}
