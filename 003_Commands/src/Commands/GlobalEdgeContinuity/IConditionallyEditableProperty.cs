namespace Commands.Commands.GlobalEdgeContinuity
{
  /// <summary>
  /// A source whose properties may each be locked: CanEdit names the property, and a change of
  /// the answer is raised as "CanEdit" + the property's name.
  /// </summary>
  interface IConditionallyEditableProperty
  {
    bool CanEdit(string propertyName);
  }
}
