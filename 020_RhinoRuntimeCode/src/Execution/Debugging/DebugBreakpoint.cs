/*
 * Defines the abstract breakpoint that the debugger tests against execution frames, along with its
 * polymorphic serialization. The nested serializer tags each breakpoint with a "type" string and
 * stores the concrete object under "breakpoint". The base Read and Write carry only the shared
 * "active" flag.
 */
using System;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Execution.Debugging
{
    [DataSerializer(typeof(BreakPointSerializer))]
    public abstract class DebugBreakpoint : IEquatable<DebugBreakpoint>, ISerializable
    {
        #region constructors

        [DataConstructor]
        protected DebugBreakpoint()
        {
            // empty
        }

        #endregion
        
        #region fields

        /// <summary>
        /// Breakpoints start active, and Read leaves this true when the stored data has no "active"
        /// entry.
        /// </summary>
        protected bool m_isActive = true;

        #endregion
        
        #region with serialization

        /// <summary>
        /// Dispatches on the concrete subtype. Only CodeReferenceBreakpoint and CodeFrameBreakpoint
        /// have a tag, so for any other subclass TryWrite returns false and writes nothing.
        /// </summary>
        public class BreakPointSerializer : DataSerializer<DebugBreakpoint>
        {
            public override bool TryWrite(IWriter writer, DebugBreakpoint data)
            {
                switch (data)
                {
                    case CodeReferenceBreakpoint r:
                        writer.WriteString("type", "reference");
                        writer.Write("breakpoint", r);
                        return true;

                    case CodeFrameBreakpoint r:
                        writer.WriteString("type", "frame");
                        writer.Write("breakpoint", r);
                        return true;

                    default:
                        return false;
                }
            }

            public override bool TryRead(IReader reader, out DebugBreakpoint data)
            {
                data = null;

                // A missing "type" entry or an unrecognised tag returns false with data left null.
                if (reader.TryReadString("type", out string type))
                {
                    switch (type)
                    {
                        case "reference":
                            if (reader.TryRead<CodeReferenceBreakpoint>("breakpoint", out var read1))
                            {
                                data = read1;
                            }

                            return true;

                        case "frame":
                            if (reader.TryRead<CodeFrameBreakpoint>("breakpoint", out var read2))
                            {
                                data = read2;
                            }

                            return true;
                    }
                }

                return false;
            }
        }

        public virtual void Read(IReader reader)
        {
            if (reader.TryReadBoolean("active", out var active))
            {
                m_isActive = active;
            }
        }

        public virtual void Write(IWriter writer)
        {
            writer.WriteBoolean("active", m_isActive);
        }
        
        #endregion

        #region with behaviour

        /// <summary>
        /// The stepping logic tests this only against frames that are neither returns nor
        /// exceptions, and it checks the active flag separately after a match.
        /// </summary>
        public abstract bool Matches(ExecFrame frame);
        
        public bool IsActive
        {
            get { return m_isActive; }
            // Only code inside this assembly can toggle activity; public callers can only read it.
            internal set { m_isActive = value; }
        }

        #endregion
        
        #region IEquatable
        
        public abstract bool Equals(DebugBreakpoint other);
        
        #endregion
    }
}
