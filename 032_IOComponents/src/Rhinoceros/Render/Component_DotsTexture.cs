/*
 * Builds a procedural dots render texture from a set of optional Grasshopper inputs, or edits an
 * existing one, and reports every stored setting back on matching outputs. SolveInstance reads the
 * inputs in the order of the inputs array and checks that a texture or a valid name is present. It
 * then starts from the incoming texture's attributes or fresh ones, makes sure the render content
 * is the advanced dot texture type, and writes each supplied setting into a named field after
 * clamping it. The outputs are read back from the resulting texture, so they show stored values
 * rather than raw inputs. VariableParameterMaintenance attaches readable names to the three
 * integer selector inputs.
 */
using System;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Rhino;
using Rhino.DocObjects;
using Rhino.Render;
using IOComponents.Properties;

namespace IOComponents.Rhinoceros.Render
{
  /// <summary>
  /// A zoomable-interface component whose input and output lists mirror each other: the texture
  /// first, then twenty-one settings that map one-to-one onto named fields of the dot texture's
  /// render content.
  /// </summary>
  public class Component_DotsTexture : ZuiComponent
  {
    /// <summary>
    /// The integer written to the "composition" field is this enum's underlying value, Maximum = 0
    /// through Standard = 5. SolveInstance clamps between the first and last members, so a member
    /// added after Standard is clamped away unless that clamp's upper bound is moved to it.
    /// </summary>
    enum CompositionType
    {
      Maximum,
      Addition,
      Subtraction,
      Multiplication,
      Average,
      Standard
    }

    /// <summary>
    /// Stored as the "fall-off-type" field, Flat = 0 through Elliptic = 3. The clamp in
    /// SolveInstance is bounded by Flat and Elliptic, so those bounds must follow any change to
    /// this list.
    /// </summary>
    enum FalloffType
    {
      Flat,
      Linear,
      Cubic,
      Elliptic
    }

    /// <summary>
    /// Stored as the "sampler-type" field, BestCandidate = 0 and Stratified = 1. The Number of Dots
    /// input only concerns the first, and Probability and Jitter only the second.
    /// </summary>
    enum Sampler
    {
      BestCandidate,
      Stratified
    }

    /// <summary>
    /// SolveInstance reads these by walking a running index, so the position of each entry must
    /// match the order of the TryGetData calls. Inserting or moving an entry here without moving
    /// its read would feed a value into the wrong variable. The integer descriptions are built from
    /// the enum casts, so the listed numbers follow the enum values.
    /// </summary>
    static readonly ParamDefinition[] inputs = new ParamDefinition[]
    {
      new ParamDefinition(new Param_ModelRenderTexture() { Name="Texture",NickName="T",Description="Texture",Optional=true, },relevance:ParamRelevance.Binding),
      new ParamDefinition(new Param_String() { Name="Name",NickName="N",Description="Name",Optional=true }, relevance: ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelTextureSlot() { Name="Colour 1",NickName="C1",Description="The first colour of the dots texture",Optional=true }, relevance: ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelTextureSlot() { Name="Colour 2",NickName="C2",Description="The second colour of the dots texture",Optional=true }, relevance: ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean() { Name="Swap Colours",NickName="Sc",Description="Swap colours",Optional=true }, relevance: ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean() { Name="Super Sample",NickName="Ss",Description="Super Sample",Optional=true }, relevance: ParamRelevance.Primary),

      new ParamDefinition(new Param_Integer() { Name="Composition Type",NickName="Ct",Description=
        "Composition Type: \r\n"+
        $"{(int)CompositionType.Maximum:D}) Maximum\r\n"+
        $"{(int)CompositionType.Addition:D}) Addition\r\n"+
        $"{(int)CompositionType.Subtraction:D}) Subtraction\r\n"+
        $"{(int)CompositionType.Multiplication:D}) Multiplication\r\n"+
        $"{(int)CompositionType.Average:D}) Average\r\n"+
        $"{(int)CompositionType.Standard:D}) Standard",
        Optional=true }, relevance: ParamRelevance.Primary),

      new ParamDefinition(new Param_Number() { Name="Amplitude",NickName="A",Description="Amplitude [0.0..1.0]",Optional=true }, relevance: ParamRelevance.Primary),
      new ParamDefinition(new Param_Number() { Name="Amplitude Variance",NickName="Av",Description="Amplitude Variance [0.0..1.0]",Optional=true }, relevance: ParamRelevance.Primary),
      new ParamDefinition(new Param_Number() { Name="Hue Variance",NickName="Hv",Description="Hue Variance [0.0..1.0]",Optional=true }, relevance: ParamRelevance.Primary),
      new ParamDefinition(new Param_Number() { Name="Saturation Variance",NickName="Sv",Description="Saturation Variance [0.0..1.0]",Optional=true }, relevance: ParamRelevance.Primary),

      new ParamDefinition(new Param_Integer() { Name="Falloff Type",NickName="Ft",Description=
        "Falloff Type: \r\n"+
        $"{(int)FalloffType.Flat:D}) Flat\r\n"+
        $"{(int)FalloffType.Linear:D}) Linear\r\n"+
        $"{(int)FalloffType.Cubic:D}) Cubic\r\n"+
        $"{(int)FalloffType.Elliptic:D}) Elliptic",
        Optional=true }, relevance: ParamRelevance.Primary),

      new ParamDefinition(new Param_Number() { Name="Radius",NickName="R",Description="Radius [0.0..1.0]",Optional=true }, relevance: ParamRelevance.Primary),
      new ParamDefinition(new Param_Number() { Name="Radius Variance",NickName="Rv",Description="Radius Variance [0.0..1.0]",Optional=true }, relevance: ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean() { Name="Rings",NickName="Rg",Description="Rings",Optional=true }, relevance: ParamRelevance.Primary),
      new ParamDefinition(new Param_Number() { Name="Hole",NickName="H",Description="If the 'Rings' input is True, then this value will determine the width of the inner hole of the ring. [0.0..1.0]",Optional=true }, relevance: ParamRelevance.Primary),
      new ParamDefinition(new Param_Number() { Name="Hole Variance",NickName="Hv",Description="Hole Variance. This value only applies if the 'Rings' input is True. [0.0..1.0]",Optional=true }, relevance: ParamRelevance.Primary),

      new ParamDefinition(new Param_Integer() { Name="Sampler Type",NickName="St",Description=
        "Sampler Type: \r\n"+
        $"{(int)Sampler.BestCandidate:D}) Best Candidate\r\n"+
        $"{(int)Sampler.Stratified:D}) Stratified",
        Optional=true }, relevance: ParamRelevance.Primary),

      new ParamDefinition(new Param_Integer() { Name="Number of Dots",NickName="Nd",Description="If the 'Sampler Type' is Best Candidate, then this value will determine the number of dots in the pattern. [0..10,000]",Optional=true }, relevance: ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer() { Name="Pattern Size",NickName="Ps",Description="Pattern sample area size [0..100]",Optional=true }, relevance: ParamRelevance.Primary),
      new ParamDefinition(new Param_Number() { Name="Probability",NickName="P",Description="If the 'Sampler Type' is Stratified, then this value will determines the probability of the dot appearing within the pattern sample area. [0.0..1.0]",Optional=true }, relevance: ParamRelevance.Primary),
      new ParamDefinition(new Param_Number() { Name="Jitter",NickName="J",Description="If the 'Sampler Type' is Stratified, then this value will determines the amount of randomized jitter for each dot appearing within the pattern sample area. [0.0..1.0]",Optional=true }, relevance: ParamRelevance.Primary),
    };

    /// <summary>
    /// Kept in the same order as the inputs because SolveInstance also fills these by a running
    /// index. Each output after the first reads a field back from the finished texture, so
    /// reordering here needs the matching TrySetData line moved too.
    /// </summary>
    static readonly ParamDefinition[] outputs = new ParamDefinition[]
    {
      new ParamDefinition(new Param_ModelRenderTexture() { Name="Texture",NickName="T",Description="Texture" }, relevance: ParamRelevance.Binding),
      new ParamDefinition(new Param_String() { Name="Name",NickName="N",Description="Name" }, relevance: ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelTextureSlot() { Name="Colour 1",NickName="C1",Description="The first colour of the dots texture" }, relevance: ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelTextureSlot() { Name="Colour 2",NickName="C2",Description="The second colour of the dots texture" }, relevance: ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean() { Name="Swap Colours",NickName="Sc",Description="Swap colours" }, relevance: ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean() { Name="Super Sample",NickName="Ss",Description="Super Sample" }, relevance: ParamRelevance.Primary),

      new ParamDefinition(new Param_Integer() { Name="Composition Type",NickName="Ct",Description=
        "Composition Type: \r\n"+
        $"{(int)CompositionType.Maximum:D}) Maximum\r\n"+
        $"{(int)CompositionType.Addition:D}) Addition\r\n"+
        $"{(int)CompositionType.Subtraction:D}) Subtraction\r\n"+
        $"{(int)CompositionType.Multiplication:D}) Multiplication\r\n"+
        $"{(int)CompositionType.Average:D}) Average\r\n"+
        $"{(int)CompositionType.Standard:D}) Standard" }, relevance: ParamRelevance.Primary),

      new ParamDefinition(new Param_Number() { Name="Amplitude",NickName="A",Description="Amplitude [0.0..1.0]" }, relevance: ParamRelevance.Primary),
      new ParamDefinition(new Param_Number() { Name="Amplitude Variance",NickName="Av",Description="Amplitude Variance [0.0..1.0]" }, relevance: ParamRelevance.Primary),
      new ParamDefinition(new Param_Number() { Name="Hue Variance",NickName="Hv",Description="Hue Variance [0.0..1.0]" }, relevance: ParamRelevance.Primary),
      new ParamDefinition(new Param_Number() { Name="Saturation Variance",NickName="Sv",Description="Saturation Variance [0.0..1.0]" }, relevance: ParamRelevance.Primary),

      new ParamDefinition(new Param_Integer() { Name="Falloff Type",NickName="Ft",Description=
        "Falloff Type: \r\n"+
        $"{(int)FalloffType.Flat:D}) Flat\r\n"+
        $"{(int)FalloffType.Linear:D}) Linear\r\n"+
        $"{(int)FalloffType.Cubic:D}) Cubic\r\n"+
        $"{(int)FalloffType.Elliptic:D}) Elliptic" }, relevance: ParamRelevance.Primary),

      new ParamDefinition(new Param_Number() { Name="Radius",NickName="R",Description="Radius [0.0..1.0]" }, relevance: ParamRelevance.Primary),
      new ParamDefinition(new Param_Number() { Name="Radius Variance",NickName="Rv",Description="Radius Variance [0.0..1.0]" }, relevance: ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean() { Name="Rings",NickName="Rg",Description="Rings" }, relevance: ParamRelevance.Primary),
      new ParamDefinition(new Param_Number() { Name="Hole",NickName="H",Description="If the 'Rings' input is True, then this value will determine the width of the inner hole of the ring. [0.0..1.0]" }, relevance: ParamRelevance.Primary),
      new ParamDefinition(new Param_Number() { Name="Hole Variance",NickName="Hv",Description="Hole Variance. This value only applies if the 'Rings' input is True. [0.0..1.0]" }, relevance: ParamRelevance.Primary),

      new ParamDefinition(new Param_Integer() { Name="Sampler Type",NickName="St",Description=
        "Sampler Type: \r\n"+
        $"{(int)Sampler.BestCandidate:D}) Best Candidate\r\n"+
        $"{(int)Sampler.Stratified:D}) Stratified" }, relevance: ParamRelevance.Primary),

      new ParamDefinition(new Param_Integer() { Name="Number of Dots",NickName="Nd",Description="If the 'Sampler Type' is Best Candidate, then this value will determine the number of dots in the pattern. [0..10,000]" }, relevance: ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer() { Name="Pattern Size",NickName="Ps",Description="Pattern sample area size [0..100]" }, relevance: ParamRelevance.Primary),
      new ParamDefinition(new Param_Number() { Name="Probability",NickName="P",Description="If the 'Sampler Type' is Stratified, then this value will determines the probability of the dot appearing within the pattern sample area. [0.0..1.0]" }, relevance: ParamRelevance.Primary),
      new ParamDefinition(new Param_Number() { Name="Jitter",NickName="J",Description="If the 'Sampler Type' is Stratified, then this value will determines the amount of randomized jitter for each dot appearing within the pattern sample area. [0.0..1.0]" }, relevance: ParamRelevance.Primary),
    };

    public override GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;
    /// <summary>
    /// Grasshopper identifies the component in saved definitions by this GUID, so changing it would
    /// break existing files that contain the component.
    /// </summary>
    public override Guid ComponentGuid => new Guid("{3ae54c4a-ee24-45b2-b96e-9d40b654bd83}");

    protected override System.Drawing.Bitmap Icon => Resources.RenderDotsTexture_24x24;

    /// <summary>
    /// The name and nickname are the same string, and the category and subcategory come from
    /// ModuleOptions, so the component is grouped with the other material components.
    /// </summary>
    public Component_DotsTexture()
      : base("Dots Texture", "Dots Texture", "Create a procedural dots texture",
             ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory) { }

    /// <summary>
    /// The base class builds the component's parameters from these two arrays.
    /// </summary>
    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    /// <summary>
    /// Runs the base maintenance first, so the parameters exist before the three selector inputs
    /// are given their named values.
    /// </summary>
    public override void VariableParameterMaintenance()
    {
      base.VariableParameterMaintenance();

      // Composition type.
      var param_index = Params.IndexOfInputParam("Composition Type");
      // Looks the input up by name rather than position, so it still works when the zoomable
      // interface hides or shows parameters. A missing input (index -1) or one that is no longer
      // an integer parameter is skipped.
      if (param_index >= 0 && Params.Input[param_index] is Grasshopper.Kernel.Parameters.Param_Integer composition_type)
      {
        // Clearing first keeps repeated maintenance calls from piling up duplicate named values.
        composition_type.ClearNamedValues();
        composition_type.AddNamedValue("Maximum",(int)CompositionType.Maximum);
        composition_type.AddNamedValue("Addition",(int)CompositionType.Addition);
        composition_type.AddNamedValue("Subtraction",(int)CompositionType.Subtraction);
        composition_type.AddNamedValue("Multiplication",(int)CompositionType.Multiplication);
        composition_type.AddNamedValue("Average",(int)CompositionType.Average);
        composition_type.AddNamedValue("Standard",(int)CompositionType.Standard);
      }

      // Falloff type.
      param_index = Params.IndexOfInputParam("Falloff Type");
      // Same pattern as the composition input: the names map onto the FalloffType values 0 to 3.
      if (param_index >= 0 && Params.Input[param_index] is Grasshopper.Kernel.Parameters.Param_Integer falloff)
      {
        falloff.ClearNamedValues();
        falloff.AddNamedValue("Flat",(int)FalloffType.Flat);
        falloff.AddNamedValue("Linear",(int)FalloffType.Linear);
        falloff.AddNamedValue("Cubic",(int)FalloffType.Cubic);
        falloff.AddNamedValue("Elliptic",(int)FalloffType.Elliptic);
      }

      // Sampler type.
      param_index = Params.IndexOfInputParam("Sampler Type");
      // Only two named values are offered here, matching the two Sampler members.
      if (param_index >= 0 && Params.Input[param_index] is Grasshopper.Kernel.Parameters.Param_Integer sampler)
      {
        sampler.ClearNamedValues();
        sampler.AddNamedValue("Best Candidate",(int)Sampler.BestCandidate);
        sampler.AddNamedValue("Stratified",(int)Sampler.Stratified);
      }
    }

    /// <summary>
    /// The flow is read inputs, validate, rebuild the texture when any setting is given, and then
    /// publish outputs read back from the texture. Each early return leaves all outputs empty.
    /// </summary>
    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // Get data.
      int i = 0;
      // A false result for the Texture input ends the solve before any output is set. The later
      // reads ignore their results, and the code below treats a null value as leaving that setting
      // unchanged.
      if (!TryGetData(DA,inputs[i++].Param.Name,out ModelRenderTexture texture)) return;
      // The running index i advances once per read, so each call takes the next entry of the
      // inputs array; this line reads entry 1, Name.
      TryGetData(DA,inputs[i++].Param.Name,out string name);
      TryGetData(DA,inputs[i++].Param.Name,out ModelTextureSlot c1);
      TryGetData(DA,inputs[i++].Param.Name,out ModelTextureSlot c2);
      TryGetData(DA,inputs[i++].Param.Name,out bool? swapColours);
      TryGetData(DA,inputs[i++].Param.Name,out bool? superSample);
      // Integer selector inputs are read straight into nullable enums. Values outside the enum
      // range are handled by the clamps further down, not here.
      TryGetData(DA,inputs[i++].Param.Name,out CompositionType? compositionType);
      TryGetData(DA,inputs[i++].Param.Name,out double? amplitude);
      TryGetData(DA,inputs[i++].Param.Name,out double? amplitudeVariance);
      TryGetData(DA,inputs[i++].Param.Name,out double? hueVariance);
      TryGetData(DA,inputs[i++].Param.Name,out double? saturationVariance);
      TryGetData(DA,inputs[i++].Param.Name,out FalloffType? falloffType);
      TryGetData(DA,inputs[i++].Param.Name,out double? radius);
      TryGetData(DA,inputs[i++].Param.Name,out double? radiusVariance);
      TryGetData(DA,inputs[i++].Param.Name,out bool? rings);
      TryGetData(DA,inputs[i++].Param.Name,out double? holeSize);
      TryGetData(DA,inputs[i++].Param.Name,out double? holeSizeVariance);
      TryGetData(DA,inputs[i++].Param.Name,out Sampler? sampler);
      TryGetData(DA,inputs[i++].Param.Name,out int? numberOfDots);
      TryGetData(DA,inputs[i++].Param.Name,out int? patternSampleAreaSize);
      TryGetData(DA,inputs[i++].Param.Name,out double? stratifiedDotProbability);
      TryGetData(DA,inputs[i++].Param.Name,out double? stratifiedJitter);

      // Comparing the two as object references can only be equal when both are null, because a
      // string and a texture are never the same object. So valid is false only when there is
      // neither a texture nor a name. Later it decides whether the first output gets the texture
      // or null.
      var valid = (object)texture != (object)name;
      // The name checks run only when more inputs are shown than the Texture input alone.
      if (base.Params.Input.Count > 1)
      {
        // Validate names.
        if (!valid)
        {
          // With no texture and no name, the component only stops when some input carries data.
          // A component with nothing connected falls through and simply emits nothing.
          if (Params.Input.Sum(x => x.VolatileDataCount) > 0)
          {
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning,$"Assign a 'Name' to create a new texture, or use the 'Texture' input to modify an existing one.");
            return;
          }
        }

        // A supplied name that the model rejects ends the solve with an error, before any texture
        // is built or changed.
        if (name != null && !ModelComponent.IsValidComponentName(name))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error,$"'{name}' is not a valid texture name.");
          return;
        }
      }

      // Only the settings are tested, not the texture itself. A texture that arrives with no other
      // input is not rebuilt; it passes straight to the outputs as it came.
      if (AnyHasValue(
        name,
        c1,
        c2,
        superSample,
        swapColours,
        compositionType,
        amplitude,
        amplitudeVariance,
        hueVariance,
        saturationVariance,
        falloffType,
        radius,
        radiusVariance,
        rings,
        holeSize,
        holeSizeVariance,
        sampler,
        numberOfDots,
        patternSampleAreaSize,
        stratifiedDotProbability,
        stratifiedJitter))
      {
        // Starting from the incoming texture's attributes keeps every field that no input sets.
        // With no texture, fresh attributes are used and every field starts from the new content's
        // own state.
        var attributes = texture?.ToAttributes() ?? new ModelRenderTexture.Attributes();
        // A null name keeps the texture's current name, so an existing texture can be edited
        // without renaming it.
        if (name != null) attributes.Name = name;
        // With no render content yet, a new advanced dot texture is created. Content of another
        // type is replaced in the branch below, so from here on attributes.RenderTexture is a dot
        // texture whenever the type lookup succeeds.
        if (attributes.RenderTexture == null) attributes.RenderTexture = RenderContentType.NewContentFromTypeId(ContentUuids.AdvancedDotTextureType) as RenderTexture;
        else if (attributes.RenderTexture.TypeId != ContentUuids.AdvancedDotTextureType)
        {
          // A texture of a different type, such as a checker texture arriving on the Texture
          // input, is converted rather than edited in place, since its fields would not carry the
          // dot texture's field names.
          var content = RenderContentType.NewContentFromTypeId(ContentUuids.AdvancedDotTextureType) as RenderTexture;
          // MatchData carries over whatever data the old content shares with the new dot content
          // before the old one is dropped.
          content.MatchData(attributes.RenderTexture);
          attributes.RenderTexture = content;
        }
        // Colour slots are only applied when a slot was supplied; the null-conditional call skips
        // the child slot entirely otherwise, leaving its current colour or texture.
        c1?.ApplyToChildSlot(attributes.RenderTexture,"color-one",SlotType.Color);
        c2?.ApplyToChildSlot(attributes.RenderTexture,"color-two",SlotType.Color);
        // Each field is written only when its input has a value, so unconnected inputs never
        // overwrite values that came from the incoming texture.
        if (superSample != null) attributes.RenderTexture.Fields.Set("super-sample",superSample.Value);
        if (swapColours != null) attributes.RenderTexture.Fields.Set("swap-colors",swapColours.Value);
        // The enum is cast back to int and clamped to the range of the enum. For example, an input
        // of 9 is stored as 5 (Standard) and -2 as 0 (Maximum).
        if (compositionType != null) attributes.RenderTexture.Fields.Set("composition",RhinoMath.Clamp((int)compositionType,(int)CompositionType.Maximum,(int)CompositionType.Standard));
        // Unit-range settings are clamped to 0.0 to 1.0. An amplitude of 1.4 is stored as 1.0, and
        // the Amplitude output then reports 1.0, not 1.4.
        if (amplitude != null) attributes.RenderTexture.Fields.Set("amplitude",RhinoMath.Clamp(amplitude.Value,0.0,1.0));
        if (amplitudeVariance != null) attributes.RenderTexture.Fields.Set("amplitude-vary",RhinoMath.Clamp(amplitudeVariance.Value,0.0,1.0));
        if (hueVariance != null) attributes.RenderTexture.Fields.Set("hue-vary",RhinoMath.Clamp(hueVariance.Value,0.0,1.0));
        if (saturationVariance != null) attributes.RenderTexture.Fields.Set("saturation-vary",RhinoMath.Clamp(saturationVariance.Value,0.0,1.0));
        if (falloffType != null) attributes.RenderTexture.Fields.Set("fall-off-type",RhinoMath.Clamp((int)falloffType,(int)FalloffType.Flat,(int)FalloffType.Elliptic));
        if (radius != null) attributes.RenderTexture.Fields.Set("radius",RhinoMath.Clamp(radius.Value,0.0,1.0));
        if (radiusVariance != null) attributes.RenderTexture.Fields.Set("radius-vary",RhinoMath.Clamp(radiusVariance.Value,0.0,1.0));
        if (rings != null) attributes.RenderTexture.Fields.Set("rings",rings.Value);
        if (holeSize != null) attributes.RenderTexture.Fields.Set("ring-radius",RhinoMath.Clamp(holeSize.Value,0.0,1.0));
        if (holeSizeVariance != null) attributes.RenderTexture.Fields.Set("ring-radius-vary",RhinoMath.Clamp(holeSizeVariance.Value,0.0,1.0));
        if (sampler != null) attributes.RenderTexture.Fields.Set("sampler-type",RhinoMath.Clamp((int)sampler,(int)Sampler.BestCandidate,(int)Sampler.Stratified));
        // The dot count is clamped to 0 to 10,000 whichever sampler is chosen; 12000 is stored as
        // 10000.
        if (numberOfDots != null) attributes.RenderTexture.Fields.Set("best-candidate-number-of-dots",RhinoMath.Clamp(numberOfDots.Value,0,10000));
        // The pattern sample area size is an integer clamped to 0 to 100, so 250 becomes 100 and
        // -5 becomes 0.
        if (patternSampleAreaSize != null) attributes.RenderTexture.Fields.Set("sample-area-size",RhinoMath.Clamp(patternSampleAreaSize.Value,0,100));
        if (stratifiedDotProbability != null) attributes.RenderTexture.Fields.Set("stratified-dot-probability",RhinoMath.Clamp(stratifiedDotProbability.Value,0.0,1.0));
        if (stratifiedJitter != null) attributes.RenderTexture.Fields.Set("stratified-jitter",RhinoMath.Clamp(stratifiedJitter.Value,0.0,1.0));

        // The edited attributes become the new texture that every output below reads from. If the
        // conversion does not yield a ModelRenderTexture, texture becomes null and no output is
        // set.
        texture = attributes.ToModelData() as ModelRenderTexture;
      }

      // Set data.
      if (texture != null)
      {
        // Restarts the running index so each TrySetData call lines up with the next entry of the
        // outputs array.
        i = 0;
        // The texture goes out only when valid is true, meaning a texture or a name was supplied.
        // Otherwise this output gets null while the settings outputs below still report the
        // texture's fields.
        TrySetData(DA,outputs[i++].Param.Name,() => valid ? texture : null);
        // Passes a lambda rather than a value, so the name is read from the finished texture,
        // including a name that came from the incoming texture rather than the Name input.
        TrySetData(DA,outputs[i++].Param.Name,() => texture.Name);
        TrySetData(DA,outputs[i++].Param.Name,() => texture.GetTextureSlot("color-one"));
        TrySetData(DA,outputs[i++].Param.Name,() => texture.GetTextureSlot("color-two"));
        // The settings outputs read the stored fields back by the same names used when writing
        // them. They report the clamped values, or the values the incoming texture already held,
        // not the raw inputs.
        TrySetData(DA,outputs[i++].Param.Name,() => texture.GetFieldValue<bool>("swap-colors"));
        TrySetData(DA,outputs[i++].Param.Name,() => texture.GetFieldValue<bool>("super-sample"));
        TrySetData(DA,outputs[i++].Param.Name,() => texture.GetFieldValue<int>("composition"));
        TrySetData(DA,outputs[i++].Param.Name,() => texture.GetFieldValue<double>("amplitude"));
        TrySetData(DA,outputs[i++].Param.Name,() => texture.GetFieldValue<double>("amplitude-vary"));
        TrySetData(DA,outputs[i++].Param.Name,() => texture.GetFieldValue<double>("hue-vary"));
        TrySetData(DA,outputs[i++].Param.Name,() => texture.GetFieldValue<double>("saturation-vary"));
        TrySetData(DA,outputs[i++].Param.Name,() => texture.GetFieldValue<int>("fall-off-type"));
        TrySetData(DA,outputs[i++].Param.Name,() => texture.GetFieldValue<double>("radius"));
        TrySetData(DA,outputs[i++].Param.Name,() => texture.GetFieldValue<double>("radius-vary"));
        TrySetData(DA,outputs[i++].Param.Name,() => texture.GetFieldValue<bool>("rings"));
        TrySetData(DA,outputs[i++].Param.Name,() => texture.GetFieldValue<double>("ring-radius"));
        TrySetData(DA,outputs[i++].Param.Name,() => texture.GetFieldValue<double>("ring-radius-vary"));
        TrySetData(DA,outputs[i++].Param.Name,() => texture.GetFieldValue<int>("sampler-type"));
        TrySetData(DA,outputs[i++].Param.Name,() => texture.GetFieldValue<int>("best-candidate-number-of-dots"));
        TrySetData(DA,outputs[i++].Param.Name,() => texture.GetFieldValue<int>("sample-area-size"));
        TrySetData(DA,outputs[i++].Param.Name,() => texture.GetFieldValue<double>("stratified-dot-probability"));
        TrySetData(DA,outputs[i++].Param.Name,() => texture.GetFieldValue<double>("stratified-jitter"));
      }
    }
  }
}
