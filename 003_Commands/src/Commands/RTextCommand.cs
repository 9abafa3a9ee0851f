/*
 * Command whose name comes from the localized "Text" string. All its behavior comes from
 * RTextBaseCommand, constructed with false.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands
{
    public class RTextCommand : RTextBaseCommand
    {
        public RTextCommand() : base(false) { }

        public override string EnglishName
        {
            get { return LOC.COMMANDNAME("Text"); }
        }
    }
}
