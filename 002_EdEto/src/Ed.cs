using System.Text;
using System.Threading;

namespace Ed.Eto
{
    /// <summary>
    /// Stand-in for the embedded code editor's switches of its native popups (see the README): the
    /// switches are kept for the session, and the editors count the completion and signature help
    /// popups they open. The stand-in's popups are always its native windows, filtered by prefix,
    /// with the signature docs drawn.
    /// </summary>
    public static class Ed
    {
        static int s_completionPopups;
        static int s_signaturePopups;

        public static bool NativePopupsPython { get; set; } = true;

        public static bool NativePopupsCSharp { get; set; } = true;

        public static bool NativePopupsSignatureBelow { get; set; }

        public static bool NativePopupsSignatureDocs { get; set; } = true;

        public static bool StrictCompletionFilterDefault { get; set; } = true;

        public static string NativePopupsStatistics =>
            $"Native popups opened: {s_completionPopups} completion, {s_signaturePopups} signature help.";

        public static void ResetNativePopupsStatistics()
        {
            Interlocked.Exchange(ref s_completionPopups, 0);
            Interlocked.Exchange(ref s_signaturePopups, 0);
        }

        public static string NativePopupsState
        {
            get
            {
                var state = new StringBuilder();
                state.AppendLine($"NativePopupsPython: {NativePopupsPython}");
                state.AppendLine($"NativePopupsCSharp: {NativePopupsCSharp}");
                state.AppendLine($"NativePopupsSignatureBelow: {NativePopupsSignatureBelow}");
                state.AppendLine($"NativePopupsSignatureDocs: {NativePopupsSignatureDocs}");
                state.AppendLine($"StrictCompletionFilterDefault: {StrictCompletionFilterDefault}");
                state.Append(NativePopupsStatistics);
                return state.ToString();
            }
        }

        internal static void CountCompletionPopup() => Interlocked.Increment(ref s_completionPopups);

        internal static void CountSignaturePopup() => Interlocked.Increment(ref s_signaturePopups);
    }
}
