namespace Ed.Core.Json2DotnetTypes
{
    /// <summary>
    /// One replaced range of an edit: rangeLength characters at rangeOffset became text.
    /// </summary>
    public class ModelContentChange
    {
        public int rangeOffset { get; set; }
        public int rangeLength { get; set; }
        public string text { get; set; }
    }
}
