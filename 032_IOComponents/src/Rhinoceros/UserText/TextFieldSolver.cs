using Grasshopper.Kernel;
using System.Collections.Generic;
using System.Linq;

namespace IOComponents.Rhinoceros.UserText
{
    /// <summary>
    /// One text field function the Text Field Expression component can build: its inputs and the
    /// solver that writes the field expression, taken from the presets of
    /// <see cref="Component_FormulaPreset"/>. Its id is "Category-Name", e.g. "Object-UserText".
    /// </summary>
    public class TextFieldSolver
    {
        public string Category { get; }
        public string Name { get; }
        public string Id => $"{Category}-{Name}";

        readonly string Preset;

        TextFieldSolver(string category, string name, string preset)
        {
            Category = category;
            Name = name;
            Preset = preset;
        }

        /// <summary>The input templates; a component adds twins of them.</summary>
        public IGH_Param[] Params => Component_FormulaPreset.AllPresets[Preset].Item1;

        /// <summary>Reads the inputs and writes the field expression to output 0.</summary>
        public void Solve(IGH_Component owner, IGH_DataAccess DA) => Component_FormulaPreset.AllPresets[Preset].Item2(DA, owner);

        /// <summary>The solvers by id, in menu order.</summary>
        public static IReadOnlyDictionary<string, TextFieldSolver> Solvers { get; } = new[]
        {
            new TextFieldSolver("Object", "Area", "Area"),
            new TextFieldSolver("Object", "CurveLength", "Curve Length"),
            new TextFieldSolver("Object", "ObjectLayer", "Object Layer"),
            new TextFieldSolver("Object", "ObjectName", "Object Name"),
            new TextFieldSolver("Object", "PointCoordinate", "Point Coordinate"),
            new TextFieldSolver("Object", "UserText", "Attribute User Text"),
            new TextFieldSolver("Object", "Volume", "Volume"),
            new TextFieldSolver("Block", "BlockAttributeText", "Block Attribute Text"),
            new TextFieldSolver("Block", "BlockInstanceCount", "Block Instance Count"),
            new TextFieldSolver("Block", "BlockInstanceName", "Block Instance Name"),
            new TextFieldSolver("Document", "Date", "Date"),
            new TextFieldSolver("Document", "DateModified", "Date Modified"),
            new TextFieldSolver("Document", "DocumentText", "Document User Text"),
            new TextFieldSolver("Document", "FileName", "File Name"),
            new TextFieldSolver("Document", "ModelUnits", "Model Units"),
            new TextFieldSolver("Document", "Notes", "Notes"),
            new TextFieldSolver("Layout", "NumPages", "Number of Pages"),
            new TextFieldSolver("Layout", "PageHeight", "Page Height"),
            new TextFieldSolver("Layout", "PageName", "Page Name"),
            new TextFieldSolver("Layout", "PageNumber", "Page Number"),
            new TextFieldSolver("Layout", "PageWidth", "Page Width"),
            new TextFieldSolver("Layout", "PaperName", "Paper Name"),
        }.ToDictionary(x => x.Id);
    }
}
