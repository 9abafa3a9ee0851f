/*
 * Defines two Grasshopper canvas classes that do not reference each other. SaveLogo is a component
 * that writes the 24x24 icon of every other active object in its document to disk, one numbered
 * image file per object, but only on solutions where its boolean input is true. GlassAttExtend is
 * a component attributes class that lays out a fixed 100x100 circular body holding five round text
 * buttons. The owning component sets pressed states and subscribes to five button events. Layout
 * computes the button rectangles, Render reads them together with the pressed flags, and the mouse
 * overrides hit-test against them to raise the events.
 */
#region 
using System;
using System.Collections.Generic;
using System.Drawing;

using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Data;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;

using System.Windows.Forms;
using GH_IO.Serialization;
using System.Linq;
using System.Threading;
using System.Collections.Concurrent;
using System.IO;
using Grasshopper.Kernel.Special;
using System.Runtime.CompilerServices;
using Glasses.Properties;
using Grasshopper.Kernel.Attributes;
using Grasshopper.GUI.Canvas.Interaction;
#endregion
namespace Glasses
{
    /// <summary>
    /// Component with two inputs and no outputs; its only effect is writing image files during
    /// SolveInstance.
    /// </summary>
    public class SaveLogo : GH_Component
    {

        protected override System.Drawing.Bitmap Icon => Glasses.Properties.Resources.copyLogo;
        public override Guid ComponentGuid => new Guid("{9e321154-af2d-4322-8845-0ec517ae72ce}");

        /// <summary>
        /// Holds the document found on the most recent solution with the save flag set; it stays
        /// null until the first such solution.
        /// </summary>
        GH_Document ghDocument = null;

        /// <summary>
        /// Registers the component under the "Params" tab and the "Glasses" panel.
        /// </summary>
        public SaveLogo()
              : base("Save Logo", "logo", "保存文档中电池的图标",
                  "Params", "Glasses")
        {
        }

        /// <summary>
        /// Input 0 is a single text path, file name included. Input 1 is a single boolean that
        /// defaults to false, so nothing is written until it is set true.
        /// </summary>
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddTextParameter("Path", "path", "保存路径，包含文件名", GH_ParamAccess.item);
            pManager.AddBooleanParameter("bool", "b", "是否保存", GH_ParamAccess.item, false);
        }


        /// <summary>
        /// No outputs are registered; results exist only as files on disk.
        /// </summary>
        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            
        }

        /// <summary>
        /// Reads the path and the flag, then saves one icon per active object. The path is only
        /// read, never checked, so its contents go straight into the file names.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            string path = "";
            DA.GetData(0, ref path);

            bool execute = false;
            DA.GetData(1, ref execute);
            // Any solution with the flag false returns before touching the document or the file
            // system. The files are rewritten on every solution in which it stays true.
            if (!execute) return;

            // The document is looked up anew on each saving run, so objects added since the last
            // run are included.
            ghDocument = OnPingDocument();
            var activeObjects =ghDocument.ActiveObjects();
            // The index i counts positions in ActiveObjects including this component itself.
            // Because this component is skipped, the numbering has a gap where it sits.
            for (int i = 0; i < activeObjects.Count; i++)
            {
                
                IGH_ActiveObject obj = activeObjects[i];
                if (obj == this) continue;
                Bitmap bitmap = obj.Icon_24x24;
                // The index goes in front of the last dot so the extension is kept. For example,
                // "icons/logo.png" with i = 3 gives "icons/logo_3.png". With no dot, dot becomes
                // the path length, so "logo" gives "logo_3".
                int dot = path.LastIndexOf('.');
                if (dot < 0) dot = path.Length;
                string newpath = path.Substring(0, dot) + "_" + i + path.Substring(dot);
                // Each file is written straight from the object's own icon bitmap. An existing
                // file with the same name is replaced.
                bitmap.Save(newpath);
               
            }
        }

    }

    #region GlassAttExtend 按钮
    /// <summary>
    /// Replaces the standard component drawing with a dotted circle containing five capsule
    /// buttons. Buttons 2 to 5 fire their event on a single left click, and button 1 fires only on
    /// a left double click.
    /// </summary>
    public class GlassAttExtend : GH_ComponentAttributes
    {
        /// <summary>
        /// 委托
        /// </summary>
        /// <param name="sender"></param>
        public delegate void Button_Handler(object sender);

        #region 参数
        /// <summary>
        /// Captions drawn inside buttons 1 to 5, in the same order as the bounds and events.
        /// </summary>
        private string btnText1;
        private string btnText2;
        private string btnText3;
        private string btnText4;
        private string btnText5;

        /// <summary>
        /// Pressed states for buttons 1 to 5. Render draws a pressed button with the white palette
        /// and an unpressed one with the black palette.
        /// </summary>
        private bool btnPressed1 = false;
        private bool btnPressed2 = false;
        private bool btnPressed3 = false;
        private bool btnPressed4 = false;
        private bool btnPressed5 = false;



        /// <summary>
        /// Backing delegates for the five public events. Handlers are invoked directly from the
        /// mouse overrides, and a null field means the click is passed on to the base class.
        /// </summary>
        private Button_Handler MouseDownEvent1;
        private Button_Handler MouseDownEvent2;
        private Button_Handler MouseDownEvent3;
        private Button_Handler MouseDownEvent4;
        private Button_Handler MouseDownEvent5;


        #endregion

        #region 属性
        /// <summary>
        /// The setter only stores the flag and requests no redraw, so the new colour appears on the
        /// next canvas repaint.
        /// </summary>
        public bool BtnPressed1
        {
            get { return btnPressed1; }
            set { btnPressed1 = value; }

        }
        public bool BtnPressed2
        {
            get { return btnPressed2; }
            set { btnPressed2 = value; }

        }
        public bool BtnPressed3
        {
            get { return btnPressed3; }
            set { btnPressed3 = value; }

        }

        public bool BtnPressed4
        {
            get { return btnPressed4; }
            set { btnPressed4 = value; }

        }
        public bool BtnPressed5
        {
            get { return btnPressed5; }
            set { btnPressed5 = value; }

        }

        /// <summary>
        /// Caption setters also only store the text; it is read again at the next Render.
        /// </summary>
        public string ButtonText1
        {
            get { return btnText1; }
            set { btnText1 = value; }
        }
        public string ButtonText2
        {
            get { return btnText2; }
            set { btnText2 = value; }
        }
        public string ButtonText3
        {
            get { return btnText3; }
            set { btnText3 = value; }
        }

        public string ButtonText4
        {
            get { return btnText4; }
            set { btnText4 = value; }
        }
        public string ButtonText5
        {
            get { return btnText5; }
            set { btnText5 = value; }
        }

        /// <summary>
        /// Filled by Layout and read by Render and both mouse overrides. Before the first Layout
        /// each is an empty rectangle at the origin, so no click can hit it.
        /// </summary>
        private Rectangle ButtonBounds1
        {
            get;
            set;
        }

        private Rectangle ButtonBounds2
        {
            get;
            set;
        }
        private Rectangle ButtonBounds3
        {
            get;
            set;
        }

        private Rectangle ButtonBounds4
        {
            get;
            set;
        }
        private Rectangle ButtonBounds5
        {
            get;
            set;
        }



        #endregion

        #region 事件


        /// <summary>
        /// Subscription to button 1's event, which is raised from the double-click override rather
        /// than from mouse down.
        /// </summary>
        public event Button_Handler mouseDownEvent1
        {
            // <summary>
            /// 将用户方法加入到代理链表上
            /// </summary>
            add
            {
                Button_Handler OldHandler;
                Button_Handler AssumedHandler;
                // Lock-free update of the delegate chain. It builds a combined delegate from a
                // snapshot, then swaps it in only if the field still holds that snapshot, and
                // retries otherwise. This way two threads subscribing at once cannot lose each
                // other's handler.
                do
                {
                    OldHandler = this.MouseDownEvent1;
                    AssumedHandler = (Button_Handler)Delegate.Combine(OldHandler, value);
                }
                while (OldHandler != Interlocked.CompareExchange<Button_Handler>(ref this.MouseDownEvent1, AssumedHandler, OldHandler));
            }
            /// <summary>
            /// 将用户方法从代理链表上移除
            /// </summary>
            remove
            {
                // Removal uses the same snapshot-and-swap retry. Removing a handler that is not in
                // the chain leaves the chain unchanged.
                Button_Handler OldHandler;
                Button_Handler AssumedHandler;
                do
                {
                    OldHandler = this.MouseDownEvent1;
                    AssumedHandler = (Button_Handler)Delegate.Remove(OldHandler, value);
                }
                while (OldHandler != Interlocked.CompareExchange<Button_Handler>(ref this.MouseDownEvent1, AssumedHandler, OldHandler));
            }

        }

        /// <summary>
        /// Button 2's event, raised on a single left click inside ButtonBounds2. It uses the same
        /// compare-exchange add and remove as button 1.
        /// </summary>
        public event Button_Handler mouseDownEvent2
        {
            // <summary>
            /// 将用户方法加入到代理链表上
            /// </summary>
            add
            {
                Button_Handler OldHandler;
                Button_Handler AssumedHandler;
                do
                {
                    OldHandler = this.MouseDownEvent2;
                    AssumedHandler = (Button_Handler)Delegate.Combine(OldHandler, value);
                }
                while (OldHandler != Interlocked.CompareExchange<Button_Handler>(ref this.MouseDownEvent2, AssumedHandler, OldHandler));
            }
            /// <summary>
            /// 将用户方法从代理链表上移除
            /// </summary>
            remove
            {
                Button_Handler OldHandler;
                Button_Handler AssumedHandler;
                do
                {
                    OldHandler = this.MouseDownEvent2;
                    AssumedHandler = (Button_Handler)Delegate.Remove(OldHandler, value);
                }
                while (OldHandler != Interlocked.CompareExchange<Button_Handler>(ref this.MouseDownEvent2, AssumedHandler, OldHandler));
            }

        }

        /// <summary>
        /// Button 3's event, raised on a single left click inside ButtonBounds3. Its add and remove
        /// follow the same retry pattern.
        /// </summary>
        public event Button_Handler mouseDownEvent3
        {
            // <summary>
            /// 将用户方法加入到代理链表上
            /// </summary>
            add
            {
                Button_Handler OldHandler;
                Button_Handler AssumedHandler;
                do
                {
                    OldHandler = this.MouseDownEvent3;
                    AssumedHandler = (Button_Handler)Delegate.Combine(OldHandler, value);
                }
                while (OldHandler != Interlocked.CompareExchange<Button_Handler>(ref this.MouseDownEvent3, AssumedHandler, OldHandler));
            }
            /// <summary>
            /// 将用户方法从代理链表上移除
            /// </summary>
            remove
            {
                Button_Handler OldHandler;
                Button_Handler AssumedHandler;
                do
                {
                    OldHandler = this.MouseDownEvent3;
                    AssumedHandler = (Button_Handler)Delegate.Remove(OldHandler, value);
                }
                while (OldHandler != Interlocked.CompareExchange<Button_Handler>(ref this.MouseDownEvent3, AssumedHandler, OldHandler));
            }

        }

        /// <summary>
        /// Button 4's event, raised on a single left click inside ButtonBounds4. It is checked
        /// after button 3 in RespondToMouseDown.
        /// </summary>
        public event Button_Handler mouseDownEvent4
        {
            // <summary>
            /// 将用户方法加入到代理链表上
            /// </summary>
            add
            {
                Button_Handler OldHandler;
                Button_Handler AssumedHandler;
                do
                {
                    OldHandler = this.MouseDownEvent4;
                    AssumedHandler = (Button_Handler)Delegate.Combine(OldHandler, value);
                }
                while (OldHandler != Interlocked.CompareExchange<Button_Handler>(ref this.MouseDownEvent4, AssumedHandler, OldHandler));
            }
            /// <summary>
            /// 将用户方法从代理链表上移除
            /// </summary>
            remove
            {
                Button_Handler OldHandler;
                Button_Handler AssumedHandler;
                do
                {
                    OldHandler = this.MouseDownEvent4;
                    AssumedHandler = (Button_Handler)Delegate.Remove(OldHandler, value);
                }
                while (OldHandler != Interlocked.CompareExchange<Button_Handler>(ref this.MouseDownEvent4, AssumedHandler, OldHandler));
            }

        }

        /// <summary>
        /// Button 5's event, raised on a single left click inside ButtonBounds5. It is the last
        /// button checked on mouse down.
        /// </summary>
        public event Button_Handler mouseDownEvent5
        {
            // <summary>
            /// 将用户方法加入到代理链表上
            /// </summary>
            add
            {
                Button_Handler OldHandler;
                Button_Handler AssumedHandler;
                do
                {
                    OldHandler = this.MouseDownEvent5;
                    AssumedHandler = (Button_Handler)Delegate.Combine(OldHandler, value);
                }
                while (OldHandler != Interlocked.CompareExchange<Button_Handler>(ref this.MouseDownEvent5, AssumedHandler, OldHandler));
            }
            /// <summary>
            /// 将用户方法从代理链表上移除
            /// </summary>
            remove
            {
                Button_Handler OldHandler;
                Button_Handler AssumedHandler;
                do
                {
                    OldHandler = this.MouseDownEvent5;
                    AssumedHandler = (Button_Handler)Delegate.Remove(OldHandler, value);
                }
                while (OldHandler != Interlocked.CompareExchange<Button_Handler>(ref this.MouseDownEvent5, AssumedHandler, OldHandler));
            }

        }


        #endregion

        #region 初始化
        /// <summary>
        /// Sets the five captions. Only button 1 starts pressed, so on first draw it is white and
        /// the other four are black.
        /// </summary>
        public GlassAttExtend(GH_Component owner) : base(owner)
        {
            this.btnText1 = "开";
            this.btnText2 = "中";
            this.btnText3 = "英";
            this.btnText4 = "输";
            this.btnText5 = "菜";

            this.btnPressed1 = true;
            this.btnPressed2 = false;
            this.btnPressed3 = false;
            this.btnPressed4 = false;
            this.btnPressed5 = false;
        }
        #endregion

        #region 布局
        /// <summary>
        /// Lets the base class place the parameters, then forces the body to 100x100 at the base
        /// layout's top-left corner. It places the buttons at fixed offsets inside that square.
        /// Because every button rectangle is derived from bounds.X and bounds.Y, the buttons move
        /// with the component when it is dragged.
        /// </summary>
        protected override void Layout()
        {
            int _tabHeight = 26;
            base.Layout();

            // Converts the float bounds to integer pixels. Only X and Y survive into the result,
            // since width and height are set explicitly below.
            Rectangle bounds = GH_Convert.ToRectangle(this.Bounds);
            bounds.Width += _tabHeight * 2;

            // With scaler at 1 every offset and size below is used as written. Changing it would
            // scale the body and all buttons together.
            double scaler = 1d;

            bounds.Width = (int)(100 * scaler);
            bounds.Height = (int)(100 * scaler);

            // Button 1 is the large 46x46 button covering [44,90) x [37,83) relative to the
            // corner, which places it in the lower-right part of the circle.
            Rectangle rec = new Rectangle();
            rec.X = bounds.X + (int)(44 * scaler);
            rec.Y = bounds.Y + (int)(37 * scaler);
            rec.Width = (int)(46 * scaler);
            rec.Height = (int)(46 * scaler);

            // Buttons 2 to 5 are 25x25 and arranged around the large one. Button 3 covers [6,31) x
            // [34,59), and button 4 covers [20,45) x [10,35). They share the strip x [20,31), y
            // [34,35), where button 3 wins because RespondToMouseDown tests it first.
            Rectangle rec2 = new Rectangle();
            rec2.X = bounds.X + (int)(15 * scaler);
            rec2.Y = bounds.Y + (int)(60 * scaler);
            rec2.Width = (int)(25 * scaler);
            rec2.Height = (int)(25 * scaler);

            Rectangle rec3 = new Rectangle();
            rec3.X = bounds.X + (int)(6 * scaler);
            rec3.Y = bounds.Y + (int)(34 * scaler);
            rec3.Width = (int)(25 * scaler);
            rec3.Height = (int)(25 * scaler);

            Rectangle rec4 = new Rectangle();
            rec4.X = bounds.X + (int)(20 * scaler);
            rec4.Y = bounds.Y + (int)(10 * scaler);
            rec4.Width = (int)(25 * scaler);
            rec4.Height = (int)(25 * scaler);

            Rectangle rec5 = new Rectangle();
            rec5.X = bounds.X + (int)(47 * scaler);
            rec5.Y = bounds.Y + (int)(7 * scaler);
            rec5.Width = (int)(25 * scaler);
            rec5.Height = (int)(25 * scaler);

            // Bounds must be assigned for the new 100x100 size to take effect for drawing,
            // selection and hit-testing.
            this.Bounds = bounds;

            this.ButtonBounds1 = rec;
            this.ButtonBounds2 = rec2;
            this.ButtonBounds3 = rec3;
            this.ButtonBounds4 = rec4;
            this.ButtonBounds5 = rec5;

        }
        #endregion

        #region 渲染

        /// <summary>
        /// Draws the component body as an ellipse inscribed in Bounds, which is a circle for the
        /// square layout. It fills the shape with a hatch and outlines it with a dashed pen. Only
        /// canvas and Bounds are used; the boolean flags are accepted but not read.
        /// </summary>
        protected void RenderPartCapsule(GH_Canvas canvas, System.Drawing.Graphics graphics, bool drawComponentBaseBox, bool drawComponentNameBox, bool drawJaggedEdges, bool drawParameterGrips, bool drawParameterNames, bool drawZuiElements)
        {
            System.Drawing.Drawing2D.HatchBrush hatchBrush = null;
            System.Drawing.Pen pen = null;
            // Anchoring the hatch pattern to the pivot makes the fill pattern move with the
            // component instead of staying fixed to the canvas.
            canvas.Graphics.RenderingOrigin = GH_Convert.ToPoint(this.Pivot);

           
            // Selection switches to a dotted-grid hatch with a gray outline. Otherwise a 50
            // percent hatch with a light outline is used.
            if (this.Selected)
            {
                hatchBrush = new System.Drawing.Drawing2D.HatchBrush(System.Drawing.Drawing2D.HatchStyle.DottedGrid, Color.FromArgb(150, Color.AliceBlue), Color.FromArgb(50, Color.DarkGreen));
                pen = new Pen(Color.Gray);
            }
            else
            {
                hatchBrush = new System.Drawing.Drawing2D.HatchBrush(System.Drawing.Drawing2D.HatchStyle.Percent50, Color.FromArgb(150, Color.White), Color.FromArgb(50, Color.Black));
                pen = new Pen(Color.AliceBlue);
            }
            // A dash pattern of {2, 2} draws the outline as alternating 2-unit dashes and 2-unit
            // gaps.
            pen.DashPattern = new float[] { 2, 2 };

            System.Drawing.Drawing2D.GraphicsPath path = new System.Drawing.Drawing2D.GraphicsPath();

            var height = this.Bounds.Height;
           
            // A 0 to 360 degree arc over the full bounds gives a closed ellipse, here a 100x100
            // circle.
            path.AddArc(this.Bounds.X, this.Bounds.Y, this.Bounds.Width, this.Bounds.Height, 0, 360.0f);
            canvas.Graphics.FillPath(hatchBrush, path);
            canvas.Graphics.DrawPath(pen, path);

            // The brush and pen are created anew on each repaint, so both are disposed here.
            pen.Dispose();
            hatchBrush.Dispose();
        }

        /// <summary>
        /// Convenience overload that Render calls; it passes a fixed set of flags to the full
        /// overload.
        /// </summary>
        protected void RenderPartCapsule(GH_Canvas canvas, System.Drawing.Graphics graphics)
        {
            this.RenderPartCapsule(canvas, graphics, true, true, false, true, true, true);
        }


        /// <summary>
        /// Draws the input wires on the Wires channel, then the body and the five buttons on the
        /// Objects channel. Other channels draw nothing for this component.
        /// </summary>
        protected override void Render(GH_Canvas canvas, System.Drawing.Graphics graphics, GH_CanvasChannel channel)
        {
            switch (channel)
            {
                // Each input parameter's attributes draw their own incoming wires, so connections
                // still appear even though the standard component drawing is replaced.
                case GH_CanvasChannel.Wires:
                    foreach (var item in Owner.Params.Input)
                    {
                        item.Attributes.RenderToCanvas(canvas, GH_CanvasChannel.Wires);
                    }
                    break;
                // The body is drawn first so the buttons painted in the block below end up on top
                // of it.
                case GH_CanvasChannel.Objects:
                    this.RenderPartCapsule(canvas, graphics);
                    break;
            }

            // Buttons are drawn only on the Objects channel, after the body in the same pass.
            if (channel == GH_CanvasChannel.Objects)
            {
                GH_Palette palette = GH_Palette.White;
                GH_Palette pale2 = GH_Palette.White;
                GH_Palette pale3 = GH_Palette.White;
                GH_Palette pale4 = GH_Palette.White;
                GH_Palette pale5 = GH_Palette.White;
            
                // Each palette defaults to white and flips to black when its button is not
                // pressed.
                if (!btnPressed1)
                {
                    palette = GH_Palette.Black;
                }
                if (!btnPressed2)
                {
                    pale2 = GH_Palette.Black;
                }
                if (!btnPressed3)
                {
                    pale3 = GH_Palette.Black;
                }
                if (!btnPressed4)
                {
                    pale4 = GH_Palette.Black;
                }
                if (!btnPressed5)
                {
                    pale5 = GH_Palette.Black;
                }
              
        
                RectangleF rec0 = ButtonBounds1;
                // Only button 1's text box is shrunk: inflating the 46x46 rectangle by -15 on each
                // side leaves a centred 16x16 box. Buttons 2 to 5 use their full 25x25 rectangle
                // as the text box.
                rec0.Inflate(-15f, -15f);
                // Half the button width is passed as the capsule radius: 23 for the 46-pixel
                // button and 12 for the 25-pixel ones, since 12.5 truncates to 12.
                int num = (int)((float)ButtonBounds1.Width * 0.5f);
                GH_Capsule ghCapsule0 = GH_Capsule.CreateTextCapsule((RectangleF)ButtonBounds1, rec0, palette, btnText1, GH_FontServer.Large, GH_Orientation.horizontal_center, num, 0);
                // Each capsule is rendered with the component's selection and lock state and then
                // disposed immediately, because a fresh capsule is built on every repaint.
                ghCapsule0.Render(graphics, Selected, Owner.Locked, false);
                ghCapsule0.Dispose();

                // The remaining four buttons repeat the same pattern using their own bounds,
                // palette and caption.
                RectangleF rec1 = ButtonBounds2;
                 num = (int)((float)ButtonBounds2.Width * 0.5f);
                GH_Capsule ghCapsule1 = GH_Capsule.CreateTextCapsule((RectangleF)ButtonBounds2, rec1, pale2, btnText2, GH_FontServer.Large, GH_Orientation.horizontal_center, num, 0);
                ghCapsule1.Render(graphics, Selected, Owner.Locked, false);
                ghCapsule1.Dispose();

                RectangleF rec2 = ButtonBounds3;
                num = (int)((float)ButtonBounds3.Width * 0.5f);
                GH_Capsule ghCapsule2 = GH_Capsule.CreateTextCapsule((RectangleF)ButtonBounds3, rec2, pale3, btnText3, GH_FontServer.Large, GH_Orientation.horizontal_center, num, 0);
                ghCapsule2.Render(graphics, Selected, Owner.Locked, false);
                ghCapsule2.Dispose();

                RectangleF rec3 = ButtonBounds4;
                num = (int)((float)ButtonBounds4.Width * 0.5f);
                GH_Capsule ghCapsule3 = GH_Capsule.CreateTextCapsule((RectangleF)ButtonBounds4, rec3, pale4, btnText4, GH_FontServer.Large, GH_Orientation.horizontal_center, num, 0);
                ghCapsule3.Render(graphics, Selected, Owner.Locked, false);
                ghCapsule3.Dispose();

                RectangleF rec4 = ButtonBounds5;
                num = (int)((float)ButtonBounds5.Width * 0.5f);
                GH_Capsule ghCapsule4 = GH_Capsule.CreateTextCapsule((RectangleF)ButtonBounds5, rec4, pale5, btnText5, GH_FontServer.Large, GH_Orientation.horizontal_center, num, 0);
                ghCapsule4.Render(graphics, Selected, Owner.Locked, false);
                ghCapsule4.Dispose();
    
        
                
            }
        }
        #endregion

        #region 响应

        /// <summary>
        /// Checks buttons 2, 3, 4 and 5 in that order and raises the first match's event. It
        /// requires a left click, a subscribed handler and a point inside the button. Handled then
        /// stops further processing, so the click neither selects nor drags the component.
        /// </summary>
        public override GH_ObjectResponse RespondToMouseDown(GH_Canvas sender, GH_CanvasMouseEvent e)
        {
          
            // ButtonBounds1 is not tested here, so a single click on the large button falls
            // through to the base behaviour.
            if (e.Button == MouseButtons.Left && MouseDownEvent2 != null && ((RectangleF)ButtonBounds2).Contains(e.CanvasLocation))
            {
                MouseDownEvent2(this);
    
                return GH_ObjectResponse.Handled;
            }
            else if (e.Button == MouseButtons.Left && MouseDownEvent3 != null && ((RectangleF)ButtonBounds3).Contains(e.CanvasLocation))
            {
                MouseDownEvent3(this);

                return GH_ObjectResponse.Handled;
            }
            else if (e.Button == MouseButtons.Left && MouseDownEvent4 != null && ((RectangleF)ButtonBounds4).Contains(e.CanvasLocation))
            {
                MouseDownEvent4(this);

                return GH_ObjectResponse.Handled;
            }
            else if (e.Button == MouseButtons.Left && MouseDownEvent5 != null && ((RectangleF)ButtonBounds5).Contains(e.CanvasLocation))
            {
                MouseDownEvent5(this);

                return GH_ObjectResponse.Handled;
            }
    
            // Reached when no button matched or the hit button has no handlers, which keeps normal
            // selection and dragging working.
            return base.RespondToMouseDown(sender, e);
        }


        /// <summary>
        /// Button 1 responds only to a left double click inside ButtonBounds1 with a handler
        /// attached. Any other double click goes to the base class.
        /// </summary>
        public override GH_ObjectResponse RespondToMouseDoubleClick(GH_Canvas sender, GH_CanvasMouseEvent e)
        {
            

            // Returning Handled here stops the base double-click behaviour from running for the
            // large button.
            if (e.Button == MouseButtons.Left && MouseDownEvent1 != null && ((RectangleF)ButtonBounds1).Contains(e.CanvasLocation))
            {
                MouseDownEvent1(this);

                return GH_ObjectResponse.Handled;
            }
            

            return base.RespondToMouseDoubleClick(sender, e);
        }


        #endregion


    }
    #endregion

}
