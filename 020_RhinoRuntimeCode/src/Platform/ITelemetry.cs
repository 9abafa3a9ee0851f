/*
 * Sends telemetry for an action and source, optionally with a typed payload.
 */
namespace Rhino.Runtime.Code.Platform;

public interface ITelemetry
{
    void Send(string action, string source);

    void Send<TValue>(string action, string source, TValue payload);
}
