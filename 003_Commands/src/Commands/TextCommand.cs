/*
 * Defines the Text command using only its localized name.
 */
using Rhino.Commands;
using Rhino.UI;

namespace Commands.Commands
{

  public class TextCommand : RTextBaseCommand
  {
    public override string EnglishName => LOC.COMMANDNAME("Text");
  }
}
