// 016, the real-time API client: connects to the calculation service's hub and receives the
// updates of the project it follows.
using System;
using JalleZa.Api;
using JalleZa.Api.Messages;
using JalleZa.Server;
using Newtonsoft.Json;

namespace Examples
{
  static class RealTimeExample
  {
    public static void Run()
    {
      // The hub stand-in on this machine.
      using (var server = new UpdatesServer("token"))
      {
        server.Start();
        var client = new RealTimeClient(server.EndPoint, "token", new Version(1, 0));
        client.AddActiveProject(7);
        client.Connect();
        Console.WriteLine($"Status: {client.Status}");

        var received = client.AwaitMessagesReceivedAsync(EventType.FolderCreated, 1, 5000);
        server.WaitForConnections(1, 5000);
        server.SendUpdate((int)EventType.FolderCreated, 8, JsonConvert.SerializeObject(new IntegerMessage { Event = EventType.FolderCreated, Value = 1 }));
        server.SendUpdate((int)EventType.FolderCreated, 7, JsonConvert.SerializeObject(new IntegerMessage { Event = EventType.FolderCreated, Value = 42 }));
        foreach (IntegerMessage message in received.GetAwaiter().GetResult())
          Console.WriteLine($"Received {message.Event} of project 7: {message.Value}");
        client.Dispose();
      }
    }
  }
}
