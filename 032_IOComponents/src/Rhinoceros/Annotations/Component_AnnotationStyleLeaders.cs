	/*
	 * Reads or builds the leader settings of an annotation style and splits them back into their
	 * separate values. SolveInstance takes an optional existing settings object plus optional
	 * overrides for curve type, landing, view orientation, alignment and text angle, and validates
	 * the enum-backed integers. It copies the settings into an Attributes object, overwrites only
	 * the supplied fields, and rebuilds the settings from it. The result and each of its fields go
	 * to the outputs. Both SolveInstance and VariableParameterMaintenance depend on the order and
	 * exact names of the static inputs and outputs arrays.
	 */
	using System;

	using Grasshopper.Kernel;
	using Grasshopper.Kernel.Parameters;
	using Grasshopper.Rhinoceros.Annotations;
	using Grasshopper.Rhinoceros.Annotations.Params;
	using static Rhino.DocObjects.DimensionStyle;
	using Rhino.DocObjects;

	namespace IOComponents.Rhinoceros.Annotations
	{
		/// <summary>
		/// Component that both composes and deconstructs AnnotationLeaderSettings; its parameter
		/// lists come from the static inputs and outputs tables rather than from registration
		/// methods.
		/// </summary>
		public class Component_AnnotationStyleLeaders : ZuiComponent
		{
			/// <summary>
			/// Places the component in the quarternary group and flags it as obscure, so it is
			/// listed under the Annotations subcategory only in that secondary position.
			/// </summary>
			public override GH_Exposure Exposure
			{
				get { return GH_Exposure.quarternary | GH_Exposure.obscure; }
			}

			/// <summary>
			/// Grasshopper uses this id to find the component type when a saved definition is
			/// loaded, so changing it orphans existing instances.
			/// </summary>
			public override Guid ComponentGuid
			{
				get { return new Guid("{ba19c081-5242-47f7-9555-caea0467a3e6}"); }
			}

			protected override System.Drawing.Bitmap Icon
			{
				get { return BitmapExtension.LoadSVG("LeaderSettingsAttribute"); }
			}

			/// <summary>
			/// The arguments are the display name, nickname, description, category and subcategory.
			/// </summary>
			public Component_AnnotationStyleLeaders()
				: base(
				"Annotation Leader Settings",
				"AS-Leaders",
				"Annotation Style Leader Settings",
				ModuleOptions.ComponentsCategory,
				"Annotations")
			{
			}

			/// <summary>
			/// SolveInstance reads inputs by position, so this table's order is part of the
			/// method's contract.
			/// </summary>
			protected override ParamDefinition[] Inputs
			{
				get { return inputs; }
			}

			/// <summary>
			/// The outputs are written in the same positional order as the inputs, and the two
			/// tables mirror each other field for field.
			/// </summary>
			protected override ParamDefinition[] Outputs
			{
				get { return outputs; }
			}

			/// <summary>
			/// Attaches readable labels to the integer inputs so users can pick enum values by
			/// name. Each parameter is found by its Name string, so renaming an input in the table
			/// silently stops its labels from being applied. A lookup that fails or a parameter
			/// that is not a Param_Integer is skipped rather than treated as an error.
			/// </summary>
			public override void VariableParameterMaintenance()
			{
				base.VariableParameterMaintenance();

				// Update the named values
				var curveTypeParamIndex = Params.IndexOfInputParam("Leader Curve Type");
				// IndexOfInputParam returns a negative index when no input has that name, so this
				// guard skips the block.
				if (curveTypeParamIndex >= 0)
				{
					var param = Params.Input[curveTypeParamIndex] as Param_Integer;
					if (param != null)
					{
						// Clearing first keeps the list from gaining duplicate entries when
						// maintenance runs more than once.
						param.ClearNamedValues();
						param.AddNamedValue("None", (int) LeaderCurveStyle.None);
						param.AddNamedValue("Polyline", (int) LeaderCurveStyle.Polyline);
						param.AddNamedValue("Spline", (int) LeaderCurveStyle.Spline);
					}
				}

				var horizontalAlignParamIndex = Params.IndexOfInputParam("Horizontal Text Alignment");
				if (horizontalAlignParamIndex >= 0)
				{
					var param = Params.Input[horizontalAlignParamIndex] as Param_Integer;
					if (param != null)
					{
						param.ClearNamedValues();
						param.AddNamedValue("Left", (int) TextHorizontalAlignment.Left);
						param.AddNamedValue("Center", (int) TextHorizontalAlignment.Center);
						param.AddNamedValue("Right", (int) TextHorizontalAlignment.Right);
						param.AddNamedValue("Auto", (int) TextHorizontalAlignment.Auto);
					}
				}

				var verticalAlignParamIndex = Params.IndexOfInputParam("Vertical Text Alignment");
				if (verticalAlignParamIndex >= 0)
				{
					var param = Params.Input[verticalAlignParamIndex] as Param_Integer;
					if (param != null)
					{
						param.ClearNamedValues();
						param.AddNamedValue("Top", (int) TextVerticalAlignment.Top);
						// The labels here are user-facing wording and do not always match the enum
						// member names, for example MiddleOfTop is shown as "Middle first line".
						param.AddNamedValue("Middle first line", (int) TextVerticalAlignment.MiddleOfTop);
						param.AddNamedValue("Bottom first line", (int) TextVerticalAlignment.BottomOfTop);
						param.AddNamedValue("Middle", (int) TextVerticalAlignment.Middle);
						param.AddNamedValue("Middle last line", (int) TextVerticalAlignment.MiddleOfBottom);
						param.AddNamedValue("Bottom", (int) TextVerticalAlignment.Bottom);
						param.AddNamedValue("Bottom Bounding Box", (int) TextVerticalAlignment.BottomOfBoundingBox);
					}
				}

				var orientationParamIndex = Params.IndexOfInputParam("Leader Text Orientation");
				if (orientationParamIndex >= 0)
				{
					var param = Params.Input[orientationParamIndex] as Param_Integer;
					if (param != null)
					{
						param.ClearNamedValues();
						param.AddNamedValue("Horizontal", (int) LeaderContentAngleStyle.Horizontal);
						param.AddNamedValue("Aligned", (int) LeaderContentAngleStyle.Aligned);
					}
				}
			}

			/// <summary>
			/// The method works in three stages: gather every input as a nullable, apply overrides
			/// when at least one was supplied, then emit outputs. If there are no overrides, the
			/// incoming settings pass through unchanged, and a null result produces no output at
			/// all.
			/// </summary>
			protected override void SolveInstance(IGH_DataAccess DA)
			{
				AnnotationLeaderSettings leaderSettings;
				int i = 0;
				// The index i advances in step with the inputs table. The settings input is the
				// only one whose TryGetData result can end the solve early.
				if (!TryGetData(DA, inputs[i++].Param.Name, out leaderSettings)) return;

				LeaderCurveStyle? curveType;
				// The return value is ignored for the override inputs. Afterwards, only each
				// nullable's HasValue decides whether that field is overridden.
				TryGetData(DA, inputs[i++].Param.Name, out curveType);

				bool? hasLanding;
				TryGetData(DA, inputs[i++].Param.Name, out hasLanding);

				double? landingLength;
				TryGetData(DA, inputs[i++].Param.Name, out landingLength);

				bool? viewOriented;
				TryGetData(DA, inputs[i++].Param.Name, out viewOriented);

				TextHorizontalAlignment? horizontalAlignment;
				TryGetData(DA, inputs[i++].Param.Name, out horizontalAlignment);

				TextVerticalAlignment? verticalAlignment;
				TryGetData(DA, inputs[i++].Param.Name, out verticalAlignment);

				LeaderContentAngleStyle? textOrientation;
				// The final read uses i without incrementing it, because index 7 is the last
				// input.
				TryGetData(DA, inputs[i].Param.Name, out textOrientation);

				// This block runs only when some override was given. Otherwise leaderSettings
				// keeps whatever the first input supplied, including null.
				if (AnyHasValue(
					curveType,
					hasLanding,
					landingLength,
					viewOriented,
					horizontalAlignment,
					verticalAlignment,
					textOrientation))
				{
					// Negative lengths are clamped, so -2.5 becomes 0. A lifted comparison with a
					// null value is false, so a missing length stays null.
					if (landingLength < 0) landingLength = 0;

					// Integer inputs accept any number, so each enum-typed value is checked
					// against the defined members. An undefined one produces a warning and ends
					// the solve before any output is set.
					if (curveType.HasValue && !Enum.IsDefined(typeof(LeaderCurveStyle), curveType))
					{
						AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{curveType}' is not a valid leader curve type value");
						return;
					}

					if (horizontalAlignment.HasValue && !Enum.IsDefined(typeof(TextHorizontalAlignment), horizontalAlignment))
					{
						AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{horizontalAlignment}' is not a valid horizontal text alignment value");
						return;
					}

					if (verticalAlignment.HasValue && !Enum.IsDefined(typeof(TextVerticalAlignment), verticalAlignment))
					{
						AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{verticalAlignment}' is not a valid vertical text alignment value");
						return;
					}

					if (textOrientation.HasValue && !Enum.IsDefined(typeof(LeaderContentAngleStyle), textOrientation))
					{
						AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{textOrientation}' is not a valid leader text orientation value");
						return;
					}

					// Starting from the incoming settings' attributes keeps every field that is
					// not overridden. With no settings input, a fresh Attributes object is used
					// instead.
					var attributes = leaderSettings?.ToAttributes() ?? new AnnotationLeaderSettings.Attributes();
					if (curveType.HasValue) attributes.CurveType = curveType;
					if (hasLanding.HasValue) attributes.HasLanding = hasLanding;
					if (landingLength.HasValue) attributes.LandingLength = landingLength;
					// The boolean input is translated to the TextOrientation enum: true selects
					// InView and false selects InPlane.
					if (viewOriented.HasValue) attributes.TextOrientation = viewOriented.Value ? TextOrientation.InView : TextOrientation.InPlane;
					if (horizontalAlignment.HasValue) attributes.TextHorizontalAlignment = horizontalAlignment;
					if (verticalAlignment.HasValue) attributes.TextVerticalAlignment = verticalAlignment;
					if (textOrientation.HasValue) attributes.ContentAngleType = textOrientation;

					// The as cast yields null if ToModelData returns some other type. In that case
					// the check below skips all outputs.
					leaderSettings = attributes.ToModelData() as AnnotationLeaderSettings;
				}

				// leaderSettings is null here when no settings came in and no overrides were
				// given, or when the rebuild cast failed.
				if (leaderSettings != null)
				{
					// i is reset so that it walks the outputs table in the same order used for the
					// inputs.
					i = 0;
					// Each value is handed over as a lambda instead of being computed here, so
					// TrySetData decides whether to evaluate it.
					TrySetData(DA, outputs[i++].Param.Name, () => leaderSettings);
					TrySetData(DA, outputs[i++].Param.Name, () => leaderSettings.CurveType);
					TrySetData(DA, outputs[i++].Param.Name, () => leaderSettings.HasLanding);
					TrySetData(DA, outputs[i++].Param.Name, () => leaderSettings.LandingLength);
					// This reverses the mapping used when reading inputs. InView gives true, any
					// other set orientation gives false, and an unset orientation gives a null
					// boolean.
					TrySetData(DA, outputs[i++].Param.Name, () => leaderSettings.TextOrientation.HasValue ? leaderSettings.TextOrientation == TextOrientation.InView : (bool?) null);
					TrySetData(DA, outputs[i++].Param.Name, () => leaderSettings.TextHorizontalAlignment);
					TrySetData(DA, outputs[i++].Param.Name, () => leaderSettings.TextVerticalAlignment);
					// The last output is addressed without an increment, which matches index 7 in
					// the outputs table.
					TrySetData(DA, outputs[ i ].Param.Name, () => leaderSettings.ContentAngleType);
				}
			}

			#region Parameters

#region Inputs
			/// <summary>
			/// All inputs are optional, so the component can build settings from scratch or modify
			/// existing ones. The :D format in the descriptions prints each enum member's numeric
			/// value, which keeps the listed numbers in step with the enums. The names in this
			/// table must match the strings used in VariableParameterMaintenance.
			/// </summary>
			private static readonly ParamDefinition[] inputs = new[]
			{
				new ParamDefinition(new Param_AnnotationLeaderSettings
					{
						Name = "Leader Settings",
						NickName = "Le",
						Description = "Leader Settings",
						Optional = true
					},
					ParamRelevance.Binding),
				new ParamDefinition(new Param_Integer
					{
						Name = "Leader Curve Type",
						NickName = "Ct",
						Description =
							"Leader curve type: " + Environment.NewLine +
							$"{LeaderCurveStyle.None:D}) None" + Environment.NewLine +
							$"{LeaderCurveStyle.Polyline:D}) Polyline" + Environment.NewLine +
							$"{LeaderCurveStyle.Spline:D}) Spline",
						Optional = true
					},
					ParamRelevance.Primary),
				new ParamDefinition(new Param_Boolean
					{
						Name = "Has Landing",
						NickName = "Hl",
						Description = "Has landing",
						Optional = true
					},
					ParamRelevance.Primary),
				new ParamDefinition(new Param_Number
					{
						Name = "Landing Length",
						NickName = "Ll",
						Description = "Landing length",
						Optional = true
					},
					ParamRelevance.Primary),
				new ParamDefinition(new Param_Boolean
					{
						Name = "View Oriented",
						NickName = "Vo",
						Description = "Text orientated to view",
						Optional = true
					},
					ParamRelevance.Primary),
				new ParamDefinition(new Param_Integer
					{
						Name = "Horizontal Text Alignment",
						NickName = "Ha",
						Description =
							"Horizontal text alignment: " + Environment.NewLine +
							$"{TextHorizontalAlignment.Left:D}) Left - Attach at left of text lines (Independent of glyphs being displayed)" + Environment.NewLine +
							$"{TextHorizontalAlignment.Center:D}) Center - Attach point at center of text horizontal advance (not glyph bounding box)" + Environment.NewLine +
							$"{TextHorizontalAlignment.Right:D}) Right - Attach point at right text horizontal advance (not glyph bounding box)" + Environment.NewLine +
							$"{TextHorizontalAlignment.Auto:D}) Auto - Used for Leaders only. Attach point adjusts to Right or Left depending on leader tail direction in view" + Environment.NewLine +
							"If tail direction is to the Left, alignment is Right. If tail direction is to the Right, alignment is Left.",
						Optional = true
					},
					ParamRelevance.Primary),
				new ParamDefinition(new Param_Integer
					{
						Name = "Vertical Text Alignment",
						NickName = "Va",
						Description =
							"Vertical text alignment: " + Environment.NewLine +
							$"{TextVerticalAlignment.Top:D}) Top - Attach to top of an \"I\" on the first line. (Independent of glyphs being displayed)" + Environment.NewLine +
							$"{TextVerticalAlignment.MiddleOfTop:D}) Middle of first line - Attach to middle of an \"I\" on the first line. (Independent of glyphs being displayed)" + Environment.NewLine +
							$"{TextVerticalAlignment.BottomOfTop:D}) Bottom of first line - Attach to baseline of first line. (Independent of glyphs being displayed)" + Environment.NewLine +
							$"{TextVerticalAlignment.Middle:D}) Middle - Attach to middle of text vertical advance. (Independent of glyphs being displayed)" + Environment.NewLine +
							$"{TextVerticalAlignment.MiddleOfBottom:D}) Middle of last line - Attach to the basline of the last line. (Independent of glyphs being displayed)" + Environment.NewLine +
							$"{TextVerticalAlignment.Bottom:D}) Bottom - Attach to the basline of the last line. (Independent of glyphs being displayed)" + Environment.NewLine +
							$"{TextVerticalAlignment.BottomOfBoundingBox:D}) Bottom of bounding box - Attach to the bottom of the bounding box of the visible glyphs" + Environment.NewLine,
						Optional = true
					},
					ParamRelevance.Primary),
				new ParamDefinition(new Param_Integer
					{
						Name = "Leader Text Orientation",
						NickName = "To",
						Description =
							"Text orientation: " + Environment.NewLine +
							$"{LeaderContentAngleStyle.Horizontal:D}) Horizontal - Text is horizontal in the annotation object's plane" + Environment.NewLine +
							$"{LeaderContentAngleStyle.Aligned:D}) Aligned - Text is aligned with last leader direction or dimension line",
						Optional = true
					},
					ParamRelevance.Primary),
			};
#endregion

#region Outputs
			/// <summary>
			/// These mirror the inputs except for the Optional flag. Every output is filled from
			/// the resulting leaderSettings whenever it is not null.
			/// </summary>
			private static readonly ParamDefinition[] outputs = new[]
			{
				new ParamDefinition(
					new Param_AnnotationLeaderSettings
					{
						Name = "Leader Settings",
						NickName = "Le",
						Description = "Leader Settings",
					},
					ParamRelevance.Binding),
				new ParamDefinition(new Param_Integer
					{
						Name = "Leader Curve Type",
						NickName = "Ct",
						Description =
							"Leader curve type: " + Environment.NewLine +
							$"{LeaderCurveStyle.None:D}) None" + Environment.NewLine +
							$"{LeaderCurveStyle.Polyline:D}) Polyline" + Environment.NewLine +
							$"{LeaderCurveStyle.Spline:D}) Spline",
					},
					ParamRelevance.Primary),
				new ParamDefinition(new Param_Boolean
					{
						Name = "Has Landing",
						NickName = "Hl",
						Description = "Has landing",
					},
					ParamRelevance.Primary),
				new ParamDefinition(new Param_Number
					{
						Name = "Landing Length",
						NickName = "Ll",
						Description = "Landing length",
					},
					ParamRelevance.Primary),
				new ParamDefinition(new Param_Boolean
					{
						Name = "View Oriented",
						NickName = "Vo",
						Description = "Text orientated to view",
					},
					ParamRelevance.Primary),
				new ParamDefinition(new Param_Integer
					{
						Name = "Horizontal Text Alignment",
						NickName = "Ha",
						Description =
							"Horizontal text alignment: " + Environment.NewLine +
							$"{TextHorizontalAlignment.Left:D}) Left - Attach at left of text lines (Independent of glyphs being displayed)" + Environment.NewLine +
							$"{TextHorizontalAlignment.Center:D}) Center - Attach point at center of text horizontal advance (not glyph bounding box)" + Environment.NewLine +
							$"{TextHorizontalAlignment.Right:D}) Right - Attach point at right text horizontal advance (not glyph bounding box)" + Environment.NewLine +
							$"{TextHorizontalAlignment.Auto:D}) Auto - Used for Leaders only. Attach point adjusts to Right or Left depending on leader tail direction in view" + Environment.NewLine +
							"If tail direction is to the Left, alignment is Right. If tail direction is to the Right, alignment is Left.",
					},
					ParamRelevance.Primary),
				new ParamDefinition(new Param_Integer
					{
						Name = "Vertical Text Alignment",
						NickName = "Va",
						Description =
							"Vertical text alignment: " + Environment.NewLine +
							$"{TextVerticalAlignment.Top:D}) Top - Attach to top of an \"I\" on the first line. (Independent of glyphs being displayed)" + Environment.NewLine +
							$"{TextVerticalAlignment.MiddleOfTop:D}) Middle of first line - Attach to middle of an \"I\" on the first line. (Independent of glyphs being displayed)" + Environment.NewLine +
							$"{TextVerticalAlignment.BottomOfTop:D}) Bottom of first line - Attach to baseline of first line. (Independent of glyphs being displayed)" + Environment.NewLine +
							$"{TextVerticalAlignment.Middle:D}) Middle - Attach to middle of text vertical advance. (Independent of glyphs being displayed)" + Environment.NewLine +
							$"{TextVerticalAlignment.MiddleOfBottom:D}) Middle of last line - Attach to the basline of the last line. (Independent of glyphs being displayed)" + Environment.NewLine +
							$"{TextVerticalAlignment.Bottom:D}) Bottom - Attach to the basline of the last line. (Independent of glyphs being displayed)" + Environment.NewLine +
							$"{TextVerticalAlignment.BottomOfBoundingBox:D}) Bottom of bounding box - Attach to the bottom of the bounding box of the visible glyphs" + Environment.NewLine,
					},
					ParamRelevance.Primary),
				new ParamDefinition(new Param_Integer
					{
						Name = "Leader Text Orientation",
						NickName = "To",
						Description =
							"Text orientation: " + Environment.NewLine +
							$"{LeaderContentAngleStyle.Horizontal:D}) Horizontal - Text is horizontal in the annotation object's plane" + Environment.NewLine +
							$"{LeaderContentAngleStyle.Aligned:D}) Aligned - Text is aligned with last leader direction or dimension line",
					},
					ParamRelevance.Primary),
			};
#endregion
#endregion
		}
	}
