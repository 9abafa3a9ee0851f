using System;
using System.Threading.Tasks;

using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Diagnostics;

using Eto.Drawing;

namespace RhinoCodePlatform.GH.Context
{
    /// <summary>
    /// Default script object working on top of a <see cref="Grasshopper.Kernel.IGH_ActiveObject"/>.
    /// </summary>
    public interface IScriptObject : IScriptComponent, IScriptAttribute
    {
        #region PROPERTIES

        /// <summary>
        /// <c>true</c> when the script object is managed by an external
        /// script editor e.g. the RhinoCode Editor; otherwise <c>false</c>.
        /// </summary>
        bool HasExternScript { get; set; }

        /// <summary>
        /// <c>true</c> when the script object should capture the script in
        /// the GH file e.g. load the script from file and save it; otherwise <c>false</c>.
        /// </summary>
        bool CaptureScript { get; set; }

        /// <summary>
        /// <c>true</c> when the script object should capture the output
        /// of the script; otherwise <c>false</c>.
        /// </summary>
        bool CaptureOutput { get; set; }

        /// <summary>
        /// <c>true</c> when there is a script attached to the object; otherwise <c>false</c>.
        /// </summary>
        bool HasScript { get; }

        /// <summary>
        /// <c>true</c> when the currently attached script has any diagnosis info; otherwise <c>false</c>.
        /// </summary>
        bool HasErrors { get; }

        #endregion


        #region SCRIPT STATE

        /// <summary>
        /// Tries to get the attached script of this object.
        /// </summary>
        /// <remarks>Use this method to get the <see cref="Code"/> object at runtime.</remarks>
        /// <param name="code">
        /// The found <see cref="Code"/>; otherwise <c>null</c>
        /// if no script is attached.
        /// </param>
        /// <returns>
        /// <c>true</c> when a script is attached to this object;
        /// otherwise <c>false</c>.
        /// </returns>
        bool TryGetCode(out Code code);

        /// <summary>
        /// Applies all parameters from this object to the
        /// attached code execution.
        /// </summary>
        void ParamsApply();

        /// <summary>
        /// Collects all parameters of this object after
        /// the execution of the code.
        /// </summary>
        void ParamsCollect();

        /// <summary>
        /// Saves the current state of the object as a script state
        /// assigned to the given name.
        /// </summary>
        /// <param name="name">The name to assign the state.</param>
        void RecordScriptState(string name);
        #endregion


        #region REBUILD, RECOMPUTE, EXPIRE

        /// <summary>
        /// Synchronizes the changes on this component with the execution
        /// mode of the attached <see cref="Code"/>.
        /// </summary>
        Task ReBuild();

        /// <summary>
        /// Synchronizes the changes on this component with the execution
        /// mode of the attached <see cref="Code"/>.
        /// </summary>
        /// <param name="kind">The execution mode to build the code as.</param>
        Task ReBuild(BuildKind kind);

        /// <summary>
        /// Synchronizes the changes on this component with the execution
        /// mode of the attached <see cref="Code"/> and executes the
        /// code immediately afterwards.
        /// </summary>
        Task ReCompute();

        /// <summary>
        /// Synchronizes the changes on this component with the execution
        /// mode of the attached <see cref="Code"/> and executes the
        /// code immediately afterwards.
        /// </summary>
        /// <param name="kind">The execution mode to build the code as.</param>
        Task ReCompute(BuildKind kind);

        /// <summary>
        /// Only Redraw the object.
        /// </summary>
        void ReDraw();

        /// <summary>
        /// Guarantees this object and the attached script to be expired.
        /// </summary>
        void Expire();
        #endregion


        #region OBJECT PROPERTIES

        /// <summary>
        /// Gets the bounding box of the current UI version of this object.
        /// </summary>
        /// <remarks>To check the bounds on the canvas use <c>Grasshopper.Instances.ActiveCanvas.Viewport.VisiblePort</c>.</remarks>
        /// <returns>The bounds of this object.</returns>
        Rectangle GetBounds();

        /// <summary>
        /// Adds a diagnosis to this script object.
        /// </summary>
        /// <param name="diagnosis">The diagnosis containing the data.</param>
        void AddError(Diagnosis diagnosis);

        /// <summary>
        /// Adds a diagnosis to this script object.
        /// </summary>
        /// <param name="context">The <see cref="BuildContext"/> as source of the diagnoses.</param>
        /// <param name="diagnosis">The diagnosis containing the data.</param>
        void AddError(BuildContext context, Diagnosis diagnosis);

        /// <summary>
        /// Adds a diagnosis to this script object.
        /// </summary>
        /// <param name="context">The <see cref="BuildContext"/> as source of the diagnoses.</param>
        /// <param name="exception">The exception coming from the persistent host that was not
        /// catched as a <see cref="Diagnosis"/> object.
        /// </param>
        void AddError(BuildContext context, Exception exception);

        /// <summary>
        /// Modifies the object without changing its content.
        /// </summary>
        void Modify();

        /// <summary>
        /// Saves the script.
        /// </summary>
        void Save();
        #endregion
    }
}
