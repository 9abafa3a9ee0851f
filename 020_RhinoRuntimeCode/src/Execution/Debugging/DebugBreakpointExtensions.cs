/*
 * Filters breakpoint sequences lazily by the code location they refer to, using each reference
 * breakpoint's Reference.References check against a URI.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Execution.Debugging
{
    public static class DebugBreakpointExtensions
    {
        public static IEnumerable<CodeReferenceBreakpoint> WhereReferences(this IEnumerable<DebugBreakpoint> breakpoints, 
            ICode code)
        {
            return WhereReferences(breakpoints, code.Uri);
        }
        
        public static IEnumerable<CodeReferenceBreakpoint> WhereReferences(this IEnumerable<DebugBreakpoint> breakpoints, 
            Uri uri)
        {
            return breakpoints
                .OfType<CodeReferenceBreakpoint>()
                .Where(b => b.Reference.References(uri));
        }

        /// <summary>
        /// Keeps every breakpoint other than a reference breakpoint unfiltered, and keeps reference
        /// breakpoints only when they refer to this code's Uri.
        /// </summary>
        public static IEnumerable<DebugBreakpoint> WhereBreaks(this IEnumerable<DebugBreakpoint> breakpoints, ICode code)
        {
            return breakpoints.Where(b =>
                !(b is CodeReferenceBreakpoint) || ((CodeReferenceBreakpoint)b).Reference.References(code.Uri));
        }
    }
}
