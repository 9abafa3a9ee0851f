/*
 * View model behind the text string panel: it holds the raw text typed by the user and exposes the
 * rich, plain and dimension user text of one annotation object. UpdateText writes the raw text
 * into the annotation as rich text, replaces the object in the document, redraws, and raises
 * change notices so the bound read-only boxes re-read the getters, which always read the current
 * geometry.
 */
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino.UI;
using System;

namespace Commands.Commands.Developer.Galrivel
{
  public class TestTextStringVM : ViewModel
  {
    /// <summary>
    /// Backs RawText; it starts empty, so Update before any typing applies an empty string.
    /// </summary>
    private string m_raw_text_string = string.Empty;

    private Guid m_objid = Guid.Empty;
    private RhinoDoc m_doc;
    private ObjRef m_objref;
    private AnnotationObjectBase m_text_obj;


    public TestTextStringVM(RhinoDoc doc, ObjRef objref)
    {
      // The document, reference and object fields are set only when the picked object is an
      // annotation.
      if (!(objref.Object() is AnnotationObjectBase text_object))
        return;

      m_doc = doc;
      m_objref = objref;
      m_text_obj = text_object;
    }

    public string RawText
    {
      get => m_raw_text_string;
      set
      {
        // SetProperty stores the new text and raises the change notice for RawText.
        SetProperty(value, ref m_raw_text_string);
      }
    }

    public string ParsedText
    {
      get
      {
        // The getters read the object's geometry on every call, so the values shown change only
        // when a change notice makes the bindings read again.
        return ((AnnotationBase)m_text_obj.Geometry).RichText;
      }
    }
    public string PlainText
    {
      get
      {
        return ((AnnotationBase)m_text_obj.Geometry).PlainText;
      }
    }

    public string PlainUserText
    {
      get
      {
        // Only the seven dimension types listed here are cast to Dimension for their user text;
        // every other annotation type yields an empty string.
        switch (((AnnotationBase)m_text_obj.Geometry).AnnotationType)
        {
          case AnnotationType.Aligned:
          case AnnotationType.Angular:
          case AnnotationType.Diameter:
          case AnnotationType.Rotated:
          case AnnotationType.Radius:
          case AnnotationType.Ordinate:
          case AnnotationType.Angular3pt:
            Dimension d = (Dimension)m_text_obj.Geometry;
            return d.PlainUserText;
          default:
            return "";
        }
      }
    }
    /// <summary>
    /// Update one or more content strings for a text object.
    /// UpdateText() combines the RawText and Font and DimensionStyle settings,
    /// then updates the Rich text, which updates the parsed and user text, which updates the plain text.
    /// </summary>
    public void UpdateText()
    {
      AnnotationBase annotation = m_text_obj.AnnotationGeometry;
      DimensionStyle dimstyle = annotation.DimensionStyle;
      // The annotation's own dimension style is passed along with the raw string.
      annotation.SetRichText(m_raw_text_string, dimstyle);
      // The edited geometry is committed to the object before the document object named by
      // m_objref is replaced with it.
      m_text_obj.CommitChanges();
      m_doc.Objects.Replace(m_objref, m_text_obj);
      m_doc.Views.Redraw();
      // Notices are raised after the replace and redraw so the bound boxes show the updated
      // strings.
      RaisePropertyChanged(nameof(PlainText));
      RaisePropertyChanged(nameof(ParsedText));
      RaisePropertyChanged(nameof(PlainUserText));
    }

  }
}
