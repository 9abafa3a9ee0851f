/*
 * Defines a hidden command whose RunCommand only returns success, along with helpers and dialogs
 * for render window side pane UI. The constructor stores the command in the static Instance
 * property. CustomUiDlg builds one row of cells. The row holds a tab control with a local page and
 * a page for each main side pane tab reported by a test rendering back end, then a bordered cell
 * for each extra side pane, then two labelled panels. BlockDefinitionPreview saves a perspective
 * preview bitmap of a picked instance's definition into a folder on the desktop. TestDialog shows
 * a command dialog holding a single button.
 */
using System;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.Runtime.InteropWrappers;
using Rhino.UI.Runtime;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class RenderWindowCustomUiCommand : Rhino.Commands.Command
  {
    /// <summary>
    /// Set by the constructor, so it refers to the most recently constructed command object.
    /// </summary>
    public static RenderWindowCustomUiCommand Instance { get; private set; }

    void OpenCustomRenderUi(Rhino.RhinoDoc doc)
    {
      var myDlg = new CustomUiDlg(doc);
      myDlg.ShowModal(RhinoEtoApp.MainWindow);
    }
    public RenderWindowCustomUiCommand()
    {
      Instance = this;
    }

    Result BlockDefinitionPreview(RhinoDoc doc)
    {
      Rhino.DocObjects.ObjRef objRef;
      Result res = Rhino.Input.RhinoGet.GetOneObject("Select block instance", false, Rhino.DocObjects.ObjectType.InstanceReference, out objRef);
      if (res != Result.Success)
        return res;
      var instance = objRef.Object() as Rhino.DocObjects.InstanceObject;
      if (instance == null)
        return Result.Failure;

      var idef = instance.InstanceDefinition;
      if (instance == null)
        return Result.Failure;

      // Requests a 100 by 100 perspective image. A null bitmap ends the method before any file
      // work.
      var bmp = idef.CreatePreviewBitmap(Rhino.Display.DefinedViewportProjection.Perspective, new System.Drawing.Size(100, 100), true);
      if (bmp == null)
        return Result.Failure;

      var filename = Environment.GetFolderPath(Environment.SpecialFolder.Desktop);
      filename = System.IO.Path.Combine(filename, "RH-71649");
      // CreateDirectory does nothing when the folder already exists, so repeated runs write to the
      // same file path.
      System.IO.Directory.CreateDirectory(filename);
      filename = System.IO.Path.Combine(filename, "BlockDefinitionPreview.bmp");
      bmp.Save(filename);
      return Result.Success;
    }

    void TestDialog(RhinoDoc doc)
    {
      var myDlg = new CmdDlg(doc);
      myDlg.ShowModal(RhinoEtoApp.MainWindow);
    }

    public override string EnglishName
    {
      get { return "TestAlex2"; }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      return Result.Success;
    }

    public class CustomUiDlg : Dialog<Result>
    {
      public CustomUiDlg(Rhino.RhinoDoc doc)
      {
        WindowState = WindowState.Normal;
        Title = "Custom UI provided by the RDK";
        Resizable = true;
        Result = Rhino.Commands.Result.Cancel;
        Size = new Eto.Drawing.Size(1000, 700);
        MinimumSize = new Eto.Drawing.Size(400, 400);
        // A single table row: each tab control, side pane and panel is appended as another cell,
        // so they sit side by side.
        var layout = new TableRow();

        var tab = new TabControl { Width = 300, Height = 600 };
        layout.Cells.Add(new TableCell(tab));
        {
          var page = new TabPage { Text = "Local Test Page" };
          page.Content = new TableLayout
          {
            Padding = 5,
            Spacing = new Eto.Drawing.Size(5, 5),
            Rows = {
              new TableRow(new TableCell(new Button{ Text = "Click me"})),
              null
            }
          };
          tab.Pages.Add(page);
        }
        // Native handle of a test back end created for this document; every side pane query below
        // uses it.
        var myTestRenderingBackEnd = UnsafeNativeMethods.RdkRenderWindowSidePaneUI_CreateTestRenderingBackEnd(doc.RuntimeSerialNumber, new Guid("BBBBBBAD-BBAD-BBAD-BBAD-BADBADBADBAD"));
        using (var ids = new SimpleArrayGuid())
        {
          // Fills ids with the main side pane tab identifiers. Each identifier then supplies a
          // caption and a native page handle, which is wrapped as an Eto control on its own tab.
          UnsafeNativeMethods.RdkRenderWindowSidePaneUI_GetMainSidePaneTabIds(myTestRenderingBackEnd, IntPtr.Zero, ids.NonConstPointer());
          for (int i = 0; i < ids.Count; ++i)
          {
            var id = ids[i];
            using (var caption = new StringHolder())
            {
              UnsafeNativeMethods.RdkRenderWindowSidePaneUI_GetMainSidePaneTabCaption(myTestRenderingBackEnd, id, caption.NonConstPointer());

              var pageHandle = UnsafeNativeMethods.RdkRenderWindowSidePaneUI_GetMainSidePanePageHandle(myTestRenderingBackEnd, id, IntPtr.Zero);
              var page = new TabPage { Text = caption.ToString(), Content = PlatformServiceProvider.Service.ToEtoControl(pageHandle) };
              tab.Pages.Add(page);
            }
          }
        }

        {
          using (var ids = new SimpleArrayIntPtr())
          {
            // Extra side panes come back as native handles. Each one is wrapped in a 200-wide
            // bordered panel and added as another cell of the row.
            UnsafeNativeMethods.RdkRenderWindowSidePaneUI_GetExtraSidePaneHandles(myTestRenderingBackEnd, ids.NonConstPointer());
            IntPtr[] array = ids.ToArray();
            for(int i = 0; i < array.Length; ++i)
            {
              IntPtr p = array[i];
              var position = UnsafeNativeMethods.RdkRenderWindowSidePaneUI_GetExtraSidePanePosition(myTestRenderingBackEnd, p);
              var control = new Rhino.UI.Controls.PanelWithBorder { Width = 200, Content = PlatformServiceProvider.Service.ToEtoControl(p) };
              layout.Cells.Add(new TableCell(control));
            }
          }
        }

        var panel3 = new Rhino.UI.Controls.PanelWithBorder
        {
          Content = new Label { Text = "Invader Zim" },
        };
        var panel2 = new Rhino.UI.Controls.PanelWithBorder
        {
          Content = new Label { Text = "Dr. Zoidberg" },
        };
        layout.Cells.Add(new TableCell(panel2));
        layout.Cells.Add(new TableCell(panel3));
        // A trailing null cell takes the spare width, so the cells before it keep their natural
        // sizes.
        layout.Cells.Add(null);

        // The null row after the content row takes the spare height, keeping the content row at
        // the top.
        var table = new TableLayout
        {
          Padding = 5,
          Spacing = new Eto.Drawing.Size(5, 5),
          Rows = {
            layout,
            null
          }
        };
        Content = table;
      }
    }

    public class CmdDlg : Rhino.UI.Forms.CommandDialog
    {
      public CmdDlg(Rhino.RhinoDoc doc)
      {
        var button = new Button { Text = "Run" };
        button.Click += (s, e) => { };
        this.Content = button;
      }
    }
  }
}
