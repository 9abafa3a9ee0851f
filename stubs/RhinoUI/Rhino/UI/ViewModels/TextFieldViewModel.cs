// Stand-in for the host's text field picker model: the field function picked and its argument
// make the formula put into the text (the functions the stand-in's evaluator knows).
using System.Collections.Generic;

namespace Rhino.UI.ViewModels
{
  public class TextFieldViewModel : ViewModel
  {
    public TextFieldViewModel(RhinoDoc doc, bool includeBlockAttributeFields)
    {
      Document = doc;
      IncludeBlockAttributeFields = includeBlockAttributeFields;
    }
    public RhinoDoc Document { get; }
    public bool IncludeBlockAttributeFields { get; }
    /// <summary>The field functions offered.</summary>
    public IList<string> FieldNames { get; } = new List<string> { "UserText", "ObjectName", "ObjectLayer" };
    string m_field = "UserText";
    public string SelectedField { get { return m_field; } set { if (m_field == value) return; m_field = value; RaisePropertyChanged(); } }
    string m_argument = string.Empty;
    /// <summary>The function's argument (a key, or an object id), as typed.</summary>
    public string Argument { get { return m_argument; } set { if (m_argument == value) return; m_argument = value ?? string.Empty; RaisePropertyChanged(); } }
    /// <summary>The formula of the picked field, for example %&lt;UserText("key")&gt;%.</summary>
    public string CalculateFinalFormatString()
    {
      if (string.IsNullOrEmpty(SelectedField)) return string.Empty;
      return string.IsNullOrEmpty(Argument) ? "%<" + SelectedField + "()>%" : "%<" + SelectedField + "(\"" + Argument + "\")>%";
    }
  }
}
