using System.Collections.Generic;

namespace Ed.Core.Json2DotnetTypes
{
    /// <summary>
    /// An edit of the editor's text: the changed ranges, each as an offset, the length replaced
    /// and the text put in its place, and the text's version after the edit.
    /// </summary>
    public class ModelContentChangedEvent
    {
        public List<ModelContentChange> changes { get; set; } = new List<ModelContentChange>();
        public int versionId { get; set; }
    }
}
