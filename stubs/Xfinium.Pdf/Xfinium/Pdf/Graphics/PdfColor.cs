// Stand-in for Xfinium.Pdf's colour base.
namespace Xfinium.Pdf.Graphics
{
  public abstract class PdfColor
  {
    /// <summary>The colour's operands and the PDF operator that sets it (stroke or fill).</summary>
    internal abstract string ToOperator(bool stroke);
  }
}
