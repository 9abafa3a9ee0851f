// The same declarations stand in RhinoAppCommands.cs, which waits for the plug-in class; this file goes when that one comes in.
using System;

namespace Commands.Commands.Calc.Commands
{
	public enum CalculatorMode
	{
		Standard,
		ReversePolish
	}
}
