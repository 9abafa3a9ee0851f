namespace Ed.Core.Json2DotnetTypes
{
    /// <summary>
    /// A key pressed in the editor: the key's text and the modifiers held.
    /// </summary>
    public class KeyboardEvent
    {
        public string key { get; set; }
        public bool ctrlKey { get; set; }
        public bool shiftKey { get; set; }
        public bool altKey { get; set; }
        public bool metaKey { get; set; }
    }
}
