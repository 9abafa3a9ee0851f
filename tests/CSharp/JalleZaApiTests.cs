/*
 * Runs a RealTimeClient against an UpdatesServer started inside the test, both using the same
 * token. The first test follows one connection from the handshake, through updates filtered by
 * active project, to a message type without a handler; the second checks that after Disconnect the
 * client stays disconnected past its reconnect delay. Each client is disposed before the using
 * block disposes the server.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using JalleZa.Api;
using JalleZa.Api.Messages;
using JalleZa.Server;
using Newtonsoft.Json;
using Xunit;

namespace Tests
{
  public class JalleZaApiTests
  {
    /// <summary>
    /// Receives the connection id through BindClient; the test compares it with the one the server
    /// recorded.
    /// </summary>
    class ConnectionHolder : IHubConnectionUpdater
    {
      public string ConnectionId { get; set; }
    }

    [Fact]
    public void ClientConnectsAndReceivesTheServersUpdates()
    {
      using (var server = new UpdatesServer("token-1"))
      {
        server.Start();
        var client = new RealTimeClient(server.EndPoint, "token-1", new Version(2, 5));
        var holder = new ConnectionHolder();
        client.BindClient(holder);
        // The client raises its events on its receiving thread.
        var folders = new System.Collections.Concurrent.ConcurrentQueue<IntegerMessage>();
        var failed = new System.Collections.Concurrent.ConcurrentQueue<RawMessage>();
        client.FolderCreated += m => folders.Enqueue(m);
        client.AllFailedMessages += m => failed.Enqueue(m);
        client.AddActiveProject(7);

        client.Connect();
        Assert.Equal(RealTimeClient.ConnectionStatus.Connected, client.Status);
        Assert.True(server.WaitForConnections(1, 5000));
        Assert.Equal(server.ConnectionIds.Single(), holder.ConnectionId);
        Assert.Equal("2.5", server.ClientVersions.Single());
        // The handshake the server received must name the json protocol.
        Assert.Contains(server.Received, m => m.Contains("\"protocol\":\"json\""));

        // The awaiter is created before the updates are sent so the matching message cannot arrive
        // before it listens.
        var wait = client.AwaitMessagesReceivedAsync(EventType.FolderCreated, 1, 5000);
        // Project 8 is filtered out; project 7 passes.
        server.SendUpdate((int)EventType.FolderCreated, 8, JsonConvert.SerializeObject(new IntegerMessage { Event = EventType.FolderCreated, Value = 1 }));
        server.SendUpdate((int)EventType.FolderCreated, 7, JsonConvert.SerializeObject(new IntegerMessage { Event = EventType.FolderCreated, Value = 42 }));
        var received = wait.GetAwaiter().GetResult();
        Assert.Equal(42, ((IntegerMessage)received.Single()).Value);
        Assert.Equal(42, folders.Single().Value);

        // A type with no handler reaches AllFailedMessages with its raw text.
        server.SendUpdate(999, null, "{}");
        // Failures have no awaiter, so the test polls every 10 ms for up to 5 seconds.
        var end = DateTime.UtcNow.AddSeconds(5);
        while (failed.Count == 0 && DateTime.UtcNow < end) System.Threading.Thread.Sleep(10);
        Assert.Equal(999, failed.Single().Type);
        // The raw message keeps the type 999 and a NotImplementedException as its error.
        Assert.IsType<NotImplementedException>(failed.Single().Exception);

        client.Dispose();
      }
    }

    [Fact]
    public void ClientStaysDisconnectedAfterDisconnect()
    {
      using (var server = new UpdatesServer("token-1"))
      {
        server.Start();
        // Reconnect delays of 10 to 20 ms, far shorter than the one-second sleep below, so any
        // reconnect would already have happened.
        var client = new RealTimeClient(server.EndPoint, "token-1", new Version(2, 5)) { RandomDelayMin = 10, RandomDelayMax = 20 };
        client.Connect();
        Assert.True(server.WaitForConnections(1, 5000));

        client.Disconnect();
        // Well past the reconnect delay.
        System.Threading.Thread.Sleep(1000);
        Assert.Equal(RealTimeClient.ConnectionStatus.Disconnected, client.Status);
        Assert.Empty(server.ConnectionIds);

        client.Dispose();
      }
    }
  }
}
