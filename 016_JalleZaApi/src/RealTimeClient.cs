/*
 * Keeps a SignalR hub connection to the server's "/updates" endpoint and turns each
 * "UpdateMessage" call into typed events; a call carries an event number, an optional project id
 * and a JSON body. MessageReceived first drops messages for filtered-out projects. ParseMessage
 * then deserializes the body by event number and raises the matching event, and AllEvents gets the
 * result; any exception on that path goes to AllFailedMessages instead. UpdateStatus reports
 * state, and a bound IHubConnectionUpdater gets the connection id after each start. A closed
 * connection restarts after a random delay unless the stop flag is set.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using Microsoft.AspNetCore.SignalR.Client;
using JalleZa.Api.Messages;
using Newtonsoft.Json;

namespace JalleZa.Api
{
	public class RealTimeClient : IDisposable
	{
		/// <summary>
		/// Null until BindClient is called; while null, connection ids are not pushed anywhere.
		/// </summary>
		private IHubConnectionUpdater _connectionIdUpdater;
		/// <summary>
		/// Volatile because the Closed handler may read it on another thread. Disconnect,
		/// DisconnectAsync and Dispose set it, and ConnectAsync clears it.
		/// </summary>
		private volatile bool _stopRequested;
		/// <summary>
		/// Each of these events is raised only by ParseMessage for the EventType member of the same
		/// name. It fires before AllEvents, and only for messages that pass the project filter; the
		/// payload type is fixed per event.
		/// </summary>
		public event OctaCoreEvent<StringMessage> Undefined;
		public event OctaCoreEvent<VoidMessage> ProjectCreated;
		public event OctaCoreEvent<VoidMessage> ProjectUpdated;
		public event OctaCoreEvent<VoidMessage> ProjectDeleted;

		public event OctaCoreEvent<IntegerMessage> FolderCreated;
		public event OctaCoreEvent<IntegerMessage> FolderDeleted;
		public event OctaCoreEvent<IntegerMessage> FolderMoved;
		public event OctaCoreEvent<IntegerMessage> FolderUpdated;

		public event OctaCoreEvent<IntegerMessage> CalculationGroupCreated;
		public event OctaCoreEvent<IntegerMessage> CalculationGroupDeleted;
		public event OctaCoreEvent<IntegerMessage> CalculationGroupMoved;
		public event OctaCoreEvent<IntegerMessage> CalculationGroupUpdated;

		public event OctaCoreEvent<IntegerMessage> CalculationCreated;
		public event OctaCoreEvent<IntegerMessage> CalculationDeleted;
		public event OctaCoreEvent<IntegerMessage> CalculationUpdated;

		public event OctaCoreEvent<IntegerMessage> ComponentCreated;
		public event OctaCoreEvent<IntegerMessage> ComponentDeleted;
		public event OctaCoreEvent<IntegerMessage> ComponentUpdated;

		public event OctaCoreEvent<IntegerMessage> CalculationGroupComponentCreated;
		public event OctaCoreEvent<IntegerMessage> CalculationGroupComponentDeleted;
		public event OctaCoreEvent<IntegerMessage> CalculationGroupComponentUpdated;

		public event OctaCoreEvent<IntegerMessage> ComponentRelationsUpdated;
		public event OctaCoreEvent<IntegerMessage> ComponentRelationAdded;
		public event OctaCoreEvent<IntegerMessage> ComponentRelationDeleted;

		public event OctaCoreEvent<VoidMessage> UserLoggedOn;
		public event OctaCoreEvent<VoidMessage> UserLoggedOff;
		public event OctaCoreEvent<HierarchyMessage> HierarchyUpdated;

		public event OctaCoreEvent<IntegerMessage> InventoryTemplateCreated;
		public event OctaCoreEvent<IntegerMessage> InventoryTemplateUpdated;
		public event OctaCoreEvent<IntegerMessage> InventoryTemplateDeleted;
		public event OctaCoreEvent<IntegerMessage> InventoryTemplatePropertiesUpdated;
		public event OctaCoreEvent<IntegerMessage> InventoryUpdated;
		public event OctaCoreEvent<IntegerMessage> ComponentAttachmentCreated;
		public event OctaCoreEvent<IntegerMessage> ComponentAttachmentDeleted;
		public event OctaCoreEvent<IntegerMessage> InventoryGroupCreate;
		public event OctaCoreEvent<IntegerMessage> InventoryGroupUpdate;
		public event OctaCoreEvent<IntegerMessage> InventoryCreated;
		public event OctaCoreEvent<IntegerMessage> InventoryUpdate;
		public event OctaCoreEvent<IntegerMessage> InventoryPropertyCreated;
		public event OctaCoreEvent<IntegerMessage> CalculationGroupOrderUpdate;
		public event OctaCoreEvent<IntegerMessage> CalculationUpdatedInventory;
		public event OctaCoreEvent<HierarchyMessage> HierarchyCreated;

		public event OctaCoreEvent<IntegerMessage> OrganisationCreated;
		public event OctaCoreEvent<IntegerMessage> OrganisationDeleted;
		public event OctaCoreEvent<IntegerMessage> OrganisationUpdated;

		public event OctaCoreEvent<IntegerMessage> OrganisationUserCreated;
		public event OctaCoreEvent<IntegerMessage> OrganisationUserUpdated;
		public event OctaCoreEvent<IntegerMessage> OrganisationUserDeleted;

		public event OctaCoreEvent<IntegerMessage> ProjectOrganisationCreated;
		public event OctaCoreEvent<IntegerMessage> ProjectOrganisationUpdated;
		public event OctaCoreEvent<IntegerMessage> ProjectOrganisationDeleted;

		public event OctaCoreEvent<IntegerMessage> CollectionCreated;
		public event OctaCoreEvent<IntegerMessage> CollectionUpdated;
		public event OctaCoreEvent<IntegerMessage> CollectionDeleted;
		public event OctaCoreEvent<IntegerMessage> CollectionItemAdded;
		public event OctaCoreEvent<IntegerMessage> CollectionItemDeleted;
		public event OctaCoreEvent<IntegerMessage> CollectionOrdinalsUpdated;




		/// <summary>
		/// Connecting covers the first start, each restart attempt after a close, and SignalR's
		/// reconnecting callback.
		/// </summary>
		public enum ConnectionStatus
		{
			Disconnected,
			Connected,
			Connecting
		}

		/// <summary>
		/// Deserializes with Json.NET reference preservation on. A null string or malformed JSON
		/// throws here, and MessageReceived reports that through AllFailedMessages instead of
		/// letting it escape.
		/// </summary>
		public static T FromJson<T>(string data)
		{
			return JsonConvert.DeserializeObject<T>(
				data,
				new JsonSerializerSettings
				{
					PreserveReferencesHandling = PreserveReferencesHandling.All,
				});
		}

		/// <summary>
		/// Virtual so a subclass can change parsing. Each case deserializes, raises its own event
		/// synchronously and returns the same object. A typed handler that throws therefore makes
		/// the whole message count as failed, and AllEvents is not raised for it.
		/// </summary>
		protected virtual IMessage ParseMessage(int typeEnum, string message)
		{
			// The cast never fails: a number with no named EventType member falls through to the
			// default case. For example, if the server sends 999 and no member has that value,
			// NotImplementedException results.
			var type = (EventType)typeEnum;

			switch (type)
			{
				// Undefined is deserialized as a StringMessage rather than one of the payload
				// types used below.
				case EventType.Undefined:
					var stringMessage = FromJson<StringMessage>(message);
					Undefined?.Invoke(stringMessage);
					return stringMessage;

				// Project events and the user log-on and log-off events are deserialized as
				// VoidMessage, unlike the IntegerMessage cases.
				case EventType.ProjectCreated:
					var typedMessageProjectCreated = FromJson<VoidMessage>(message);
					ProjectCreated?.Invoke(typedMessageProjectCreated);
					return typedMessageProjectCreated;

				case EventType.ProjectUpdated:
					var typedMessageProjectUpdated = FromJson<VoidMessage>(message);
					ProjectUpdated?.Invoke(typedMessageProjectUpdated);
					return typedMessageProjectUpdated;

				case EventType.ProjectDeleted:
					var typedMessageProjectDeleted = FromJson<VoidMessage>(message);
					ProjectDeleted?.Invoke(typedMessageProjectDeleted);
					return typedMessageProjectDeleted;

				// The IntegerMessage cases all follow the same three steps. A new event needs an
				// EventType member, an event field and a case here; otherwise its messages land in
				// the default case.
				case EventType.FolderCreated:
					var typedMessageFolderCreated = FromJson<IntegerMessage>(message);
					FolderCreated?.Invoke(typedMessageFolderCreated);
					return typedMessageFolderCreated;

				case EventType.FolderDeleted:
					var typedMessageFolderDeleted = FromJson<IntegerMessage>(message);
					FolderDeleted?.Invoke(typedMessageFolderDeleted);
					return typedMessageFolderDeleted;

				case EventType.FolderMoved:
					var typedMessageFolderMoved = FromJson<IntegerMessage>(message);
					FolderMoved?.Invoke(typedMessageFolderMoved);
					return typedMessageFolderMoved;

				case EventType.FolderUpdated:
					var typedMessageFolderUpdated = FromJson<IntegerMessage>(message);
					FolderUpdated?.Invoke(typedMessageFolderUpdated);
					return typedMessageFolderUpdated;

				case EventType.CalculationGroupCreated:
					var typedMessageCalculationGroupCreated = FromJson<IntegerMessage>(message);
					CalculationGroupCreated?.Invoke(typedMessageCalculationGroupCreated);
					return typedMessageCalculationGroupCreated;

				case EventType.CalculationGroupDeleted:
					var typedMessageCalculationGroupDeleted = FromJson<IntegerMessage>(message);
					CalculationGroupDeleted?.Invoke(typedMessageCalculationGroupDeleted);
					return typedMessageCalculationGroupDeleted;

				case EventType.CalculationGroupMoved:
					var typedMessageCalculationGroupMoved = FromJson<IntegerMessage>(message);
					CalculationGroupMoved?.Invoke(typedMessageCalculationGroupMoved);
					return typedMessageCalculationGroupMoved;

				case EventType.CalculationGroupUpdated:
					var typedMessageCalculationGroupUpdated = FromJson<IntegerMessage>(message);
					CalculationGroupUpdated?.Invoke(typedMessageCalculationGroupUpdated);
					return typedMessageCalculationGroupUpdated;

				// Calculation

				case EventType.CalculationCreated:
					var typedMessageCalculationCreated = FromJson<IntegerMessage>(message);
					CalculationCreated?.Invoke(typedMessageCalculationCreated);
					return typedMessageCalculationCreated;

				case EventType.CalculationDeleted:
					var typedMessageCalculationDeleted = FromJson<IntegerMessage>(message);
					CalculationDeleted?.Invoke(typedMessageCalculationDeleted);
					return typedMessageCalculationDeleted;

				case EventType.CalculationUpdated:
					var typedMessageCalculationUpdated = FromJson<IntegerMessage>(message);
					CalculationUpdated?.Invoke(typedMessageCalculationUpdated);
					return typedMessageCalculationUpdated;

				// Component

				case EventType.ComponentCreated:
					var typedMessageComponentCreated = FromJson<IntegerMessage>(message);
					ComponentCreated?.Invoke(typedMessageComponentCreated);
					return typedMessageComponentCreated;

				case EventType.ComponentDeleted:
					var typedMessageComponentDeleted = FromJson<IntegerMessage>(message);
					ComponentDeleted?.Invoke(typedMessageComponentDeleted);
					return typedMessageComponentDeleted;

				case EventType.ComponentUpdated:
					var typedMessageComponentUpdated = FromJson<IntegerMessage>(message);
					ComponentUpdated?.Invoke(typedMessageComponentUpdated);
					return typedMessageComponentUpdated;

				case EventType.CalculationGroupComponentCreated:
					var typedMessageCalculationGroupComponentCreated = FromJson<IntegerMessage>(message);
					CalculationGroupComponentCreated?.Invoke(typedMessageCalculationGroupComponentCreated);
					return typedMessageCalculationGroupComponentCreated;

				case EventType.CalculationGroupComponentDeleted:
					var typedMessageCalculationGroupComponentDeleted = FromJson<IntegerMessage>(message);
					CalculationGroupComponentDeleted?.Invoke(typedMessageCalculationGroupComponentDeleted);
					return typedMessageCalculationGroupComponentDeleted;

				case EventType.CalculationGroupComponentUpdated:
					var typedMessageCalculationGroupComponentUpdated = FromJson<IntegerMessage>(message);
					CalculationGroupComponentUpdated?.Invoke(typedMessageCalculationGroupComponentUpdated);
					return typedMessageCalculationGroupComponentUpdated;

				// Component relations
				case EventType.ComponentRelationsUpdated:
					var typedMessageComponentRelationsUpdated = FromJson<IntegerMessage>(message);
					ComponentRelationsUpdated?.Invoke(typedMessageComponentRelationsUpdated);
					return typedMessageComponentRelationsUpdated;

				case EventType.ComponentRelationAdded:
					var typedMessageComponentRelationAdded = FromJson<IntegerMessage>(message);
					ComponentRelationAdded?.Invoke(typedMessageComponentRelationAdded);
					return typedMessageComponentRelationAdded;

				case EventType.ComponentRelationDeleted:
					var typedMessageComponentRelationDeleted = FromJson<IntegerMessage>(message);
					ComponentRelationDeleted?.Invoke(typedMessageComponentRelationDeleted);
					return typedMessageComponentRelationDeleted;

				case EventType.UserLoggedOn:
					var typedMessageUserLoggedOn = FromJson<VoidMessage>(message);
					UserLoggedOn?.Invoke(typedMessageUserLoggedOn);
					return typedMessageUserLoggedOn;

				case EventType.UserLoggedOff:
					var typedMessageUserLoggedOff = FromJson<VoidMessage>(message);
					UserLoggedOff?.Invoke(typedMessageUserLoggedOff);
					return typedMessageUserLoggedOff;

				// HierarchyUpdated and HierarchyCreated are the only cases that deserialize a
				// HierarchyMessage.
				case EventType.HierarchyUpdated:
					var typedMessageHierarchyUpdated = FromJson<HierarchyMessage>(message);
					HierarchyUpdated?.Invoke(typedMessageHierarchyUpdated);
					return typedMessageHierarchyUpdated;

				case EventType.InventoryTemplateCreated:
					var typedMessageInventoryTemplateCreated = FromJson<IntegerMessage>(message);
					InventoryTemplateCreated?.Invoke(typedMessageInventoryTemplateCreated);
					return typedMessageInventoryTemplateCreated;

				case EventType.InventoryTemplateUpdated:
					var typedMessageInventoryTemplateUpdated = FromJson<IntegerMessage>(message);
					InventoryTemplateUpdated?.Invoke(typedMessageInventoryTemplateUpdated);
					return typedMessageInventoryTemplateUpdated;

				case EventType.InventoryTemplateDeleted:
					var typedMessageInventoryTemplateDeleted = FromJson<IntegerMessage>(message);
					InventoryTemplateDeleted?.Invoke(typedMessageInventoryTemplateDeleted);
					return typedMessageInventoryTemplateDeleted;

				case EventType.InventoryTemplatePropertiesUpdated:
					var typedMessageInventoryTemplatePropertiesUpdated = FromJson<IntegerMessage>(message);
					InventoryTemplatePropertiesUpdated?.Invoke(typedMessageInventoryTemplatePropertiesUpdated);
					return typedMessageInventoryTemplatePropertiesUpdated;

				case EventType.InventoryUpdated:
					var typedMessageInventoryUpdated = FromJson<IntegerMessage>(message);
					InventoryUpdated?.Invoke(typedMessageInventoryUpdated);
					return typedMessageInventoryUpdated;

				case EventType.ComponentAttachmentCreated:
					var typedMessageComponentAttachmentCreated = FromJson<IntegerMessage>(message);
					ComponentAttachmentCreated?.Invoke(typedMessageComponentAttachmentCreated);
					return typedMessageComponentAttachmentCreated;

				case EventType.ComponentAttachmentDeleted:
					var typedMessageComponentAttachmentDeleted = FromJson<IntegerMessage>(message);
					ComponentAttachmentDeleted?.Invoke(typedMessageComponentAttachmentDeleted);
					return typedMessageComponentAttachmentDeleted;

				case EventType.InventoryGroupCreate:
					var typedMessageInventoryGroupCreate = FromJson<IntegerMessage>(message);
					InventoryGroupCreate?.Invoke(typedMessageInventoryGroupCreate);
					return typedMessageInventoryGroupCreate;

				case EventType.InventoryGroupUpdate:
					var typedMessageInventoryGroupUpdate = FromJson<IntegerMessage>(message);
					InventoryGroupUpdate?.Invoke(typedMessageInventoryGroupUpdate);
					return typedMessageInventoryGroupUpdate;

				// Raises InventoryCreated; InventoryUpdated and InventoryUpdate are separate
				// EventType values with their own events.
				case EventType.InventoryCreated:
					var typedMessageInventoryCreate = FromJson<IntegerMessage>(message);
					InventoryCreated?.Invoke(typedMessageInventoryCreate);
					return typedMessageInventoryCreate;

				case EventType.InventoryUpdate:
					var typedMessageInventoryUpdate = FromJson<IntegerMessage>(message);
					InventoryUpdate?.Invoke(typedMessageInventoryUpdate);
					return typedMessageInventoryUpdate;

				case EventType.InventoryPropertyCreated:
					var typedMessageInventoryPropertyCreate = FromJson<IntegerMessage>(message);
					InventoryPropertyCreated?.Invoke(typedMessageInventoryPropertyCreate);
					return typedMessageInventoryPropertyCreate;

				case EventType.CalculationGroupOrderUpdate:
					var typedMessageCalculationGroupOrderUpdate = FromJson<IntegerMessage>(message);
					CalculationGroupOrderUpdate?.Invoke(typedMessageCalculationGroupOrderUpdate);
					return typedMessageCalculationGroupOrderUpdate;

				case EventType.CalculationUpdatedInventory:
					var typedMessageCalculationUpdatedInventory = FromJson<IntegerMessage>(message);
					CalculationUpdatedInventory?.Invoke(typedMessageCalculationUpdatedInventory);
					return typedMessageCalculationUpdatedInventory;

				case EventType.HierarchyCreated:
					var typedMessageHierarchyCreated = FromJson<HierarchyMessage>(message);
					HierarchyCreated?.Invoke(typedMessageHierarchyCreated);
					return typedMessageHierarchyCreated;

				case EventType.OrganisationCreated:
					var typedMessageOrganisationCreated = FromJson<IntegerMessage>(message);
					OrganisationCreated?.Invoke(typedMessageOrganisationCreated);
					return typedMessageOrganisationCreated;

				case EventType.OrganisationDeleted:
					var typedMessageOrganisationDeleted = FromJson<IntegerMessage>(message);
					OrganisationDeleted?.Invoke(typedMessageOrganisationDeleted);
					return typedMessageOrganisationDeleted;

				case EventType.OrganisationUpdated:
					var typedMessageOrganisationUpdated = FromJson<IntegerMessage>(message);
					OrganisationUpdated?.Invoke(typedMessageOrganisationUpdated);
					return typedMessageOrganisationUpdated;

				case EventType.OrganisationUserCreated:
					var typedMessageOrganisationUserCreated = FromJson<IntegerMessage>(message);
					OrganisationUserCreated?.Invoke(typedMessageOrganisationUserCreated);
					return typedMessageOrganisationUserCreated;

				case EventType.OrganisationUserUpdated:
					var typedMessageOrganisationUserUpdated = FromJson<IntegerMessage>(message);
					OrganisationUserUpdated?.Invoke(typedMessageOrganisationUserUpdated);
					return typedMessageOrganisationUserUpdated;

				case EventType.OrganisationUserDeleted:
					var typedMessageOrganisationUserDeleted = FromJson<IntegerMessage>(message);
					OrganisationUserDeleted?.Invoke(typedMessageOrganisationUserDeleted);
					return typedMessageOrganisationUserDeleted;

				case EventType.ProjectOrganisationCreated:
					var typedMessageProjectOrganisationCreated = FromJson<IntegerMessage>(message);
					ProjectOrganisationCreated?.Invoke(typedMessageProjectOrganisationCreated);
					return typedMessageProjectOrganisationCreated;

				case EventType.ProjectOrganisationUpdated:
					var typedMessageProjectOrganisationUpdated = FromJson<IntegerMessage>(message);
					ProjectOrganisationUpdated?.Invoke(typedMessageProjectOrganisationUpdated);
					return typedMessageProjectOrganisationUpdated;

				case EventType.ProjectOrganisationDeleted:
					var typedMessageProjectOrganisationDeleted = FromJson<IntegerMessage>(message);
					ProjectOrganisationDeleted?.Invoke(typedMessageProjectOrganisationDeleted);
					return typedMessageProjectOrganisationDeleted;

				case EventType.CollectionCreated:
					var typedMessageCollectionCreated = FromJson<IntegerMessage>(message);
					CollectionCreated?.Invoke(typedMessageCollectionCreated);
					return typedMessageCollectionCreated;

				case EventType.CollectionUpdated:
					var typedMessageCollectionUpdated = FromJson<IntegerMessage>(message);
					CollectionUpdated?.Invoke(typedMessageCollectionUpdated);
					return typedMessageCollectionUpdated;

				case EventType.CollectionDeleted:
					var typedMessageCollectionDeleted = FromJson<IntegerMessage>(message);
					CollectionDeleted?.Invoke(typedMessageCollectionDeleted);
					return typedMessageCollectionDeleted;

				case EventType.CollectionItemAdded:
					var typedMessageCollectionItemAdded = FromJson<IntegerMessage>(message);
					CollectionItemAdded?.Invoke(typedMessageCollectionItemAdded);
					return typedMessageCollectionItemAdded;

				case EventType.CollectionItemDeleted:
					var typedMessageCollectionItemDeleted = FromJson<IntegerMessage>(message);
					CollectionItemDeleted?.Invoke(typedMessageCollectionItemDeleted);
					return typedMessageCollectionItemDeleted;

				case EventType.CollectionOrdinalsUpdated:
					var typedMessageCollectionOrdinalsUpdated = FromJson<IntegerMessage>(message);
					CollectionOrdinalsUpdated?.Invoke(typedMessageCollectionOrdinalsUpdated);
					return typedMessageCollectionOrdinalsUpdated;

				// Reached by any event number not listed above. MessageReceived catches the
				// exception and reports the raw message through AllFailedMessages.
				default:
					throw new NotImplementedException($"No handler is implemented for event type with number {typeEnum}");
			}
		}

		/// <summary>
		/// Raised by UpdateStatus, with this client as sender, on every status set, including
		/// repeats of the current status.
		/// </summary>
		public event EventHandler<ConnectionStatus> ConntectionStatusUpdated;

		/// <summary>
		/// Stops filtering without clearing EnabledProjects, so a later AddActiveProject turns the
		/// filter back on with the old projects still enabled.
		/// </summary>
		public void DisableProjectFilter()
		{
			ProjectFilterEnabled = false;
		}

		/// <summary>
		/// False until the first AddActiveProject; while false, every project id passes IsEnabled.
		/// </summary>
		protected bool ProjectFilterEnabled { get; set; }

		/// <summary>
		/// Turning the filter on means that once any project is added, messages for all other
		/// projects are dropped.
		/// </summary>
		public void AddActiveProject(int project)
		{
			EnabledProjects.Add(project);
			ProjectFilterEnabled = true;
		}

		/// <summary>
		/// Replaces the set. With an empty sequence the set ends empty and the filter keeps its
		/// previous state: a filter that was on now drops every project-tagged message, while one
		/// never enabled still passes everything. Example: after SetActiveProjects of 3 and 7, a
		/// message for project 5 is dropped and one for 7 passes.
		/// </summary>
		public void SetActiveProjects(IEnumerable<int> projects)
		{
			EnabledProjects.Clear();

			foreach (var project in projects)
			{
				AddActiveProject(project);
			}
		}

		/// <summary>
		/// Leaves the filter on, so removing the last project drops all project-tagged messages
		/// rather than letting them through.
		/// </summary>
		public void DisableProject(int project)
		{
			EnabledProjects.Remove(project);
		}

		/// <summary>
		/// Messages without a project always pass. Otherwise the id must be in EnabledProjects,
		/// unless filtering is off.
		/// </summary>
		public bool IsEnabled(int? project)
		{
			return project == null || !ProjectFilterEnabled || EnabledProjects.Contains(project.Value);
		}

		/// <summary>
		/// Holds the ids checked by IsEnabled; adding an id twice keeps one entry.
		/// </summary>
		protected HashSet<int> EnabledProjects { get; } = new HashSet<int>();

		/// <summary>
		/// Bounds, in milliseconds, of the wait before each restart attempt after a close.
		/// Random.Next excludes the upper bound, so the defaults give 1000 to 4999 ms. A minimum
		/// above the maximum makes the restart loop throw.
		/// </summary>
		public int RandomDelayMax { get; set; } = 5000;
		public int RandomDelayMin { get; set; } = 1000;
		/// <summary>
		/// The given handler is returned whenever the connection asks for an HTTP handler, and the
		/// token stays fixed for the life of the connection. Initialize must come after the
		/// connection is built, because the Closed, Reconnected and Reconnecting forwarders do
		/// nothing while HubConnection is null.
		/// </summary>
		public RealTimeClient(string endPoint, HttpMessageHandler handler, string token, Version currentVersion)
		{
			Version = currentVersion;

			HubConnection = new HubConnectionBuilder().WithUrl($"{endPoint}/updates", options =>
			{
				options.HttpMessageHandlerFactory = _ => handler;
				options.AccessTokenProvider = () => Task.FromResult(token);
			}).Build();

			Initialize();
		}
		public Version Version { get; set; }
		/// <summary>
		/// Same setup without a custom handler. The version travels as the clientVersion query
		/// value, formatted by Version.ToString, for example "1.2.3".
		/// </summary>
		public RealTimeClient(string endPoint, string token, Version currentVersion)
		{
			HubConnection = new HubConnectionBuilder().WithUrl($"{endPoint}/updates?clientVersion={currentVersion}", options =>
			{
				options.AccessTokenProvider = () => Task.FromResult(token);
			}).Build();

			Initialize();
		}


		/// <summary>
		/// Called once by each constructor; a second call would register every callback twice.
		/// </summary>
		private void Initialize()
		{
			// The three type arguments must match the number and types of the arguments the server
			// sends with "UpdateMessage", or the invocation fails to bind.
			HubConnection.On<int, int?, string>("UpdateMessage", MessageReceived);
			Closed += SocketClient_OnClosedAsync;
			Reconnected += SocketClient_OnReconnected;
			Reconnecting += SocketClient_OnReconnecting;
		}

		/// <summary>
		/// Runs when the connection closes for good. After an explicit Disconnect it stays closed;
		/// otherwise it restarts after the random delay, retrying until a start succeeds.
		/// </summary>
		private async Task SocketClient_OnClosedAsync(Exception arg)
		{
			// Status goes to Disconnected first, even after an explicit stop.
			UpdateStatus(ConnectionStatus.Disconnected);
			while (true)
			{
				// A new Random is created for each attempt.
				await Task.Delay(new Random().Next(RandomDelayMin, RandomDelayMax));
				// Quits without touching status if a stop was requested during the wait. It also
				// quits if the connection is no longer Disconnected, for example because
				// ConnectAsync started it meanwhile.
				if (_stopRequested || HubConnection.State != HubConnectionState.Disconnected) return;
				UpdateStatus(ConnectionStatus.Connecting);
				try
				{
					// A failed start sets Disconnected, and the loop waits a fresh random delay
					// before retrying, with no limit on attempts.
					await HubConnection.StartAsync();
					break;
				}
				catch (Exception)
				{
					UpdateStatus(ConnectionStatus.Disconnected);
				}
			}
			// A restarted connection gets a new connection id from the server, so the bound
			// updater is refreshed before Connected is reported.
			UpdateConnectionId();
			UpdateStatus(ConnectionStatus.Connected);
		}

		/// <summary>
		/// These two handlers only mirror SignalR's reconnect callbacks into Status.
		/// </summary>
		private Task SocketClient_OnReconnected(string arg)
		{
			UpdateStatus(ConnectionStatus.Connected);
			return Task.CompletedTask;
		}

		private Task SocketClient_OnReconnecting(Exception ex)
		{
			UpdateStatus(ConnectionStatus.Connecting);
			return Task.CompletedTask;
		}

		/// <summary>
		/// Replaces any earlier updater. The id is pushed only on the next successful connect, not
		/// at binding time.
		/// </summary>
		public void BindClient(IHubConnectionUpdater client)
		{
			_connectionIdUpdater = client;
		}

		/// <summary>
		/// Bound to the hub's "UpdateMessage" callback. Filtered messages are dropped silently,
		/// with no failure report.
		/// </summary>
		private void MessageReceived(int typeEnum, int? project, string message)
		{
			if (!IsEnabled(project)) return;

			IMessage parsedMessage;

			try
			{
				parsedMessage = ParseMessage(typeEnum, message);
			}
			catch (Exception e)
			{
				// Only exceptions from ParseMessage and the typed event handlers land here.
				// AllEvents handlers run outside the try, so their exceptions go back to the hub
				// connection.
				AllFailedMessages?.Invoke(new RawMessage { Type = typeEnum, Exception = e, Message = message, Project = project });
				return;
			}

			AllEvents?.Invoke(parsedMessage);
		}

		/// <summary>
		/// Blocks until the start finishes and rethrows any start failure to the caller.
		/// </summary>
		public void Connect()
		{
			ConnectAsync().GetAwaiter().GetResult();
			UpdateConnectionId();
		}

		/// <summary>
		/// Clears the stop flag so that later unexpected closes are restarted again. If StartAsync
		/// throws or is cancelled, the exception propagates and Status stays Connecting.
		/// </summary>
		public async Task ConnectAsync(System.Threading.CancellationToken token = default)
		{
			_stopRequested = false;
			UpdateStatus(ConnectionStatus.Connecting);
			await HubConnection.StartAsync(token);
			UpdateConnectionId();
			UpdateStatus(ConnectionStatus.Connected);
		}

		/// <summary>
		/// Pushes the id only when the connection is actually Connected and an updater is bound;
		/// otherwise it does nothing.
		/// </summary>
		private void UpdateConnectionId()
		{
			if (HubConnection.State == HubConnectionState.Connected && _connectionIdUpdater != null)
			{
				_connectionIdUpdater.ConnectionId = HubConnection.ConnectionId;
			}
		}

		public void Disconnect()
		{
			// Blocks until the stop completes. This still fires Closed, which does not restart
			// the connection.
			DisconnectAsync().GetAwaiter().GetResult();
		}
		/// <summary>
		/// Sets the flag before stopping, so the Closed handler, which checks it after its delay,
		/// does not restart the connection.
		/// </summary>
		public Task DisconnectAsync(System.Threading.CancellationToken token = default)
		{
			_stopRequested = true;
			return HubConnection.StopAsync(token);
		}

		/// <summary>
		/// Public, so callers can set any status; it does not touch the connection.
		/// </summary>
		public void UpdateStatus(ConnectionStatus status)
		{
			Status = status;
			ConntectionStatusUpdated?.Invoke(this, status);
		}

		/// <summary>
		/// Also settable from outside, and never checked against HubConnection.State.
		/// </summary>
		public ConnectionStatus Status { get; set; }

		/// <summary>
		/// Replacing this after construction leaves the UpdateMessage callback and the close
		/// handlers on the old connection.
		/// </summary>
		public HubConnection HubConnection { get; set; }

		/// <summary>
		/// These three events forward subscriptions to the current HubConnection; a subscription
		/// made while it is null is silently dropped.
		/// </summary>
		public event Func<Exception, Task> Closed
		{
			add
			{
				if (HubConnection != null) HubConnection.Closed += value;
			}

			remove
			{
				if (HubConnection != null) HubConnection.Closed -= value;
			}
		}

		public event Func<Exception, Task> Reconnecting
		{
			add
			{
				if (HubConnection != null) HubConnection.Reconnecting += value;
			}

			remove
			{
				if (HubConnection != null) HubConnection.Reconnecting -= value;
			}
		}

		public event Func<string, Task> Reconnected
		{
			add
			{
				if (HubConnection != null) HubConnection.Reconnected += value;
			}

			remove
			{
				if (HubConnection != null) HubConnection.Reconnected -= value;
			}
		}

		/// <summary>
		/// AllEvents fires after the typed event for every message that parsed. AllFailedMessages
		/// fires instead when parsing or a typed handler threw, carrying the raw fields and the
		/// exception.
		/// </summary>
		public event OctaCoreEvent<IMessage> AllEvents;
		public event OctaCoreEvent<RawMessage> AllFailedMessages;

		/// <summary>
		/// Sets the stop flag first, so a Closed callback raised during disposal does not try to
		/// restart, then blocks until disposal completes.
		/// </summary>
		public void Dispose()
		{
			_stopRequested = true;
			var task = HubConnection.DisposeAsync();
			task.GetAwaiter().GetResult();
		}

		/// <summary>
		/// Returns null when nothing arrives in time, since the list is then empty.
		/// </summary>
		public async Task<IMessage> AwaitMessageReceivedAsync(EventType type = EventType.Undefined, int timeout = 500)
		{
			return (await AwaitMessagesReceivedAsync(type, 1, timeout)).FirstOrDefault();
		}

		/// <summary>
		/// Polls every 5 ms instead of waiting on a signal. Only messages raised after subscription
		/// count, and a failed message of any event type throws, even when another type is awaited.
		/// </summary>
		public async Task<List<IMessage>> AwaitMessagesReceivedAsync(EventType type = EventType.Undefined, int messageCount = 1, int timeout = 500)
		{
			var myReceivedMessages = new List<IMessage>();
			var myFailedMessages = new List<RawMessage>();
			try
			{
				AllEvents += RegisterMessage;
				AllFailedMessages += RegisterFailedMessage;

				// The loop runs once, then again while count++ is at most stepCount. A 500 ms
				// timeout gives stepCount 100 and up to 102 passes, each waiting at least 5 ms;
				// timeout 0 still gives 2 passes.
				var stepCount = timeout / 5.0;
				var count = 0;

				do
				{
					await Task.Delay(5);

					if (myFailedMessages.Count > 0)
					{
						throw new Exception("Messages failed to deserialize");
					}

					// Returns as soon as at least messageCount matches have arrived; the list can
					// hold more if several came in during one delay.
					if (myReceivedMessages.Count >= messageCount)
					{
						return myReceivedMessages;
					}
				} while (count++ <= stepCount);

				// A timeout returns an empty list, not an exception, even when some but not all of
				// the expected messages arrived.
				return new List<IMessage>();
			}
			finally
			{
				// Unsubscribing in finally also runs after the throw and the early return, so no
				// handler stays attached.
				AllEvents -= RegisterMessage;
				AllFailedMessages -= RegisterFailedMessage;
			}


			void RegisterMessage(IMessage args)
			{
				// Undefined acts as a wildcard and accepts every event.
				if (args.Event == type || type == EventType.Undefined)
				{
					myReceivedMessages.Add(args);
				}
			}

			void RegisterFailedMessage(RawMessage args)
			{
				myFailedMessages.Add(args);
			}
		}
	}
}
