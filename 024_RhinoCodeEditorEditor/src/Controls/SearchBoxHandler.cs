namespace RhinoCodeEditor.Editor.Controls;

/// <summary>
/// Handles a new search term of a search box.
/// </summary>
public delegate void SearchBoxHandler(object sender, string searchTerm);
