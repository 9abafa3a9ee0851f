/*
 * Defines the parameter tables the checker texture component exposes: eight inputs and eight
 * outputs, each pairing a Grasshopper parameter with a relevance. The entries line up one to one
 * with the positional reads and writes in SolveInstance. Adding, removing or reordering an entry
 * therefore means changing those calls too, or values land on the wrong parameter.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;

using Rhino.Render;

using IOComponents.Properties;

using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;

namespace IOComponents.Rhinoceros.Render
{
  partial class Component_CheckerTexture
  {
    /// <summary>
    /// Runs once before the class is first used, so every instance shares the two arrays built
    /// here.
    /// </summary>
    static Component_CheckerTexture()
    {
      // Every input is optional, so any subset can be wired; the texture is the binding input and
      // the rest are primary. Dimension accepts any integer, though only 2 and 3 have meaning;
      // other values are clamped to that range when the content type is chosen. The colour inputs
      // feed the "color-one" and "color-two" slots, and the three booleans feed the swap,
      // super-sample and remap fields.
      inputs = new ParamDefinition[]
      {
        new ParamDefinition(new Param_ModelRenderTexture()
        {
          Name = "Texture",
          NickName = "T",
          Description = "Texture",
          Optional = true
        },
        ParamRelevance.Binding),

        new ParamDefinition(new Param_String()
        {
          Name = "Name",
          NickName = "N",
          Description = "Name",
          Optional = true
        },
        ParamRelevance.Primary),

        new ParamDefinition(new Param_Integer()
        {
          Name = "Dimension",
          NickName = "D",
          Description = "Pattern Dimensions:\r\n" +
                        "2) 2D Pattern\r\n" +
                        "3) 3D Pattern\r\n",
          Optional = true
        },
        ParamRelevance.Primary),

        new ParamDefinition(new Param_ModelTextureSlot()
        {
          Name = "Colour 1",
          NickName = "C1",
          Description = "The first colour of the checker texture",
          Optional = true
        },
        ParamRelevance.Primary),

        new ParamDefinition(new Param_ModelTextureSlot()
        {
          Name = "Colour 2",
          NickName = "C2",
          Description = "The second colour of the checker texture",
          Optional = true
        },
        ParamRelevance.Primary),

        new ParamDefinition(new Param_Boolean()
        {
          Name = "Swap Colours",
          NickName = "Sc",
          Description = "Swap colours",
          Optional = true
        },
        ParamRelevance.Primary),

        new ParamDefinition(new Param_Boolean()
        {
          Name = "Super Sample",
          NickName = "Ss",
          Description = "Super Sample",
          Optional = true
        },
        ParamRelevance.Primary),

        new ParamDefinition(new Param_Boolean()
        {
          Name = "Remap Tile",
          NickName = "Rt",
          Description = "Remap textures to the tile size",
          Optional = true
        },
        ParamRelevance.Primary)
      };

      // The outputs mirror the inputs name for name and report the texture's state after any
      // edits. Dimension reports null for a texture that is neither checker type, and the texture
      // output is empty when no texture or name was given.
      outputs = new ParamDefinition[]
      {
        new ParamDefinition(new Param_ModelRenderTexture()
        {
          Name = "Texture",
          NickName = "T",
          Description = "Texture"
        },
        ParamRelevance.Binding),

        new ParamDefinition(new Param_String()
        {
          Name = "Name",
          NickName = "N",
          Description = "Name"
        },
        ParamRelevance.Primary),

        new ParamDefinition(new Param_Integer()
        {
          Name = "Dimension",
          NickName = "D",
          Description = "Pattern Dimensions:\r\n" +
                        "2) 2D Pattern\r\n" +
                        "3) 3D Pattern\r\n"
        },
        ParamRelevance.Primary),

        new ParamDefinition(new Param_ModelTextureSlot()
        {
          Name = "Colour 1",
          NickName = "C1",
          Description = "The first colour of the checker texture"
        },
        ParamRelevance.Primary),

        new ParamDefinition(new Param_ModelTextureSlot()
        {
          Name = "Colour 2",
          NickName = "C2",
          Description = "The second colour of the checker texture"
        },
        ParamRelevance.Primary),

        new ParamDefinition(new Param_Boolean()
        {
          Name = "Swap Colours",
          NickName = "Sc",
          Description = "Swap colours",
          Optional = true
        },
        ParamRelevance.Primary),

        new ParamDefinition(new Param_Boolean()
        {
          Name = "Super Sample",
          NickName = "Ss",
          Description = "Super Sample",
          Optional = true
        },
        ParamRelevance.Primary),

        new ParamDefinition(new Param_Boolean()
        {
          Name = "Remap Tile",
          NickName = "Rt",
          Description = "Remap textures to the tile size"
        },
        ParamRelevance.Primary)
      };
    }
  }
}
