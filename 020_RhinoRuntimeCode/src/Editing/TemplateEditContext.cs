/*
 * Base for an editor bound to one Template. The constructor fixes its identity, library, template
 * and starting theme, and subclasses supply the widget and ApplyEdits. Subclasses call OnEdited to
 * raise Edited with themselves as sender. A theme change, made through either SetTheme or the
 * Theme setter, stores the new theme before calling the OnThemeChanged hook.
 */
using System;
using System.Threading.Tasks;

namespace Rhino.Runtime.Code.Editing
{
  public abstract class TemplateEditContext<TWidget> : ITemplateEditContext<TWidget> where TWidget : class
  {
    #region IEditContext impl
    public EditorIdentity Id { get; }
    public string Title { get; protected set; }

    public Result Result { get; protected set; } = Rhino.Runtime.Code.Result.Ok;

    public event ValidatedContextHandler Edited;

    public TemplateProperties Properties { get; protected set; }
    public Template Template { get; }
    public ILibrary Library { get; protected set; }
    #endregion

    protected EditorTheme m_theme;
    public TemplateEditContext(EditorIdentity id, ILibrary library, Template template, EditorTheme theme)
    {
      this.Id = id;
      this.Library = library;
      this.Template = template;
      m_theme = theme;
    }

    #region IEditContext impl
    public abstract void ApplyEdits();
    public abstract TWidget GetWidget();
    public TWidget Control => GetWidget();
    /// <summary>
    /// Calls GetWidget on every use and yields null when the widget is not a TW.
    /// </summary>
    public TW GetWidget<TW>() where TW : class => GetWidget() as TW;
    /// <summary>
    /// Runs synchronously and returns an already completed task, so the Theme setter loses nothing
    /// by ignoring the task it gets back.
    /// </summary>
    public Task SetTheme(EditorTheme theme)
    {
      m_theme = theme;
      OnThemeChanged();
      return Task.CompletedTask;
    }
    public EditorTheme Theme { get => m_theme; set => SetTheme(value); }
    #endregion

    protected void OnEdited()
    {
      if (Edited is not null) Edited(this);
    }

    protected virtual void OnThemeChanged() { }
    protected virtual void OnLibraryChanged() { }

    #region IDisposable impl
    public void Dispose()
    {
      Dispose(true);
      GC.SuppressFinalize(this);
    }
    protected virtual void Dispose(bool disposing) { }
    #endregion IDisposable impl
  }
}
