/*
 * Keeps OAuth2 and OpenID tokens plus one lease token per product in a file-backed IPC database,
 * and uses a named-pipe event handle as a lock so processes sharing the same file path take turns.
 * Each public method takes the lock, reads the whole CloudZooData, changes it, writes it back, and
 * releases the lock, calling the lease endpoint over HTTP where needed. A background loop started
 * by the constructor compares the stored version with a cached copy, raises events for token and
 * lease changes, and keeps a websocket open while a valid lease exists. Every two minutes it also
 * purges, voids and renews leases, and server messages on the websocket can void or renegotiate a
 * lease.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Rhino.Runtime.RhinoAccounts;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http.Headers;
using System.Net.NetworkInformation;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Web;

namespace TelteRa.CloudZoo
{
  public class CloudZooManager : IDisposable
  {

    #region Background Timer
    /// <summary>
    /// Starts one day in the past so the first background pass finds more than two minutes elapsed
    /// and runs the lease watch at once.
    /// </summary>
    DateTime _lastLeaseWatchExecutionDate = DateTime.UtcNow - TimeSpan.FromDays(1);
    /// <summary>
    /// Cancelled in Dispose to end the timer loop that drives _BackgroundUpdates.
    /// </summary>
    CancellationTokenSource _timerTaskCancellationTokenSource = new CancellationTokenSource();
    /// <summary>
    /// Last database contents seen by _FileSyncAsync, diffed against each fresh read to decide
    /// which events to raise.
    /// </summary>
    CloudZooData _cachedData = new CloudZooData();
    /// <summary>
    /// Database version that _cachedData matches; compared with _data.GetVersion() each tick and
    /// replaced only after a change has been fully handled.
    /// </summary>
    Guid _cahcedDataVersion = Guid.Empty;

    /// <summary>
    /// Holds the loop started at the end of the constructor.
    /// </summary>
    private System.Threading.Tasks.Task _backgroundUpdatesTask;

    /// <summary>
    /// Server error codes that mean a lease cannot be renewed: background renewal marks such leases
    /// RemotelyVoided, and GetLeaseAsync rethrows them instead of storing a PendingActive lease.
    /// They are matched by name against the string in the exception's Data["Error"].
    /// </summary>
    private readonly String[] _catchableErrors = { 
      nameof(TelteRaCloudZooServerException.Errors.ErrorUserLeaseNoLicenses),
      nameof(TelteRaCloudZooServerException.Errors.ErrorUserLeaseNoValidSeats),
      nameof(TelteRaCloudZooServerException.Errors.ErrorUserLeaseLicensesExpired),
      nameof(TelteRaCloudZooServerException.Errors.ErrorSeatBillingNotSupported),
      nameof(TelteRaCloudZooServerException.Errors.ErrorHourlyBillingNotSupported),
      nameof(TelteRaCloudZooServerException.Errors.ErrorForbidden),
  };
    #endregion

    // Used by the Manager.
    #region Variables

    private TelteRa.IPC.IPCDatabase<CloudZooData> _data;
    /// <summary>
    /// Created and replaced by _WebSocketSync; null until the first valid lease is seen.
    /// </summary>
    private TelteRa.Network.Proxy.AuthenticatedProxyWebSocket _websocket;

    /// <summary>
    /// The whole persisted payload; every change reads a full copy from _data, edits it, and writes
    /// the full object back with SetData.
    /// </summary>
    internal class CloudZooData
    {
      public TelteRa.RhinoAccounts.OpenIDConnectToken OpenIdToken { get; set; }
      public TelteRa.RhinoAccounts.OAuth2Token Oauth2Token { get; set; }
      /// <summary>
      /// Keyed by product id, so each product holds at most one lease token.
      /// </summary>
      public Dictionary<Guid, LeaseToken> LeaseTokens { get; set; } = new Dictionary<Guid, LeaseToken>();
    }

    /// <summary>
    /// Cross-process lock named from _pathHash; Wait or WaitAsync acquires it and Set releases it,
    /// always inside try/finally in this class.
    /// </summary>
    private TelteRa.IPC.AsyncEventHandle _eventHandle;
    /// <summary>
    /// Created by the background task with a single allowed instance and disposed in Dispose.
    /// </summary>
    private System.IO.Pipes.NamedPipeServerStream _pipeServer;
    /// <summary>
    /// Derived from the database file path, so every process using the same path gets the same
    /// value for pipe names and the pathHash sent to the server.
    /// </summary>
    private Guid _pathHash;
    #endregion

    /// <summary>
    /// Opens a websocket when a valid lease of the current Version exists and closes it when none
    /// does. An open or connecting socket is kept unless forceReconnection is set; a closed,
    /// closing or missing one is rebuilt with a query naming the user's groups, the first valid
    /// lease, the device and _pathHash.
    /// </summary>
    async Task _WebSocketSync(bool forceReconnection, CloudZooData newData)
    {
      // Lazy query: evaluated once by FirstOrDefault here and again by First when the query string
      // is built.
      var validLeases = newData.LeaseTokens.Values.ToList().Where(x => x.IsValid && x.Version == Version);
      if(validLeases.FirstOrDefault() != null)
      {
        // Reconnects when there is no socket, it is closed or closing, or the caller forces it.
        if (_websocket == null || _websocket.ReadyState == WebSocketSharp.WebSocketState.Closed || _websocket.ReadyState == WebSocketSharp.WebSocketState.Closing || forceReconnection)
        {
          #region Connect
          // Close the Connection.
          if (_websocket != null)
          {
            if (_websocket.ReadyState == WebSocketSharp.WebSocketState.Open || _websocket.ReadyState == WebSocketSharp.WebSocketState.Connecting)
            {
              // Close runs on the thread pool so the blocking close does not block the awaiting
              // caller.
              await Task.Run(() =>
              {
                _websocket.Close();
              });
            }
          }
          // Open the Connection.
          var currentDevice = Utilities.GetCurrentDevice();
          // Builds the connection query; keys may repeat, as groupIds does below.
          var nvc = HttpUtility.ParseQueryString(string.Empty);
          // One groupIds entry per group in the OpenID token, so newData.OpenIdToken must be
          // non-null whenever a valid lease exists.
          foreach (var group in newData.OpenIdToken.AllGroups.Keys)
            nvc.Add("groupIds", group);
          nvc.Add("lease", validLeases.First().RawToken);
          nvc.Add("deviceName", currentDevice.Name);
          nvc.Add("devicePlatform", currentDevice.Platform.ToString());
          nvc.Add("languageId", currentDevice.LanguageId);
          nvc.Add("pathHash", _pathHash.ToString());
          _websocket = new TelteRa.Network.Proxy.AuthenticatedProxyWebSocket();
          _websocket.OnClose += (sender, e) =>
          {
          };
          _websocket.OnOpen += (sender, e) =>
          {
          };
          _websocket.OnError += (sender, e) =>
          {
          };
          // Server messages arrive as a JSON object; only the cmdLeaseVoid command is acted on,
          // any other command is ignored.
          _websocket.OnMessage += (sender, e) =>
          {
            var dataMap = JsonConvert.DeserializeObject<Dictionary<string, object>>(e.Data);
            if (dataMap["Command"].ToString() == "cmdLeaseVoid")
            {
              // ProductId, Message, GroupId and AutoRenegotiate are optional; absent keys fall
              // back to defaults, and a missing AutoRenegotiate later counts as true.
              var productId = dataMap.ContainsKey("ProductId") && dataMap["ProductId"] != null ? new Guid(dataMap["ProductId"].ToString()) : Guid.Empty;
              var message = dataMap.ContainsKey("Message") ? dataMap["Message"]?.ToString() : null;
              var groupId = dataMap.ContainsKey("GroupId") ? dataMap["GroupId"]?.ToString() : null;
              var autoRenegotiate = (dataMap.ContainsKey("AutoRenegotiate") ? dataMap["AutoRenegotiate"] as bool? : null);
              // First check is made without the lock to skip voids for leases this process does
              // not hold under the same group; the data is read again under the lock below.
              var cachedData = _data.GetData() ?? new CloudZooData();
              if (cachedData.LeaseTokens.ContainsKey(productId) && cachedData.LeaseTokens[productId].GroupId == groupId)
              {
                // Blocking Wait because the message handler is synchronous.
                _eventHandle.Wait();
                try
                {
                  var dbData = _data.GetData() ?? new CloudZooData();
                  // A lease already RemotelyVoided is skipped, so a repeated void message does not
                  // process it twice.
                  if (dbData.LeaseTokens.ContainsKey(productId) && dbData.LeaseTokens[productId].GroupId == groupId && dbData.LeaseTokens[productId].State != LeaseToken.LeaseState.RemotelyVoided)
                  {
                    // With a group and renegotiation allowed, a new lease is requested for that
                    // group; otherwise the lease is marked RemotelyVoided with the server's
                    // message.
                    if (groupId != null && autoRenegotiate.GetValueOrDefault(true))
                    {
                      // Renegotiates only if the lease under the lock still equals the one read
                      // before locking, ignoring error metadata; if another process changed it in
                      // between, nothing is requested.
                      if (cachedData.LeaseTokens[productId].Equals(dbData.LeaseTokens[productId], compareErrorMetadata: false))
                      {
                        try
                        {
                          // 100000 ms, so the renegotiation request gets 100 seconds.
                          var cts = new CancellationTokenSource(100000);
                          // Result blocks and wraps any failure in AggregateException; the catch
                          // stores its inner exception on a RemotelyVoided copy of the old token.
                          var leaseToken = _GetLeaseTokenAsync(cts.Token, dbData.Oauth2Token, productId, groupId).Result;
                          dbData.LeaseTokens[productId] = leaseToken;
                        }
                        catch (AggregateException ex)
                        {
                          var token = dbData.LeaseTokens[productId];
                          // A fresh failure id and the current UTC time mark this as a new
                          // failure, which _FileSyncAsync later reports.
                          dbData.LeaseTokens[productId] = new LeaseToken(token.RawToken, token.Version, LeaseToken.LeaseState.RemotelyVoided, Guid.NewGuid(), DateTime.UtcNow, new ExceptionInfo(ex.InnerException));
                        }
                      }
                    }
                    else
                    {
                      var token = dbData.LeaseTokens[productId];
                      dbData.LeaseTokens[productId] = new LeaseToken(token.RawToken, token.Version, LeaseToken.LeaseState.RemotelyVoided, Guid.NewGuid(), DateTime.UtcNow, new ExceptionInfo(new TelteRaCloudZooLeaseRemotelyVoidedException(message)));
                    }

                    // Written whenever the lease still matched under the lock, even when the
                    // equality check skipped renegotiation.
                    _data.SetData(dbData);
                  }
                }
                finally { _eventHandle.Set(); }
              }
            }
          };
          #endregion
          // The connection attempt is bounded at 90 seconds.
          using (var tokenSource = new CancellationTokenSource(TimeSpan.FromSeconds(90)))
            await Task.Run(() =>
              {
                // Endpoint depends on UseLocalhost, UseNewCloudZooUrl and Version; the built query
                // is appended after a question mark.
                _websocket.Connect(tokenSource.Token, TelteRa.CloudZoo.Secrets.GetCloudZooWebSocketEndpoint(UseLocalhost, UseNewCloudZooUrl, Version) + "?" + Extensions.NameValueCollectionExtensions.ToQueryString(nvc));
              });
        }
      }
      else
      {
        // No valid lease: any open or connecting socket is closed and the object is kept for later
        // reuse checks.
        if (_websocket != null)
        {
          if (_websocket.ReadyState == WebSocketSharp.WebSocketState.Open || _websocket.ReadyState == WebSocketSharp.WebSocketState.Connecting)
          {
            await Task.Run(() =>
            {
              _websocket.Close();
            });
          }
        }
      }
    }

    #region File Sync
    /// <summary>
    /// Runs on every background tick. When the stored version differs from the cached one, it
    /// raises events for changed tokens, changed or failed leases and removed leases, then syncs
    /// the websocket. Any exception is swallowed before the cache is updated, so the same change is
    /// handled again, and its events may fire again, on the next tick.
    /// </summary>
    async Task _FileSyncAsync()
    {
      // Trigger all events for any changes that may have occured.
      try
      {
        #region Check for external changes.
        // Version comparison is cheap, so the full data is read only when something was written.
        if (_cahcedDataVersion != _data.GetVersion())
        {
          var forceReconnection = false;
          Guid newVersion;
          // Reads the data and its version together, so the version stored later matches exactly
          // this data.
          var newData = _data.GetData(out newVersion) ?? new CloudZooData();
          if (!object.Equals(_cachedData.Oauth2Token, newData.Oauth2Token) || !object.Equals(_cachedData.OpenIdToken, newData.OpenIdToken))
          {
            // Only an OpenID change forces a reconnect, because the group ids in the socket query
            // come from that token.
            forceReconnection = !object.Equals(_cachedData.OpenIdToken, newData.OpenIdToken);
            OnAuthTokensChanged?.Invoke(this, new OnAuthTokensChangedArgs(newData.Oauth2Token, newData.OpenIdToken));
          }

          // Lease Changes.
          foreach (var leaseToken in newData.LeaseTokens.Values.Except(_cachedData.LeaseTokens.Values))
          {
            // Except keeps new or changed tokens. When the cached token for the same product is
            // equal ignoring error metadata, only the failure information changed, so a failure
            // event is raised: RemotelyVoided tokens raise OnLeaseRemotelyVoided, others
            // OnLeaseUpdateFailed. Any other difference counts as a new lease.
            if (_cachedData.LeaseTokens.ContainsKey(leaseToken.ProductId) && _cachedData.LeaseTokens[leaseToken.ProductId].Equals(leaseToken, compareErrorMetadata: false))
            {
              if (leaseToken.State == LeaseToken.LeaseState.RemotelyVoided)
                OnLeaseRemotelyVoided?.Invoke(this, new OnLeaseRemotelyVoidedArgs(leaseToken, leaseToken.LastUpdateExceptionInfo));
              else
                OnLeaseUpdateFailed?.Invoke(this, new OnLeaseUpdateFailedArgs(leaseToken));
            }
            else
              OnLeaseChanged?.Invoke(this, new OnLeaseChangedArgs(leaseToken, newData.Oauth2Token, newData.OpenIdToken));
          }
          // Products present in the cache but gone from the database raise OnLeaseVoided with the
          // title, version and type from the cached token.
          foreach (var productId in _cachedData.LeaseTokens.Keys.Except(newData.LeaseTokens.Keys))
          {
            var leaseToken = _cachedData.LeaseTokens[productId];
            OnLeaseVoided?.Invoke(this, new OnLeaseVoidedArgs(productId, leaseToken.ProductTitle, leaseToken.ProductVersion, leaseToken.ProductType));
          }


          // Websocket DeSync.
          await _WebSocketSync(forceReconnection, newData).ConfigureAwait(false);

          // Cache is advanced only after events and websocket sync succeed.
          _cahcedDataVersion = newVersion;
          _cachedData = newData;
        }
        #endregion
      }
      catch (Exception)
      {
      }
    }
    #endregion

    #region Lease Watch
    /// <summary>
    /// Runs at most every two minutes from _BackgroundUpdates. The order matters: invalid tokens
    /// are purged first, PendingInactive leases are voided next, the remaining leases are renewed,
    /// and then the socket is pinged and resynced with the fresh data. One 90-second token bounds
    /// all the steps, and any failure ends the watch quietly.
    /// </summary>
    async Task _LeaseWatchAsync()
    {
      var cts = new CancellationTokenSource(TimeSpan.FromSeconds(90));
      try
      {
        // Clean-up Leases.
        await _DeleteAllExpiredLeaseTokensAsync(cts.Token).ConfigureAwait(false);
        // No exemptions and voidActiveProducts false, so only PendingInactive leases are voided
        // here.
        await _VoidPendingInactiveLeasesAsync(cts.Token, new Guid[] { }, false).ConfigureAwait(false);
        await _UpdateAllLeaseTokensAsync(cts.Token).ConfigureAwait(false);

        var forceReconnection = false;

        if (_websocket != null)
        {
          if (_websocket.ReadyState == WebSocketSharp.WebSocketState.Open)
          {
            // A failed ping on an open socket forces a reconnect in the resync below.
            forceReconnection = !await Task.Run(() =>
            {
              return _websocket.Ping();
            });
          }
        }

        // Websocket ReSync.
        await _WebSocketSync(forceReconnection, _data.GetData()).ConfigureAwait(false);
      }
      catch (Exception)
      {
      }
      finally
      {
        // Disposed only after every step has finished or failed.
        cts.Dispose();
      }
    }
    /// <summary>
    /// Removes tokens that are invalid or belong to another Version, then writes the data back even
    /// when nothing was removed.
    /// </summary>
    async Task _DeleteAllExpiredLeaseTokensAsync(CancellationToken cancelToken)
    {
      await _eventHandle.WaitAsync(cancelToken);
      try
      {
        var newData = _data.GetData() ?? new CloudZooData();
        // Iterates over a copy because removing from the dictionary being enumerated would throw.
        foreach (var kvp in new Dictionary<Guid, LeaseToken>(newData.LeaseTokens))
        {
          if (!kvp.Value.IsValid || kvp.Value.Version != Version)
            newData.LeaseTokens.Remove(kvp.Key);
        }
        _data.SetData(newData);
      }
      finally { _eventHandle.Set(); }
    }
    /// <summary>
    /// Renews active and pending-active leases of the current Version once a tenth of their
    /// lifetime has passed, retrying after failures on a similar schedule. Requests run
    /// concurrently, the lock is held until all results are stored, and each failure is recorded on
    /// the token instead of thrown.
    /// </summary>
    async Task _UpdateAllLeaseTokensAsync(CancellationToken cancelToken)
    {
      await _eventHandle.WaitAsync(cancelToken).ConfigureAwait(false);
      try
      {
        var tasks = new Dictionary<Guid, Task<LeaseToken>>();
        var data = _data.GetData() ?? new CloudZooData();
        foreach (var kvp in new Dictionary<Guid, LeaseToken>(data.LeaseTokens))
        {
          // Voided, inactive, pending-inactive and other-version tokens are never renewed.
          if (kvp.Value.IsValid && kvp.Value.State != LeaseToken.LeaseState.RemotelyVoided
              && kvp.Value.State != LeaseToken.LeaseState.Inactive
              && kvp.Value.State != LeaseToken.LeaseState.PendingInactive
              && kvp.Value.Version == Version)
          {
            // Both stay zero when the token has no recorded failure.
            double secondsSinceLastUpdateFailure = 0;
            double secondsFromLastUpdateFailureUntilExpiration = 0;
            if (kvp.Value.LastUpdateFailureTime.HasValue)
            {
              secondsSinceLastUpdateFailure = (DateTime.UtcNow - kvp.Value.LastUpdateFailureTime.Value).TotalSeconds;
              // Assumes Exp, and below Iat, have values for every valid token.
              secondsFromLastUpdateFailureUntilExpiration = (kvp.Value.Exp.Value - kvp.Value.LastUpdateFailureTime.Value).TotalSeconds;
            }

            var secondsSinceTokenIssued = (DateTime.UtcNow - kvp.Value.Iat.Value).TotalSeconds;
            var secondsFromTokenIssuedUntilExpiration = (kvp.Value.Exp.Value - kvp.Value.Iat.Value).TotalSeconds;

            // A token issued with a 10-hour lifetime is renewed once more than 1 hour has passed.
            // After a failure with 5 hours left until expiry, the retry waits more than 30
            // minutes. PendingActive tokens pass both checks at once and are retried on every
            // watch.
            if (kvp.Value.LastUpdateFailureTime.HasValue || secondsSinceTokenIssued > secondsFromTokenIssuedUntilExpiration / 10 || kvp.Value.State == LeaseToken.LeaseState.PendingActive)
            {
              if (!kvp.Value.LastUpdateFailureTime.HasValue || secondsSinceLastUpdateFailure > secondsFromLastUpdateFailureUntilExpiration / 10 || kvp.Value.State == LeaseToken.LeaseState.PendingActive)
              {
                // Without a usable OAuth2 token no request is made; a MissingAuthToken error with
                // a new failure id is recorded and the state is kept.
                if (data.Oauth2Token == null || data.Oauth2Token.IsExpired)
                {
                  var newLeaseToken = new LeaseToken(kvp.Value.RawToken, kvp.Value.Version, kvp.Value.State, Guid.NewGuid(), DateTime.UtcNow, new ExceptionInfo(new TelteRaCloudZooMissingAuthTokenException()));
                  data.LeaseTokens[kvp.Key] = newLeaseToken;
                }
                else
                  tasks[kvp.Key] = _GetLeaseTokenAsync(cancelToken, data.Oauth2Token, kvp.Value.ProductId, kvp.Value.GroupId);
              }
            }
          }
        }

        // Requests were all started above and are awaited one by one, so a slow request delays
        // storing the others but never cancels them.
        foreach (var kvp in tasks)
        {
          try
          {
            var leaseToken = await kvp.Value.ConfigureAwait(false);
            // Stored under the ProductId of the returned token.
            data.LeaseTokens[leaseToken.ProductId] = leaseToken;
          }
          catch (Exception ex)
          {
            var e = ex as TelteRaCloudZooServerException;

            var leaseState = data.LeaseTokens[kvp.Key].State;
            // Catchable server errors turn the lease into RemotelyVoided; any other failure keeps
            // its state. Either way the exception is recorded with a new failure id and time.
            if (e != null && e.Data.Contains("Error") && _catchableErrors.Contains(e.Data["Error"].ToString()))
            {
              leaseState = LeaseToken.LeaseState.RemotelyVoided;
            }

            var newLeaseToken = new LeaseToken(data.LeaseTokens[kvp.Key].RawToken, data.LeaseTokens[kvp.Key].Version, leaseState, Guid.NewGuid(), DateTime.UtcNow, new ExceptionInfo(ex));
            data.LeaseTokens[kvp.Key] = newLeaseToken;
          }
        }

        _data.SetData(data);
      }
      finally { _eventHandle.Set(); }
    }
    /// <summary>
    /// Sends a void request for each valid, current-version, non-exempt lease that is
    /// PendingInactive, or also Active when voidActiveProducts is set. A successful request makes
    /// the lease Inactive; a failed one leaves it PendingInactive so the next lease watch retries
    /// it. The failure metadata already on the token is kept.
    /// </summary>
    async Task _VoidPendingInactiveLeasesAsync(CancellationToken cancelToken, IEnumerable<Guid> exemptProducts, bool voidActiveProducts)
    {
      await _eventHandle.WaitAsync(cancelToken).ConfigureAwait(false);
      try
      {
        var data = _data.GetData() ?? new CloudZooData();
        var tasks = new Dictionary<Guid, Task> { };
        var cachedLeaseTokens = new Dictionary<Guid, LeaseToken>(data.LeaseTokens);
        foreach (var kvp in cachedLeaseTokens)
        {
          if (kvp.Value.IsValid)
          {
            if (
              (voidActiveProducts && kvp.Value.State == LeaseToken.LeaseState.Active)
              || kvp.Value.State == LeaseToken.LeaseState.PendingInactive)
            {
              if (kvp.Value.Version == Version && !exemptProducts.Contains(kvp.Key))
              {
                tasks[kvp.Key] = _VoidLeaseAsync(cancelToken, kvp.Value);
              }
            }
          }
        }

        foreach (var kvp in tasks)
        {
          LeaseToken.LeaseState state;
          try
          {
            await kvp.Value.ConfigureAwait(false);
            state = LeaseToken.LeaseState.Inactive;
          }
          catch
          {
            state = LeaseToken.LeaseState.PendingInactive;
          }
          var token = data.LeaseTokens[kvp.Key];
          data.LeaseTokens[kvp.Key] = new LeaseToken(token.RawToken, token.Version, state, token.LastUpdateFailureId, token.LastUpdateFailureTime, token.LastUpdateExceptionInfo);
        }
        _data.SetData(data);
      }
      finally { _eventHandle.Set(); }
    }
    #endregion

    #region Background Task
    /// <summary>
    /// Run on each timer tick: file sync every time, and the lease watch when more than two minutes
    /// have passed since the last one finished.
    /// </summary>
    async Task _BackgroundUpdates()
    {
      try
      {
        /* FILE SYNC */
        await _FileSyncAsync().ConfigureAwait(false);
        /* LEASE WATCH */
        if (_lastLeaseWatchExecutionDate < DateTime.UtcNow - TimeSpan.FromMinutes(2))
        {
          await _LeaseWatchAsync().ConfigureAwait(false);
          // Recorded after the watch completes, so a long watch pushes the next one back.
          _lastLeaseWatchExecutionDate = DateTime.UtcNow;
        }
      }
      catch (Exception)
      {
      }
    }
    #endregion

    #region Public Variables

    /// <summary>
    /// Read straight from the database on each access, not from the background cache.
    /// </summary>
    public TelteRa.RhinoAccounts.OAuth2Token OAuth2Token
    {
      get
      {
        var data = _data.GetData() ?? new CloudZooData();
        return data.Oauth2Token;
      }
    }
    public TelteRa.RhinoAccounts.OpenIDConnectToken OpenIDConnectToken
    {
      get
      {
        var data = _data.GetData() ?? new CloudZooData();
        return data.OpenIdToken;
      }
    }
    /// <summary>
    /// Returns a new dictionary holding only valid tokens of the current Version; changing it does
    /// not change the stored data.
    /// </summary>
    public IDictionary<Guid, LeaseToken> LeaseTokens
    {
      get
      {
        var data = _data.GetData() ?? new CloudZooData();
        var validTokens = new Dictionary<Guid, LeaseToken>();
        foreach (var token in data.LeaseTokens)
        {
          if (token.Value.IsValid && token.Value.Version == Version)
            validTokens[token.Key] = token.Value;
        }
        return validTokens;
      }
    }

    public Boolean UseLocalhost { get; private set; }

    public Boolean UseNewCloudZooUrl { get; private set; }

    /// <summary>
    /// Fixed at construction; tokens of other versions are filtered out, skipped and purged
    /// throughout the class.
    /// </summary>
    public CloudZooVersion Version { get; private set; }

    #endregion

    #region Public Methods

    /// <summary>
    /// Refreshes the stored OpenID token. Throws TelteRaCloudZooMissingAuthTokenException when no
    /// usable OAuth2 or OpenID token is stored.
    /// </summary>
    public async Task<TelteRa.RhinoAccounts.OpenIDConnectToken> UpdateOpenIDConnectTokenAsync(CancellationToken cancelToken, IProgress<ProgressInfo> progress)
    {
      await _eventHandle.WaitAsync(cancelToken).ConfigureAwait(false);
      try
      {
        progress?.Report(new ProgressInfo(ProgressState.UpdatingOpenIDToken));
        var data = _data.GetData() ?? new CloudZooData();


        if (data.Oauth2Token == null || data.OpenIdToken == null || data.Oauth2Token.IsExpired)
        {
          throw new TelteRaCloudZooMissingAuthTokenException();
        }

        TelteRa.RhinoAccounts.OpenIDConnectToken updatedToken = null;
        // The protected helper passes a secret key to the callback, and the refreshed token is
        // captured in a local.
        await TelteRa.RhinoAccounts.InternalRhinoAccountsManager.ExecuteProtectedCodeAsync(async (secretKey) =>
        {
          updatedToken = await TelteRa.RhinoAccounts.InternalRhinoAccountsManager.UpdateOpenIDConnectTokenAsync(data.OpenIdToken, data.Oauth2Token, secretKey, cancelToken).ConfigureAwait(false);
        }).ConfigureAwait(false);

        data.OpenIdToken = updatedToken;
        _data.SetData(data);
        return updatedToken;
      }
      finally
      {
        _eventHandle.Set();
      }
    }

    /// <summary>
    /// Returns a stored lease or gets a new one. A valid current-version lease is returned
    /// unchanged when Active; otherwise it is renewed, and a non-catchable failure is saved as
    /// PendingActive for the background loop to retry. Without such a lease, or with forceUpdate,
    /// it logs in when needed, lets the caller pick a group, and requests a lease, logging in again
    /// and retrying once on invalid credentials.
    /// </summary>
    public async Task<Tuple<LeaseToken, TelteRa.RhinoAccounts.OAuth2Token, TelteRa.RhinoAccounts.OpenIDConnectToken>> GetLeaseAsync(CancellationToken cancelToken,
      IProgress<ProgressInfo> progress,
      Func<CancellationToken, Task<Boolean>> loginTask,
      Func<CancellationToken, Func<Task<TelteRa.RhinoAccounts.OpenIDConnectToken>>, Task<string>> groupIdSelectorTask,
      Guid productId, Boolean forceUpdate = false)
    {
      await _eventHandle.WaitAsync(cancelToken).ConfigureAwait(false);
      try
      {
        var data = _data.GetData() ?? new CloudZooData();
        // forceUpdate skips the stored lease and always takes the new-lease path.
        if (!forceUpdate && data.LeaseTokens.ContainsKey(productId) && data.LeaseTokens[productId].IsValid && data.LeaseTokens[productId].Version == Version)
        {
          var leaseToken = data.LeaseTokens[productId];
          if (leaseToken.State != LeaseToken.LeaseState.Active)
          {
            if (data.Oauth2Token == null || data.Oauth2Token.IsExpired)
            {
              // No usable OAuth2 token: the lease is kept as PendingActive with a MissingAuthToken
              // error rather than renewed.
              data.LeaseTokens[productId] = new LeaseToken(leaseToken.RawToken, leaseToken.Version, LeaseToken.LeaseState.PendingActive, Guid.NewGuid(), DateTime.UtcNow, new ExceptionInfo(new TelteRaCloudZooMissingAuthTokenException()));
            }
            else
            {
              try
              {
                var token = await _GetLeaseTokenAsync(cancelToken, data.Oauth2Token, leaseToken.ProductId, leaseToken.GroupId).ConfigureAwait(false);
                data.LeaseTokens[productId] = token;
              }
              catch (Exception ex)
              {
                var e = ex as TelteRaCloudZooServerException;
                if (e != null && e.Data.Contains("Error") && _catchableErrors.Contains(e.Data["Error"].ToString()))
                {
                  // Rethrown before SetData, so the stored lease stays as it was.
                  throw;
                }
                data.LeaseTokens[productId] = new LeaseToken(leaseToken.RawToken, leaseToken.Version, LeaseToken.LeaseState.PendingActive, Guid.NewGuid(), DateTime.UtcNow, new ExceptionInfo(ex));
              }
            }
            _data.SetData(data);
          }
          return new Tuple<LeaseToken, TelteRa.RhinoAccounts.OAuth2Token, TelteRa.RhinoAccounts.OpenIDConnectToken>(data.LeaseTokens[productId], data.Oauth2Token, data.OpenIdToken);
        }
        else
        {
          if (data.Oauth2Token == null || data.Oauth2Token.IsExpired)
          {
            // Login is attempted only if loginTask agrees; a false result ends the call with
            // OperationCanceledException.
            if (await loginTask(cancelToken).ConfigureAwait(false))
            {
              IProgress<Rhino.Runtime.RhinoAccounts.RhinoAccoountsProgressInfo> rhinoAccountsProgressInfo = new Progress<Rhino.Runtime.RhinoAccounts.RhinoAccoountsProgressInfo>((x) =>
              {
                if (x.State == Rhino.Runtime.RhinoAccounts.ProgressState.AwaitingUser)
                  progress?.Report(new ProgressInfo(ProgressState.AwaitingLogin, x.Metadata));
              });
              Tuple<TelteRa.RhinoAccounts.OpenIDConnectToken, TelteRa.RhinoAccounts.OAuth2Token> newAuthTokens = null;
              await TelteRa.RhinoAccounts.InternalRhinoAccountsManager.ExecuteProtectedCodeAsync(async (secretKey) =>
              {
                // Tokens that can be obtained without prompting are tried first; the interactive
                // request runs only when that gives null, passing "login" when no OAuth2 token is
                // stored and null otherwise.
                newAuthTokens = TelteRa.RhinoAccounts.InternalRhinoAccountsManager.TryGetAuthTokens("YOUR_CLIENT_ID", new string[] { "openid", "profile", "email", "groups", "licenses", "noexpire" }, secretKey);
                if (newAuthTokens == null)
                {
                  newAuthTokens = await TelteRa.RhinoAccounts.InternalRhinoAccountsManager.GetAuthTokensAsync("YOUR_CLIENT_ID", "YOUR_CLIENT_SECRET", new string[] { "openid", "profile", "email", "groups", "licenses", "noexpire" }, data.Oauth2Token == null ? "login" : null, null, false, rhinoAccountsProgressInfo, secretKey, cancelToken).ConfigureAwait(false);
                }
              }).ConfigureAwait(false);

              // A different account subject from the stored OpenID token throws before anything is
              // saved, naming both accounts by name and first email.
              if (data.OpenIdToken != null && newAuthTokens.Item1 != null && data.OpenIdToken.Sub != newAuthTokens.Item1.Sub)
                throw new Rhino.Runtime.RhinoAccounts.RhinoAccountsAuthTokenMismatchException(data.OpenIdToken.Name + " - " + data.OpenIdToken.Emails.FirstOrDefault(), newAuthTokens.Item1.Name + " - " + newAuthTokens.Item1.Emails.FirstOrDefault());

              data.Oauth2Token = newAuthTokens.Item2;
              data.OpenIdToken = newAuthTokens.Item1;
              _data.SetData(data);
            }
            else
              throw new OperationCanceledException();
          }

          // Handed to groupIdSelectorTask so it can refresh the group list; it runs while the lock
          // is still held and saves the refreshed OpenID token at once.
          Func<Task<TelteRa.RhinoAccounts.OpenIDConnectToken>> updateOpenIDConenctToken = async () =>
          {
            progress?.Report(new ProgressInfo(ProgressState.UpdatingOpenIDToken));
            TelteRa.RhinoAccounts.OpenIDConnectToken updatedToken = null;
            await TelteRa.RhinoAccounts.InternalRhinoAccountsManager.ExecuteProtectedCodeAsync(async (secretKey) =>
            {
              updatedToken = await TelteRa.RhinoAccounts.InternalRhinoAccountsManager.UpdateOpenIDConnectTokenAsync(data.OpenIdToken, data.Oauth2Token, secretKey, cancelToken).ConfigureAwait(false);
            }).ConfigureAwait(false);
            data.OpenIdToken = updatedToken;
            _data.SetData(data);
            return updatedToken;
          };
          String groupId = await groupIdSelectorTask(cancelToken, updateOpenIDConenctToken).ConfigureAwait(false);

          LeaseToken leaseToken;
          try
          {
            progress?.Report(new ProgressInfo(ProgressState.GettingLease));
            // A group id missing from the token's groups becomes null, so the lease is requested
            // without a group.
            groupId = groupId != null && data.OpenIdToken.AllGroups.Keys.Contains(groupId) ? groupId : null;
            leaseToken = await _GetLeaseTokenAsync(cancelToken, data.Oauth2Token, productId, groupId).ConfigureAwait(false);
          }
          catch (TelteRaCloudZooServerException ex) when (ex.Data.Contains("Error") && ex.Data["Error"].ToString() == nameof(TelteRaCloudZooServerException.Errors.ErrorInvalidCredentials))
          {
            // On invalid credentials the login is always interactive, then the lease request is
            // repeated once; a second failure propagates.
            if (await loginTask(cancelToken).ConfigureAwait(false))
            {
              IProgress<Rhino.Runtime.RhinoAccounts.RhinoAccoountsProgressInfo> rhinoAccountsProgressInfo = new Progress<Rhino.Runtime.RhinoAccounts.RhinoAccoountsProgressInfo>((x) =>
              {
                if (x.State == Rhino.Runtime.RhinoAccounts.ProgressState.AwaitingUser)
                  progress?.Report(new ProgressInfo(ProgressState.AwaitingLogin, x.Metadata));
              });
              Tuple<TelteRa.RhinoAccounts.OpenIDConnectToken, TelteRa.RhinoAccounts.OAuth2Token> newAuthTokens = null;
              await TelteRa.RhinoAccounts.InternalRhinoAccountsManager.ExecuteProtectedCodeAsync(async (secretKey) =>
              {
                newAuthTokens = await TelteRa.RhinoAccounts.InternalRhinoAccountsManager.GetAuthTokensAsync("YOUR_CLIENT_ID", "YOUR_CLIENT_SECRET", new string[] { "openid", "profile", "email", "groups", "licenses", "noexpire" }, data.Oauth2Token == null ? "login" : null, null, false, rhinoAccountsProgressInfo, secretKey, cancelToken).ConfigureAwait(false);
              }).ConfigureAwait(false);

              if (data.OpenIdToken != null && newAuthTokens.Item1 != null && data.OpenIdToken.Sub != newAuthTokens.Item1.Sub)
                throw new Rhino.Runtime.RhinoAccounts.RhinoAccountsAuthTokenMismatchException(data.OpenIdToken.Name + " - " + data.OpenIdToken.Emails.FirstOrDefault(), newAuthTokens.Item1.Name + " - " + newAuthTokens.Item1.Emails.FirstOrDefault());

              data.Oauth2Token = newAuthTokens.Item2;
              data.OpenIdToken = newAuthTokens.Item1;
              _data.SetData(data);
            }
            else
              throw new OperationCanceledException();

            progress?.Report(new ProgressInfo(ProgressState.GettingLease));
            leaseToken = await _GetLeaseTokenAsync(cancelToken, data.Oauth2Token, productId, groupId).ConfigureAwait(false);
          }

          // The lease is stored only after a successful request.
          data.LeaseTokens[productId] = leaseToken;
          _data.SetData(data);
          return new Tuple<LeaseToken, TelteRa.RhinoAccounts.OAuth2Token, TelteRa.RhinoAccounts.OpenIDConnectToken>(leaseToken, data.Oauth2Token, data.OpenIdToken);
        }
      }
      finally { _eventHandle.Set(); }
    }

    /// <summary>
    /// Login without a redirect function, without keeping the listener, and with no email hint.
    /// </summary>
    public async Task<Tuple<TelteRa.RhinoAccounts.OAuth2Token, TelteRa.RhinoAccounts.OpenIDConnectToken>> LoginAsync(CancellationToken cancelToken, IProgress<ProgressInfo> progress)
    {
      return await LoginAsync(cancelToken, progress, null, false, null).ConfigureAwait(false);
    }

    /// <summary>
    /// Always runs the interactive token request, passing the redirect function, listener flag and
    /// email hint through; refuses a different account as GetLeaseAsync does, then stores and
    /// returns both tokens, OAuth2 first.
    /// </summary>
    public async Task<Tuple<TelteRa.RhinoAccounts.OAuth2Token, TelteRa.RhinoAccounts.OpenIDConnectToken>> LoginAsync(CancellationToken cancelToken, IProgress<ProgressInfo> progress, Func<Uri, Tuple<TelteRa.RhinoAccounts.OpenIDConnectToken, TelteRa.RhinoAccounts.OAuth2Token>, CancellationToken, Task<Uri>> redirectUriFn, bool keepListening, string userEmail)
    {
      await _eventHandle.WaitAsync(cancelToken).ConfigureAwait(false);
      try
      {
        var data = _data.GetData() ?? new CloudZooData();

        IProgress<Rhino.Runtime.RhinoAccounts.RhinoAccoountsProgressInfo> rhinoAccountsProgressInfo = new Progress<Rhino.Runtime.RhinoAccounts.RhinoAccoountsProgressInfo>((x) =>
        {
          if (x.State == Rhino.Runtime.RhinoAccounts.ProgressState.AwaitingUser)
            progress?.Report(new ProgressInfo(ProgressState.AwaitingLogin, x.Metadata));
        });
        Tuple<TelteRa.RhinoAccounts.OpenIDConnectToken, TelteRa.RhinoAccounts.OAuth2Token> newAuthTokens = null;

        await TelteRa.RhinoAccounts.InternalRhinoAccountsManager.ExecuteProtectedCodeAsync(async (secretKey) =>
        {
          newAuthTokens = await TelteRa.RhinoAccounts.InternalRhinoAccountsManager.GetAuthTokensAsync("YOUR_CLIENT_ID", "YOUR_CLIENT_SECRET", new string[] { "openid", "profile", "email", "groups", "licenses", "noexpire" }, data.Oauth2Token == null ? "login" : null, null, false, rhinoAccountsProgressInfo, redirectUriFn, keepListening, userEmail, secretKey, cancelToken).ConfigureAwait(false);
        }).ConfigureAwait(false);

        if (data.OpenIdToken != null && newAuthTokens.Item1 != null && data.OpenIdToken.Sub != newAuthTokens.Item1.Sub)
          throw new Rhino.Runtime.RhinoAccounts.RhinoAccountsAuthTokenMismatchException(data.OpenIdToken.Name + " - " + data.OpenIdToken.Emails.FirstOrDefault(), newAuthTokens.Item1.Name + " - " + newAuthTokens.Item1.Emails.FirstOrDefault());

        data.Oauth2Token = newAuthTokens.Item2;
        data.OpenIdToken = newAuthTokens.Item1;
        _data.SetData(data);

        return Tuple.Create(newAuthTokens.Item2, newAuthTokens.Item1);
      }
      finally { _eventHandle.Set(); }
    }

    /// <summary>
    /// Revokes tokens, voids every stored lease on the server, then clears tokens and leases
    /// locally; a failure in the revoke or void steps propagates before local data is cleared.
    /// </summary>
    public async Task LogoutAsync(CancellationToken cancelToken, IProgress<ProgressInfo> progress)
    {
      await _eventHandle.WaitAsync(cancelToken).ConfigureAwait(false);
      try
      {
        progress?.Report(new ProgressInfo(ProgressState.LoggingOut));

        var data = _data.GetData() ?? new CloudZooData();
        await TelteRa.RhinoAccounts.InternalRhinoAccountsManager.ExecuteProtectedCodeAsync(async (secretKey) =>
        {
          await TelteRa.RhinoAccounts.InternalRhinoAccountsManager.RevokeAllAuthTokensAsync(secretKey, cancelToken).ConfigureAwait(false);
        }).ConfigureAwait(false);

        if (data.LeaseTokens != null)
          await _VoidLeasesAsync(cancelToken, data.LeaseTokens.Values).ConfigureAwait(false);

        data.Oauth2Token = null;
        data.OpenIdToken = null;
        data.LeaseTokens.Clear();
        _data.SetData(data);
      }
      finally { _eventHandle.Set(); }
    }

    /// <summary>
    /// Unknown products are a no-op; if the server void fails the lease stays stored because
    /// removal comes after it.
    /// </summary>
    public async Task VoidLeaseAsync(CancellationToken cancelToken, IProgress<ProgressInfo> progress, Guid productId)
    {
      await _eventHandle.WaitAsync(cancelToken).ConfigureAwait(false);
      try
      {
        progress?.Report(new ProgressInfo(ProgressState.VoidingLease));
        var data = _data.GetData() ?? new CloudZooData();
        if (data.LeaseTokens.ContainsKey(productId))
        {
          await _VoidLeaseAsync(cancelToken, data.LeaseTokens[productId]).ConfigureAwait(false);
          data.LeaseTokens.Remove(productId);
          _data.SetData(data);
        }
      }
      finally { _eventHandle.Set(); }
    }

    /// <summary>
    /// Voids every stored lease concurrently; if one fails, the exception propagates and the local
    /// leases are not cleared.
    /// </summary>
    public async Task VoidAllLeasesAsync(CancellationToken cancelToken, IProgress<ProgressInfo> progress)
    {
      await _eventHandle.WaitAsync(cancelToken).ConfigureAwait(false);
      try
      {
        progress?.Report(new ProgressInfo(ProgressState.VoidingLeases));
        var data = _data.GetData() ?? new CloudZooData();
        await _VoidLeasesAsync(cancelToken, data.LeaseTokens.Values).ConfigureAwait(false);
        data.LeaseTokens.Clear();
        _data.SetData(data);
      }
      finally { _eventHandle.Set(); }
    }
    #endregion

    #region Public Events

    /// <summary>
    /// Raised by _FileSyncAsync when either stored token differs from the cached one.
    /// </summary>
    public event EventHandler<OnAuthTokensChangedArgs> OnAuthTokensChanged;

    public event EventHandler<OnLeaseChangedArgs> OnLeaseChanged;

    public event EventHandler<OnLeaseUpdateFailedArgs> OnLeaseUpdateFailed;

    public event EventHandler<OnLeaseRemotelyVoidedArgs> OnLeaseRemotelyVoided;

    public event EventHandler<OnLeaseVoidedArgs> OnLeaseVoided;

    #endregion

    #region Constructor
    /// <summary>
    /// Creates the database directory if needed, opens an encrypted or plain JSON database with a 2
    /// MiB size argument, and derives the pipe names from the path hash. Given tokens replace the
    /// stored data when their OAuth2 token differs. The background loop then starts without being
    /// awaited, so the constructor returns while it runs.
    /// </summary>
    public CloudZooManager(String filepath, CloudZooVersion version, Boolean useLocalhost, Boolean useNewCloudZooUrl, IEnumerable<Guid> alwaysActiveProductIds, Tuple<TelteRa.RhinoAccounts.OAuth2Token, TelteRa.RhinoAccounts.OpenIDConnectToken> authTokens = null, Boolean encryptedDatabase = true)
    {
      var directory = System.IO.Path.GetDirectoryName(filepath);
      if (!System.IO.Directory.Exists(directory))
      {
        System.IO.Directory.CreateDirectory(directory);
      }

      if (encryptedDatabase)
        _data = new TelteRa.IPC.IPCEncryptedDatabase<CloudZooData>(filepath, 2 * 1024 * 1024, Secrets.IPCDatabasePublicKey);
      else
        _data = new TelteRa.IPC.IPCJSONDatabase<CloudZooData>(filepath, 2 * 1024 * 1024);
      _pathHash = Utilities.GenerateGuidFromData(Encoding.UTF8.GetBytes(filepath));

      Version = version;

      UseLocalhost = useLocalhost;
      UseNewCloudZooUrl = useNewCloudZooUrl;

      // First eight characters of the path hash, so every process using the same file shares this
      // lock.
      var eventPipeName = "com.teltera.zoo." + _pathHash.ToString().Substring(0, 8);
      _eventHandle = new TelteRa.IPC.NamedPipeEventHandle(eventPipeName, TimeSpan.FromMilliseconds(100));

      if (authTokens != null)
      {
        _eventHandle.Wait();
        try
        {
          var cachedData = _data.GetData() ?? new CloudZooData();
          // Item1 is the OAuth2 token here; when it differs from the stored one the whole data is
          // replaced, which drops any stored leases.
          if (!(authTokens.Item1).Equals(cachedData.Oauth2Token))
          {
            var newData = new CloudZooData() { Oauth2Token = authTokens.Item1, OpenIdToken = authTokens.Item2 };
            _data.SetData(newData);
          }
        }
        finally { _eventHandle.Set(); }
      }

      // The first pass voids Active and PendingInactive leases on the server except
      // alwaysActiveProductIds, then the two-second timer loop runs until Dispose cancels it.
      // Failures in the first pass are swallowed so the loop always starts.
      async Task _BackgroundTask()
      {
        try
        {
          // Only one server instance is allowed, so if another process already holds this pipe the
          // constructor throws and the catch skips the startup voiding for this process.
          _pipeServer = new System.IO.Pipes.NamedPipeServerStream(eventPipeName + "z", System.IO.Pipes.PipeDirection.InOut, 1);
          using (var cts = new CancellationTokenSource(TimeSpan.FromSeconds(90)))
            await _VoidPendingInactiveLeasesAsync(cts.Token, alwaysActiveProductIds, true).ConfigureAwait(false);
        }
        catch (Exception)
        {
        }
        await Utilities.TimerAsync(_timerTaskCancellationTokenSource.Token, TimeSpan.FromSeconds(2), _BackgroundUpdates).ConfigureAwait(false);
      }

      _backgroundUpdatesTask = _BackgroundTask();
    }
    #endregion

    #region Private Methods

    /// <summary>
    /// Answers assembly lookups for the name CloudZooClient with this assembly; returning null for
    /// other names leaves them to other resolvers.
    /// </summary>
    static CloudZooManager()
    {
      AppDomain.CurrentDomain.AssemblyResolve += (sender, args) =>
      {
        AssemblyName assemblyName = new AssemblyName(args.Name);
        if (assemblyName.Name == "CloudZooClient")
        {
          return Assembly.GetExecutingAssembly();
        }
        return null;
      };
    }

    /// <summary>
    /// Requests a new lease for the product and optional group. A non-success response becomes
    /// TelteRaCloudZooServerException, and a transport failure becomes
    /// TelteRaCloudZooServerNotReachableException.
    /// </summary>
    private async Task<LeaseToken> _GetLeaseTokenAsync(CancellationToken cancelToken, TelteRa.RhinoAccounts.OAuth2Token oauth2Token, Guid productId, string groupId = null)
    {
      // Sent as the JSON body; a null groupId requests the lease without a group.
      var dic = new Dictionary<String, Object>
      {
        ["Device"] = Utilities.GetCurrentDevice(),
        ["GroupId"] = groupId,
        ["ProductId"] = productId,
        ["PathHash"] = _pathHash.ToString(),
      };
      using (var httpClient = Network.Proxy.CreateHttpClient())
      {
        var request = new System.Net.Http.HttpRequestMessage(System.Net.Http.HttpMethod.Post, Secrets.GetCloudZooLeaseEndpoint(UseLocalhost, UseNewCloudZooUrl, Version));
        // The OAuth2 raw token is the bearer credential for the lease request.
        request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", oauth2Token.RawToken);
        request.Headers.AcceptLanguage.Add(Utilities.AcceptLanguageHeader());
        request.Content = new System.Net.Http.StringContent(JsonConvert.SerializeObject(dic), Encoding.UTF8, "application/json");
        try
        {
          var response = await httpClient.SendAsync(request, cancelToken).ConfigureAwait(false);

          if (!response.IsSuccessStatusCode)
          {
            // Non-success responses are parsed from their body into a server exception carrying
            // the error code.
            throw TelteRaCloudZooServerException.FromRawResponse(await response.Content.ReadAsStringAsync().ConfigureAwait(false));
          }

          // The raw response body is the lease token, stored as Active for the current Version.
          return new LeaseToken(await response.Content.ReadAsStringAsync().ConfigureAwait(false), Version, LeaseToken.LeaseState.Active);
        }
        catch (System.Net.Http.HttpRequestException ex)
        {
          // Only transport failures are wrapped; cancellation and server exceptions pass through
          // unchanged.
          throw new TelteRaCloudZooServerNotReachableException(ex);
        }
      }
    }
    /// <summary>
    /// Sends a DELETE with the raw lease token in the query and no authorization header; errors
    /// surface as in _GetLeaseTokenAsync.
    /// </summary>
    private async Task _VoidLeaseAsync(CancellationToken cancelToken, LeaseToken leaseToken)
    {
      using (var httpClient = Network.Proxy.CreateHttpClient())
      {
        var request = new System.Net.Http.HttpRequestMessage(System.Net.Http.HttpMethod.Delete, Secrets.GetCloudZooLeaseEndpoint(UseLocalhost, UseNewCloudZooUrl, Version) + "?lease=" + leaseToken.RawToken);
        request.Headers.AcceptLanguage.Add(Utilities.AcceptLanguageHeader());
        try
        {
          var response = await httpClient.SendAsync(request, cancelToken).ConfigureAwait(false);

          if (!response.IsSuccessStatusCode)
          {
            throw TelteRaCloudZooServerException.FromRawResponse(await response.Content.ReadAsStringAsync().ConfigureAwait(false));
          }
        }
        catch (System.Net.Http.HttpRequestException ex)
        {
          throw new TelteRaCloudZooServerNotReachableException(ex);
        }
      }
    }

    /// <summary>
    /// Starts every void request before awaiting any; they are awaited in order, so the first
    /// failing one in list order throws and later ones are not awaited.
    /// </summary>
    private async Task _VoidLeasesAsync(CancellationToken cancelToken, ICollection<LeaseToken> leaseTokens)
    {
      List<Task> tasks = new List<Task>();
      foreach (var leaseToken in leaseTokens)
      {
        tasks.Add(_VoidLeaseAsync(cancelToken, leaseToken));
      }
      foreach (var task in tasks)
      {
        await task.ConfigureAwait(false);
      }
    }
    #endregion

    #region IDisposable Support
    private bool disposedValue = false; // To detect redundant calls

    /// <summary>
    /// Cancelling the timer source first stops the loop before the database, lock and pipe it uses
    /// are disposed.
    /// </summary>
    protected virtual void Dispose(bool disposing)
    {
      if (!disposedValue)
      {
        if (disposing)
        {
          _timerTaskCancellationTokenSource.Cancel();
          _timerTaskCancellationTokenSource.Dispose();
          _data.Dispose();
          _eventHandle.Dispose();
          _pipeServer?.Dispose();
        }

        disposedValue = true;
      }
    }

    // This code added to correctly implement the disposable pattern.
    public void Dispose()
    {
      // Do not change this code. Put cleanup code in Dispose(bool disposing) above.
      Dispose(true);
    }
    #endregion
  }
}
