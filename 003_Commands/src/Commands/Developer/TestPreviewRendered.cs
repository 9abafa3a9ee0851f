/*
 * Shows a topmost form with a 100x100 image and a button, and each click adds a new physically
 * based material to the document and shows its preview. GenerateImage first asks for a full
 * render-content preview tagged with a new PreviewJobSignature. If that call does not report
 * success, it falls back to a quick preview built from a preview scene. The latest signature is
 * kept in m_pjs so the PreviewRendered handler accepts only bitmaps for that request, and
 * ContentChanged regenerates the preview once a material exists. RunCommand sets m_doc when it
 * creates the form, because the click and preview paths both read it.
 */
using Eto.Forms;
using Rhino;
using Rhino.UI;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;
using System;
using System.Drawing;
using Eto.Drawing;
using Rhino.Render;
using Rhino.DocObjects;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestPreviewRendered : Rhino.Commands.Command
  {
    public override string EnglishName => "TestPreviewRendered";

    class TestForm : Form
    {
      Button m_button;
      RenderContent m_content;
      public RhinoDoc m_doc;
      ImageView img;
      PreviewJobSignature m_pjs;

      public TestForm()
      {
        Topmost = true;
        m_button = new Button(MyOnClick);
        m_button.Text = "Create a content";
        img = new ImageView();
        img.Size = new Eto.Drawing.Size(100, 100);
        Padding = new Eto.Drawing.Padding(5);
        var layout = new TableLayout
        {
          Rows =
          {
            new TableRow(img),
            new TableRow(m_button),
            null
          }
        };
        Content = layout;

        // These are static events, so the form hears about changes and finished previews for any
        // render content, not only its own material.
        RenderContent.ContentChanged += OnContentChanged;
        RenderContent.PreviewRendered += PreviewRendered;
      }

      void PreviewRendered(object sender, PreviewRenderedEventArgs e)
      {
        // A null signature means no preview has been requested yet. Otherwise, only a bitmap whose
        // signature matches the latest request replaces the image.
        if (m_pjs != null && e.PreviewJobSignature.Compare(m_pjs))
        {
          img.Image = e.Bitmap.ToEto();
        }
      }

      void OnContentChanged(object sender, RenderContentChangedEventArgs e)
      {
        // Before the first click there is no material to preview, so content changes are ignored.
        if (m_content == null)
          return;
        img.Image = GenerateImage();
      }

      public void MyOnClick(object sender, EventArgs e)
      {
        RenderContent content = RenderContentType.NewContentFromTypeId(ContentUuids.PhysicallyBasedMaterialType, m_doc) as RenderMaterial;
        m_content = content;
        m_doc.RenderMaterials.Add(content as RenderMaterial);
        img.Image = GenerateImage();
      }

      Eto.Drawing.Bitmap GenerateImage()
      {
        var pjs = new PreviewJobSignature();
        var wf = new LinearWorkflow(m_doc);
        var appearance = new PreviewAppearance(m_content.CppPointer);
        var mat_result = Rhino.Render.Utilities.PreviewRenderResult.Invalid;
        // The signature is stored before the preview call, so a PreviewRendered event for this job
        // can be matched even if it arrives during the call.
        m_pjs = pjs;
        var mat_preview = RenderContent.GenerateRenderContentPreview(wf, m_content, 100, 100, true, pjs, appearance, ref mat_result);
        Eto.Drawing.Bitmap result = null;
        if (mat_result == Rhino.Render.Utilities.PreviewRenderResult.Success)
        {
          result = mat_preview.ToEto();
        }
        else
        {
          // In the fallback, the scene takes the appearance's rotation and scale when it could be
          // created, and the quick preview is still requested if the scene is null.
          using (var scene = m_content.NewPreviewSceneServer(new SceneServerData(appearance)))
          {
            var stat = Rhino.Commands.Result.Nothing;
            if (scene != null)
            {
              scene.ApplyRotation(appearance.RotationX(), appearance.RotationY(), appearance.RotationType());
              scene.SetSceneScale(appearance.Scale);
            }

            mat_preview = RenderContent.GenerateQuickContentPreview(m_content, 100, 100, scene, true, 99, ref stat);
            result = mat_preview.ToEto();
          }
        }
        return result;
      }
    }

    protected override Rhino.Commands.Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      TestForm form = new TestForm { m_doc = doc };
      form.Show();
      return Rhino.Commands.Result.Success;
    }
  }
}
