/*
 * Supplies file paths as GH_String values for a contextual input. The file filter is stored under
 * the "FileFilter" key through Write and Read, and ToT and FromT convert between raw objects and
 * GH_String. AutoAssignContextualData shows an open-file dialog once per path until AtMost paths
 * are collected or the user cancels, then passes the paths to AssignContextualData. When Immediate
 * is set, each pick that leaves the list short of AtMost assigns the paths so far and starts a new
 * solution.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.Runtime.InteropServices;
using Grasshopper;
using Grasshopper.GUI.HTML;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Plugin;
using Grasshopper.Rhinoceros;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;

using Eto.Forms;

namespace IOComponents.Contextual
{
	[GuidAttribute("E83DD8B2-42AA-41E6-9254-882CDDEC0A2E")]
	public sealed class GetFilePathParameter : ContextualParameter<GH_String>
	{
		private string FileFilter { get; set; } = "All Files|*.*";

		public GetFilePathParameter()
			: base("Get File Path", "Get File Path", "Contextual file path input.")
		{
		}

		protected override System.Drawing.Bitmap Internal_Icon_24x24
		{
			get
			{
				// Reuses another object's icon, looked up by this Guid, and passes it through
				// ContextualiseIcon.
				Guid icon_source = new Guid("06953BDA-1D37-4d58-9B38-4B3C74E54C8F");
				return ContextualParameter<GH_String>.ContextualiseIcon(
					Instances.ComponentServer.EmitObjectIcon(icon_source));
			}
		}

		protected internal override string HtmlHelp_Source()
		{
			var formatter = new GH_HtmlFormatter(this) { Title = "Get File Path Contextual Parameter", WebPageURI = "https://forum.example/" };

			formatter.Description =
	@"Contextual get parameters (ie. Get String, Get Point, etc.) are labeled this way because they behave differently depending on the context in which they are applied. Currently, the Grasshopper Player and Hops/Rhino.Compute are the two main contexts where these components are used.<BR><BR>
Some settings, such as the <b>At Least</b> and <b>At Most</b> values, are used in both contexts, while other settings may only ever be used in one or the other context.<BR><BR>
The following settings can be controlled by right-clicking on this parameter:<BR><BR>
&#9679; <b>Name</b>- This is the name that will be assigned to the input of the Hops component.<BR><BR>
&#9679; <b>Prompt</b>- This text value will become the tooltip that is displayed when you hover over this parameter on the Hops component.
In the context of the Grasshopper Player, this text value will be displayed in the Rhino command line when asked to select one or multiple values.<BR><BR>
&#9679; <b>At Least</b>- This value defines the minimum number of elements expected to be passed into this paramater on the Hops component. A value of zero will 
tell the Hops component that this input parameter is Optional. In the context of the Grasshopper Player, this value will define the 
minimum number of values to accept for this input.<BR><BR>
&#9679; <b>At Most</b>- This value defines the maximum number of elements expected to be passed into this parameter on the Hops component (Default = 1).
If this value is set to 1, the Hops component will treat this input as Item Access. However, if this value is more than one (or unset) the 
Hops component will treat this input as List Access. In the context of the Grasshopper Player, this value will define the maximum number of 
values to accept for this input.<BR><BR>
&#9679; <b>Tree Access</b>- This value is only used for Hops/Rhino.Compute. Setting this value to True will indicate that you want the Hops component 
to treat this input as having DataTree Access. When set to True, this value will supercede any value set in the At Most input.";

			return formatter.HtmlFormat();
		}

		public override bool Write(GH_IO.Serialization.GH_IWriter writer)
		{
			// The filter is written before the base fields; Read checks ItemExists, so data
			// without the key keeps the default filter.
			writer.SetString("FileFilter", FileFilter);

			return base.Write(writer);
		}
		public override bool Read(GH_IO.Serialization.GH_IReader reader)
		{
			if (reader.ItemExists("FileFilter"))
			{
				FileFilter = reader.GetString("FileFilter");
			}

			return base.Read(reader);
		}

		protected override GH_String ToT(object value)
		{
			if (value is string)
			{
				return new GH_String((string)value);
			}
			else
			{
				// Any non-string value is stored through its ToString text.
				return new GH_String(value.ToString());
			}
		}

		protected override object FromT(GH_String value) { return value.Value; }

		public override bool AutoAssignContextualData(GH_ParameterContext context)
		{
			var ghDoc = this.OnPingDocument();

			// Without an owning document no dialog is shown and nothing is assigned.
			if (ghDoc == null)
			{
				return false;
			}

			List<string> filePaths;
			if (this.AtMost == 1)
			{
				foreach (var value in this.VolatileData.AllData(true))
				{
					value.CastTo(out string filePath);
					break;
				}
			}

			filePaths = new List<string>();
			// Each pass shows one dialog and adds at most one path. With AtMost 3, three Ok
			// results fill the list and the third returns true. With AtMost at Int32.MaxValue,
			// only Cancel or another result ends the loop.
			while (filePaths.Count < this.AtMost)
			{
				var dialog = new OpenFileDialog
				{
					MultiSelect = false,
					Title = "Select on existing file.",
					Filters = { 
						new Eto.Forms.FileFilter{ Name = "All Files", Extensions = new[] {".*"} }
					},
					CheckFileExists = false
				};

				var form = Instances.EtoDocumentEditor;

				// The dialog is parented to the editor only when the editor is visible.
				var result = dialog.ShowDialog(form.Visible ? form : null);

				switch (result)
				{
					case DialogResult.Ok:

						// Turns the chosen name into an absolute path before it is stored.
						var path = System.IO.Path.GetFullPath(dialog.FileName);

						filePaths.Add(path);

						if (filePaths.Count >= this.AtMost)
						{
							this.AssignContextualData(filePaths.Take(this.AtMost));
							return true;
						}
						else if (this.Immediate)
						{
							// Partial results are pushed and recomputed after every pick, not only
							// once the list is full.
							this.AssignContextualData(filePaths.Take(this.AtMost));
							ghDoc.NewSolution(false);
						}

						break;
					case DialogResult.Cancel:
						// Cancelling below AtLeast returns false with nothing assigned. With
						// AtLeast 1, cancelling after two picks assigns those two and returns
						// true.
						if (filePaths.Count < this.AtLeast)
						{
							return false;
						}

						this.AssignContextualData(filePaths.Take(this.AtMost));
						return true;
					default:
						// Any other dialog result counts as failure and discards the collected
						// paths.
						return false;
				}

			}

			// Reached only when the loop never runs, for example when AtMost is 0 or less, which
			// assigns an empty list.
			this.AssignContextualData(filePaths.Take(AtMost));
			return true;
		}
	}
}
