/*
 * Edit context for a template, its properties and library, with a title, validation and
 * ApplyEdits.
 */
using System;

namespace Rhino.Runtime.Code.Editing
{
    public interface ITemplateEditContext<out TControl> : IEditContext<TControl>, IDisposable, IValidatedContext
    {
        string Title { get; }

        TemplateProperties Properties { get; }

        Template Template { get; }

        ILibrary Library { get; }

        void ApplyEdits();
    }
}
