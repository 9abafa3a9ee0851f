using System;

namespace Galapagos
{
    /// <summary>
    /// Thrown by the solver when it is asked to run without what it needs.
    /// </summary>
    public class GP_Exception : Exception
    {
        public GP_Exception(string message)
            : base(message)
        {
        }
    }
}
