using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

using GH_IO.Serialization;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;

namespace IOComponents.Contextual
{
  /// <summary>
  /// A parameter that gets its values from the context the definition runs in (a player
  /// command, a remote solve...) when nothing is wired into it. Between <see cref="AtLeast"/> and
  /// <see cref="AtMost"/> values are asked for, with <see cref="Prompt"/>.
  /// </summary>
  public abstract class ContextualParameter<T> : GH_Param<T>, IGH_ContextualParameter2
    where T : class, IGH_Goo
  {
    protected ContextualParameter(string name, string nickname, string description)
      : base(new GH_InstanceDescription(name, nickname, description, "Params", "Util")) { }

    /// <summary>
    /// The id of a contextual parameter is the <see cref="System.Runtime.InteropServices.GuidAttribute"/> of its class.
    /// </summary>
    public override Guid ComponentGuid => GetType().GUID;

    #region Settings
    /// <summary>
    /// The text shown when values are asked for; empty for the implied prompt.
    /// </summary>
    public string Prompt { get; set; } = string.Empty;

    /// <summary>
    /// The prompt used: <see cref="Prompt"/>, or the nickname when no prompt is set.
    /// </summary>
    public string ImpliedPrompt => string.IsNullOrWhiteSpace(Prompt) ? NickName : Prompt;

    public int AtLeast { get; set; } = 1;
    public int AtMost { get; set; } = 1;

    /// <summary>
    /// Whether the document is solved after each value, before the next is asked for.
    /// </summary>
    public bool Immediate { get; set; }
    #endregion

    #region Contextual data
    List<T> _contextualData;

    public IEnumerable<object> ContextualData => _contextualData?.Select(FromT) ?? Enumerable.Empty<object>();

    public void AssignContextualData(IEnumerable data)
    {
      _contextualData = data?.Cast<object>().Select(ToT).ToList();
      ExpireSolution(false);
    }

    public void ClearContextualData()
    {
      _contextualData = null;
      ExpireSolution(false);
    }

    public abstract bool AutoAssignContextualData(GH_ParameterContext context);

    /// <summary>
    /// Wraps a value from the context.
    /// </summary>
    protected abstract T ToT(object value);

    /// <summary>
    /// Unwraps a value for the context.
    /// </summary>
    protected abstract object FromT(T value);

    /// <summary>
    /// Without wires, the parameter holds the values assigned from the context.
    /// </summary>
    protected override void CollectVolatileData_Custom()
    {
      m_data.Clear();
      if (_contextualData != null)
        m_data.AppendRange(_contextualData, new GH_Path(0));
    }
    #endregion

    #region User interface
    public override void CreateAttributes() => m_attributes = new ContextualParameterAttributes<T>(this);

    /// <summary>
    /// Lets the user edit the prompt.
    /// </summary>
    public void EditPromptDialog()
    {
      using (var form = new System.Windows.Forms.Form())
      using (var box = new System.Windows.Forms.TextBox())
      using (var ok = new System.Windows.Forms.Button())
      using (var cancel = new System.Windows.Forms.Button())
      {
        form.Text = $"{Name} prompt";
        form.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
        form.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
        form.ClientSize = new Size(320, 64);
        form.MinimizeBox = form.MaximizeBox = false;
        box.SetBounds(8, 8, 304, 20);
        box.Text = Prompt;
        ok.SetBounds(156, 34, 75, 23);
        ok.Text = "OK";
        ok.DialogResult = System.Windows.Forms.DialogResult.OK;
        cancel.SetBounds(237, 34, 75, 23);
        cancel.Text = "Cancel";
        cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
        form.Controls.AddRange(new System.Windows.Forms.Control[] { box, ok, cancel });
        form.AcceptButton = ok;
        form.CancelButton = cancel;

        if (form.ShowDialog() == System.Windows.Forms.DialogResult.OK && box.Text != Prompt)
        {
          RecordUndoEvent("Prompt");
          Prompt = box.Text;
        }
      }
    }

    /// <summary>
    /// The icon of the parameter kind marked as contextual: a small corner flag.
    /// </summary>
    public static Bitmap ContextualiseIcon(Bitmap icon)
    {
      var bitmap = icon is null ? new Bitmap(24, 24) : new Bitmap(icon);
      using (var graphics = Graphics.FromImage(bitmap))
      using (var brush = new SolidBrush(Color.FromArgb(255, 80, 80, 80)))
      {
        int w = bitmap.Width, h = bitmap.Height, s = Math.Max(4, w / 3);
        graphics.FillPolygon(brush, new[] { new Point(w, h - s), new Point(w, h), new Point(w - s, h) });
      }
      return bitmap;
    }
    #endregion

    #region Persistence
    public override bool Write(GH_IWriter writer)
    {
      writer.SetString("Prompt", Prompt);
      writer.SetInt32("AtLeast", AtLeast);
      writer.SetInt32("AtMost", AtMost);
      writer.SetBoolean("Immediate", Immediate);
      return base.Write(writer);
    }

    public override bool Read(GH_IReader reader)
    {
      if (reader.ItemExists("Prompt")) Prompt = reader.GetString("Prompt");
      if (reader.ItemExists("AtLeast")) AtLeast = reader.GetInt32("AtLeast");
      if (reader.ItemExists("AtMost")) AtMost = reader.GetInt32("AtMost");
      if (reader.ItemExists("Immediate")) Immediate = reader.GetBoolean("Immediate");
      return base.Read(reader);
    }
    #endregion
  }
}
