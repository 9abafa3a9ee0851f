/*
 * Holds compile settings: whether to save or restore code, whether caching is allowed, an identity
 * built from a name, and the build kind.
 */
namespace Rhino.Runtime.Code.Execution
{
    public class CompileContext : BuildContext, IExecutorContext
    {
        public bool SaveCode { get; set; }
        public bool RestoreCode { get; set; } = true;
        public bool AllowCaching { get; set; } = true;
        public ContextIdentity Id { get; protected set; } = ContextIdentity.Empty;

        #region Ctors

        /// <summary>
        /// The base gets Run, and then BuildKind is replaced by the requested kind.
        /// </summary>
        public CompileContext(string name = null, BuildKind buildKind = BuildKind.Run)
            : base(BuildKind.Run)
        {
            Id = new ContextIdentity(name);
            BuildKind = buildKind;
        }

        #endregion
    }
}
