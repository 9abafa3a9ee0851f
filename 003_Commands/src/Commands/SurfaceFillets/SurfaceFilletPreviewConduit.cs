using System;
using System.Collections.Generic;
using System.Linq;
using Commands.Preview;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Display;
using System.Drawing;
using Rhino.DocObjects;
using Rhino.Input;
using Rhino.ApplicationSettings;

namespace Commands.Commands.SurfaceFillets
{
  /// <summary>
  /// Preview for the fillet command. It hides the picked faces' objects and draws the command's
  /// trimmed inputs, its fillets, and the deformable fillet edge curves.
  /// </summary>
  class SurfaceFilletPreviewConduit : BrepPreviewConduit
  {
    SurfaceFilletCommandBase m_command;
    public SurfaceFilletPreviewConduit(SurfaceFilletCommandBase command, RhinoDoc doc, ObjRef inputA, ObjRef inputB) :
      base(doc, new ObjRef[] { inputA, inputB })
        
    {
      m_command = command;
    }

    /// <summary>
    /// Both picked objects are left out of the normal draw because the preview breps take their
    /// place.
    /// </summary>
    protected override void PreDrawObject(DrawObjectEventArgs e)
    {
      if((m_command.Face0Ref != null) && (e.RhinoObject != null) && (e.RhinoObject.RuntimeSerialNumber == m_command.Face0Ref.RuntimeSerialNumber))
      {
        e.DrawObject = false;
      }
      if((m_command.Face1Ref != null) && (e.RhinoObject != null) && (e.RhinoObject.RuntimeSerialNumber == m_command.Face1Ref.RuntimeSerialNumber))
      {
        e.DrawObject = false;
      }
      base.PreDrawObject(e);
    }

    protected override void GetPreviewBreps(DrawEventArgs e, out  List<PreviewBreps> breps)
    {
      // By default this getter gets both the two input breps and the fillets. Don't call base, because we don't need
      // to draw the inputs twice. Instead, give it out the fillets.
      breps = new List<PreviewBreps>();

      // Without fillets nothing is drawn, not even the trimmed inputs.
      if (null == m_command.PreviewFillets)
      {
        return;
      }
      
      Color color0 = Color.Black;
      Color color1 = Color.Black;
      DisplayMaterial material0 = null;
      DisplayMaterial material1 = null;
      DisplayMaterial filletMaterial = null;

      // The color and material of a side are read only when it has preview breps. Otherwise it
      // stays black with a null material.
      if(m_command.PreviewBreps0 != null && m_command.PreviewBreps0.Count > 0)
      {
        RhinoObject object0 = m_command.Face0Ref?.Object();
        GetMaterialAndColor(object0, e, out color0, out material0);
      }
      if (m_command.PreviewBreps1 != null && m_command.PreviewBreps1.Count > 0)
      {
        RhinoObject object1 = m_command.Face1Ref?.Object();
        GetMaterialAndColor(object1, e, out color1, out material1);
      }

      breps.Add(new PreviewBreps(m_command.PreviewBreps0, material0, color0, 1));
      
      // Fillet command in Rhino shows the base trimmed surfaces as the same color as the original inputs
      // but once they are trimmed and joined, they are the same color as the fillets
      if (m_command.TrimOn && m_command.JoinOn)
      {
        // When trimmed and joined, the second side uses the first input's look so the result reads
        // as one object.
        breps.Add(new PreviewBreps(m_command.PreviewBreps1, material0, color0, 1));
      }
      else
      {
        breps.Add(new PreviewBreps(m_command.PreviewBreps1, material1, color1, 1));
      }

      Color filletColor;
      // Fillet command in Rhino shows the fillets the feedback color before trimming/joining, and turns
      // color when they trim
      if (m_command.TrimOn && m_command.JoinOn)
      {
        breps.Add(new PreviewBreps(m_command.PreviewFillets, material0, color0, 1));
      }
      else
      {
        // A null object here gives the default preview color and material.
        GetMaterialAndColor(null, e, out filletColor, out filletMaterial);
        breps.Add(new PreviewBreps(m_command.PreviewFillets, filletMaterial, filletColor, 1));
      }
    }

    /// <summary>
    /// DrawForeground draws nothing extra until PreviewFillets exists, like GetPreviewBreps.
    /// </summary>
    protected override void DrawForeground(DrawEventArgs e)
    {
      base.DrawForeground(e);

      if (null == m_command.PreviewFillets)
      {
        return;
      }

      // highlight the edge isocurves of single-face fillets in the feedback color when the blend type is deformable
      foreach (var brep in m_command.PreviewFillets)
      {
        if(brep.Faces.Count == 1)
        {
          BrepFace fillet = brep.Faces[0];
          // For deformable fillets, the two isocurves at the ends of the u domain are its edges on
          // the inputs. Their control polygons are drawn.
          if(1 == m_command.BlendType)
          {
            Interval interval = fillet.Domain(0);            
            Curve curve =  fillet.IsoCurve(1, interval.Min);            
            Curve curve1 =  fillet.IsoCurve(1, interval.Max);
            DrawCurve(curve);
            DrawCurve(curve1);
          }
        }
      }

      void DrawCurve(Curve curve)
      {
        // Only curves with a NURBS form are drawn; the others are skipped.
        if(curve.HasNurbsForm() != 0) // don't worry about arcs for now.
        {
          var nc = curve.ToNurbsCurve();
          Point3d[] points = new Point3d[nc.Points.Count];
          for (int i = 0; i < nc.Points.Count; i++)
          {
            points[i] = new Point3d(nc.Points[i].m_vertex); 
          }
          e.Display.DrawPolyline(points, AppearanceSettings.FeedbackColor);   
          for (int i = 0; i < nc.Points.Count; i++)
          {
            e.Display.DrawPoint(points[i], PointStyle.RoundControlPoint, 2, AppearanceSettings.FeedbackColor);       
          }
        }
      }            

    }
  }
}
