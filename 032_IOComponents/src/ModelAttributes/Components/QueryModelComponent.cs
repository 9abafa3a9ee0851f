using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Render;

using Grasshopper;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Special;
using drawing = System.Drawing;


#if RHINO_8

namespace IOComponents.ModelAttributes.Components
{
    public abstract class QueryModelComponent : ZuiComponent
    {

        static bool SolutionPending;

        private bool _ExpireScheduled;
        private bool? _DocumentModified;
        private bool _AutoUpdate = true;

        private readonly HashSet<IGH_ActiveObject> LoopSources = new HashSet<IGH_ActiveObject>();

        protected QueryModelComponent(string name, string nickname, string description,
          string category, string subCategory)
          : base(name, nickname, description, category, subCategory)
        {
        }


        static QueryModelComponent()
        {
            Instances.CanvasCreatedEventHandler Canvas_Created = null;
            Canvas_Created = canvas =>
            {
                Instances.CanvasCreated -= Canvas_Created;
                Instances.DocumentEditor.Activated += DocumentEditor_Activated;
            };
            Grasshopper.Instances.CanvasCreated += Canvas_Created;

            Instances.CanvasDestroyedEventHandler Canvas_Destroyed = null;
            Canvas_Destroyed = canvas =>
            {
                Instances.DocumentEditor.Activated -= DocumentEditor_Activated;
                Instances.CanvasDestroyed -= Canvas_Destroyed;
            };
            Grasshopper.Instances.CanvasDestroyed += Canvas_Destroyed;
        }

        private static void DocumentEditor_Activated(object sender, EventArgs e)
        {
            if (!SolutionPending || !(sender is GH_DocumentEditor))
                return;

            GH_Canvas canvas = Instances.ActiveCanvas;
            if (canvas == null)
                return;

            SolutionPending = false;

            canvas.Enabled = true;
            var doc = canvas.Document;
            if (doc != null)
            {
                doc.Enabled = true;
                doc.NewSolution(false);
            }
        }

        /// <summary>
        /// Get or set the auto update state.
        /// </summary>
        public bool AutoUpdate
        {
            get => _AutoUpdate;
            set
            {
                if (_AutoUpdate == value)
                    return;

                _AutoUpdate = value;

                if (value)
                    EnableModelHandlers();
                else DisableModelHandlers();
            }
        }

        public override bool Locked
        {
            get => base.Locked;
            set
            {
                if (base.Locked == value)
                    return;

                base.Locked = value;

                if (value)
                    DisableModelHandlers();
                else
                    EnableModelHandlers();
            }
        }

        #region Model management methods


        public override void AddedToDocument(GH_Document document)
        {
            base.AddedToDocument(document);
            EnableModelHandlers();
        }

        public override void RemovedFromDocument(GH_Document document)
        {
            DisableModelHandlers();
            base.RemovedFromDocument(document);
        }

        public override void DocumentContextChanged(GH_Document document, GH_DocumentContext context)
        {
            switch (context)
            {
                case GH_DocumentContext.Unloaded:
                case GH_DocumentContext.Close:
                case GH_DocumentContext.Lock:
                    DisableModelHandlers();
                    break;
                case GH_DocumentContext.Loaded:
                case GH_DocumentContext.Open:
                case GH_DocumentContext.Unlock:
                    EnableModelHandlers();
                    break;
            }
        }

        protected void EnableModelHandlers()
        {
            if (Locked || !_AutoUpdate)
                return;

            AddModelHandlers();
        }

        protected void DisableModelHandlers()
        {
            RemoveModelHandlers();
        }

        protected virtual void AddModelHandlers()
        {
            RemoveModelHandlers();

            // Document Context Handlers
            Rhino.RhinoDoc.NewDocument += OnNewDocument;
            Rhino.RhinoDoc.EndOpenDocumentInitialViewUpdate += OnEndOpenDocument;
            Rhino.RhinoDoc.CloseDocument += OnCloseDocument;

            // Undo/redo Handlers
            Rhino.Commands.Command.UndoRedo += UndoRedoEvent;

            // Modification Handlers
            // Managed by derived classes to provide fine grained control.
        }

        protected virtual void RemoveModelHandlers()
        {
            // Undo/redo Handlers
            Rhino.Commands.Command.UndoRedo -= UndoRedoEvent;

            // Document Context Handlers
            Rhino.RhinoDoc.CloseDocument -= OnCloseDocument;
            Rhino.RhinoDoc.EndOpenDocumentInitialViewUpdate -= OnEndOpenDocument;
            Rhino.RhinoDoc.NewDocument -= OnNewDocument;
        }

        protected bool IsActiveDocument(uint documentSN)
        {
            return documentSN == Instances.ActiveRhinoDoc.RuntimeSerialNumber;
        }

        private void OnNewDocument(object sender, Rhino.DocumentEventArgs e)
        {
            ExpireSolution(true);
        }

        private void OnEndOpenDocument(object sender, Rhino.DocumentOpenEventArgs e)
        {
            if (e.Reference || e.Merge)
                return;

            ExpireSolution(true);
        }

        private void OnCloseDocument(object sender, Rhino.DocumentEventArgs e)
        {
            // Manually expire to eliminate the use the active document property.
            ExpireSolution(false);
            OnDisplayExpired(false);
        }

        private void UndoRedoEvent(object sender, Rhino.Commands.UndoRedoEventArgs e)
        {
            if (!e.IsBeforeEndRecording)
                return;

            if (_DocumentModified != null)
            {
                GH_Canvas canvas = Instances.ActiveCanvas;
                if (canvas != null)
                {
                    canvas.Enabled = !SolutionPending;
                    canvas.Document.Enabled = canvas.Enabled;
                }

                _DocumentModified = null;
                ExpireNextSolution();
            }
        }

        public void ExpireNextSolution()
        {
            if (_ExpireScheduled == false)
            {
                var document = OnPingDocument();
                if (document != null)
                {
                    _ExpireScheduled = true;
                    document.ScheduleSolution(
                      document.SolutionDepth == 0 ? 100 : 1000,
                      d =>
                      {
                          _ExpireScheduled = false;
                          LoopSources.Clear();
                          ExpireSolution(false);
                      }
                    );
                }
                else
                    ExpireSolution(false);
            }
        }


        protected void DocumentModified(Rhino.RhinoDoc document)
        {
            if (this.Phase == GH_SolutionPhase.Blank)
                return;
            if (Phase == GH_SolutionPhase.Collecting)
                return;


            // Expire the component if model has changed.
            if (!IsActiveDocument(document.RuntimeSerialNumber))
                return;

            if (!document.UndoActive && !document.RedoActive)
            {
                var grasshopper = OnPingDocument();

                if ((grasshopper is object) && (grasshopper.SolutionState == GH_ProcessStep.Process))
                {
                    // Get the active object.
                    var expiringObject = Component_Bake.ActiveBacker;

                    if (expiringObject is object)
                    {

                        // In a loop.
                        var message = $"'{expiringObject.Name}' expired '{Name}'.";
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, message);

                        if (LoopSources.Add(expiringObject))
                            OnDisplayExpired(false);

                    }
                    else
                    {
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"Some other component expired '{Name}'.");
                    }

                }
            }

            // Make sure we cleanup after ourselves, again, only if needed.
            if (!document.UndoRecordingIsActive)
            {
                ExpireNextSolution();
                return;
            }

            var enableSolution = document.UndoActive || document.RedoActive;

            SolutionPending = SolutionPending || enableSolution;
            _DocumentModified = (_DocumentModified ?? false) || !enableSolution;
        }

        private static string ElementFullName(ModelComponent element)
        {
            if (element is Layer)
                return ((Layer)element).FullPath;
            else
                return element.Name;
        }

        protected static bool PassFilter(ModelComponent element, String name)
        {
            if (string.IsNullOrEmpty(name))
                return false;

            // Check whether to ignore internal referenced blocks.
            if (element.IsReference)
                return false;

            // Check wildCardFilter.
            if (null != name && !Utility.LikeOperator(ElementFullName(element), name))
                return false;

            return true;
        }

        protected static bool PassFilter(ObjectAttributes element, String name)
        {
            if (string.IsNullOrEmpty(name))
                return false;

            // Check wildCardFilter.
            if (null != name && !Utility.LikeOperator(element.Name, name))
                return false;

            return true;
        }

        protected static bool PassFilter(RhinoView element, String name)
        {
            if (string.IsNullOrEmpty(name))
                return false;

            // Check wildCardFilter.
            if (null != name && !Utility.LikeOperator(element.MainViewport.Name, name))
                return false;

            return true;
        }


        protected static bool PassFilter(RenderContent element, String name)
        {
            // Check whether to ignore internal referenced blocks.
            if (element.IsReference())
                return false;

            // Check wildCardFilter.
            if (null != name && !Utility.LikeOperator(element.Name, name))
                return false;

            return true;
        }
        #endregion

        #region UI methods

        protected class QueryAttributes : ExpireButtonAttributes
        {
            public QueryAttributes(QueryModelComponent owner) : base(owner)
            {
            }

            protected override string DisplayText => "Update";

            protected override bool Visible => !((QueryModelComponent)Owner).AutoUpdate;

            protected override void Render(GH_Canvas canvas, drawing.Graphics graphics, GH_CanvasChannel channel)
            {
                base.Render(canvas, graphics, channel);

                switch (channel)
                {
                    case GH_CanvasChannel.Groups:
                        if (Owner is QueryModelComponent isParent)
                        {
                            foreach (var expiringObject in isParent.LoopSources.OfType<IGH_Component>())
                            {
                                var color = Selected ? GH_Skin.palette_warning_selected.Fill : GH_Skin.palette_warning_standard.Fill;

                                drawing.PointF p0 = expiringObject.Params.Output[0].Attributes.OutputGrip;
                                GH_TimerAttributes.RenderTimerConnection(graphics, p0, GH_Convert.ToRectangle(Bounds), color, false);
                            }
                        }

                        break;

                }
            }
        }

        public override void CreateAttributes()
        {
            Attributes = new QueryAttributes(this);
        }

        public override void AppendAdditionalMenuItems(ToolStripDropDown menu)
        {
            base.AppendAdditionalMenuItems(menu);
            Menu_AppendSeparator(menu);
            Menu_AppendItem(menu, "Update Automatically", Menu_UpdateAutomatically, true, AutoUpdate);
        }

        private void Menu_UpdateAutomatically(object sender, EventArgs e)
        {
            if (OnPingDocument() == null)
                return;

            RecordUndoEvent($"{Name} : Auto Update {(AutoUpdate ? "Disabled" : "Enabled")}");
            AutoUpdate = !AutoUpdate;

            Attributes.ExpireLayout();
            OnDisplayExpired(true);
        }

        #endregion

        #region IO methods

        public override bool Write(GH_IO.Serialization.GH_IWriter writer)
        {
            if (!base.Write(writer))
                return false;

            writer.SetBoolean("AutoUpdateState", _AutoUpdate);

            return true;
        }

        public override bool Read(GH_IO.Serialization.GH_IReader reader)
        {
            if (!base.Read(reader))
                return false;

            if (!reader.TryGetBoolean("AutoUpdateState", ref _AutoUpdate))

                _AutoUpdate = true;

            return true;
        }

        #endregion
    }


}

#endif
