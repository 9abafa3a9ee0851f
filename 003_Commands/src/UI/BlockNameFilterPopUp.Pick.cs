namespace Commands.UI
{
  partial class BlockNameFilterPopUp
  {
    /// <summary>
    /// Takes the name on the list row (PickedIndex is its index among all the names) and closes; a
    /// row out of range closes without a pick.
    /// </summary>
    void Pick(int row)
    {
      PickedIndex = row >= 0 && row < m_matches.Count ? m_matches[row] : -1;
      Close();
    }
  }
}
