/*
 * Maps uint keys to int values, adding only a public parameterless constructor.
 */
using System.Collections.Generic;

namespace Commands.Commands.Layouts;

internal class UndoRedoRecord : Dictionary<uint, int>
{
    public UndoRedoRecord() { }
}
