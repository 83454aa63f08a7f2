/*
 * Runs a two-player Photon session against a directly addressed master server in place of the
 * game's stock cloud connection. On the host it also starts a bundled server process, then creates
 * a hidden room that the client joins by name. Begin saves the stock Photon settings and starts
 * the Connect coroutine; StopSession puts those settings back, and connection failures reach it
 * through Fail. Harmony patches send the stock Online, host and invite actions into a Steam lobby
 * session. While a match lobby is in use, the master client owns the LobbyReadiness state and the
 * guest sends ready and return requests over event 171. Update, LateUpdate and OnGUI drive the
 * Steam session, resend pending lobby messages, draw the score HUD and show the F8 panel.
 * Command-line smoke flags exercise these paths and quit with exit code 0 or 2.
 */
using BepInEx;
using BepInEx.Configuration;
using ExitGames.Client.Photon;
using HarmonyLib;
using Photon.Pun;
using Photon.Realtime;
using RoundsBugfixes.Plugin;
using RoundsP2P.Core;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Reflection.Emit;
using System.Text;
using System.Text.RegularExpressions;
using UnityEngine;
using UnityEngine.Events;
using UnityEngine.SceneManagement;
using UnityEngine.UI;
using ClientState = Photon.Realtime.ClientState;

namespace RoundsP2P.Plugin
{
    /// <summary>
    /// The hard dependency is needed because ApplyLobbyState calls that plugin's
    /// EnterRematchLobbyCycle whenever the lobby cycle changes or a match starts.
    /// </summary>
    [BepInPlugin(Id, "P2P", "1.0.0")]
    [BepInDependency("local.rounds.bugfixes", BepInDependency.DependencyFlags.HardDependency)]
    public sealed class Plugin : BaseUnityPlugin
    {
        public const string Id = "local.rounds.p2p.prototype";
        /// <summary>
        /// Fixed application id placed in AppSettings for every direct connection. StopSession
        /// writes the client's previous id back afterwards.
        /// </summary>
        public const string PrototypeAppId = "5d9f49ea-424d-42a1-956a-dc65752e51ae";
        /// <summary>
        /// Sent as AppVersion in the AppSettings that Connect builds, so both peers connect with
        /// the same version string.
        /// </summary>
        public const string ProtocolVersion = "rounds-p2p-1.0-lobby-6";
        /// <summary>
        /// Event code shared by every lobby message in both directions. The payload is always an
        /// int array whose first element is a LobbyMessage value.
        /// </summary>
        const byte MatchLobbyEvent = 171;
        /// <summary>
        /// Minimum gap between resends. The guest resends an unacknowledged ready vote at this
        /// interval, and the host retries a state broadcast that RaiseEvent refused. At 0.25 s that
        /// is at most four attempts per second.
        /// </summary>
        const double LobbyRetrySeconds = 0.25;
        /// <summary>
        /// Config values; Options lets matching --rounds-p2p-*= command-line arguments override
        /// them.
        /// </summary>
        ConfigEntry<PrototypeRole> _role;
        ConfigEntry<string> _host, _advertised, _room;
        ConfigEntry<int> _masterPort, _gamePort;
        ConfigEntry<double> _timeout;
        ConfigEntry<bool> _autoConnect;
        /// <summary>
        /// Set only for the Host role, so a null value means this PC is a client or no session is
        /// running.
        /// </summary>
        LuxonServerProcess _server;
        /// <summary>
        /// Photon settings captured by Begin before it changes anything. StopSession assigns these
        /// same references back.
        /// </summary>
        PhotonPortDefinition _savedPorts;
        AuthenticationValues _savedAuth;
        /// <summary>
        /// Text shown on the F8 panel. Connect, Update and Fail overwrite it as the session moves
        /// on.
        /// </summary>
        string _status = "F8: optional direct-IPv4 diagnostics; use Online for Steam lobbies.";
        string _savedAppId, _savedVersion;
        /// <summary>
        /// Monotonic clock started when the plugin is created. All deadlines and trace timestamps
        /// are measured in seconds from it.
        /// </summary>
        readonly Stopwatch _clock = Stopwatch.StartNew();
        /// <summary>
        /// Serialises trace writes against OnDestroy, which disposes the writer and sets it to
        /// null.
        /// </summary>
        readonly object _traceLock = new object();
        readonly MatchHud _matchHud = new MatchHud();
        /// <summary>
        /// _active is true from Begin until StopSession. _connecting stays true until the room is
        /// joined. _seenRoom lets Update end the session once the room is left. _disconnectPending
        /// asks PumpStoppedPhoton to finish a disconnect that was still in progress.
        /// </summary>
        bool _active, _connecting, _panel, _seenRoom, _disconnectPending;
        /// <summary>
        /// Set by OnOperationResponse when a create or join fails. The room-wait loop in Connect
        /// polls it.
        /// </summary>
        string _operationError;
        Coroutine _connectionRoutine;
        ClientState _lastState;
        StreamWriter _trace;
        Harmony _smokeHarmony;
        Harmony _wireHarmony;
        /// <summary>
        /// Created only for lobby sessions or the HUD smoke test. While it is null, scoring, the
        /// HUD and the score fields of broadcasts all fall back to nothing or zero.
        /// </summary>
        LobbyMatchScore _matchScore;
        bool _hudSmoke;
        /// <summary>
        /// The state last applied on this PC. On the host, _pendingLobbyState holds a newer state
        /// that has not yet been broadcast successfully.
        /// </summary>
        LobbyReadiness _lobbyReadiness;
        LobbyReadiness? _pendingLobbyState;
        /// <summary>
        /// Incremented on each local ready toggle. The guest treats its vote as delivered once the
        /// host's state echoes a GuestRevision at least this high.
        /// </summary>
        int _lobbyReadyRevision;
        double _nextLobbyVoteSend, _nextLobbyStateSend;
        /// <summary>
        /// This player's current ready choice, flipped on each ReadyInLobby call and cleared by
        /// ResetLobbyVote.
        /// </summary>
        internal bool LobbyReadySelected { get; private set; }
        /// <summary>
        /// Coroutine that reloads the menu after a cycle change. While it runs, CanReadyInLobby is
        /// false.
        /// </summary>
        Coroutine _lobbyReload;
        /// <summary>
        /// Runs the lobby protocol without Steam. It requires the general smoke flag as well.
        /// </summary>
        bool _lobbySmoke;
        SteamLobbySession _steam;
        NativeSteamMenu _steamMenu;
        /// <summary>
        /// The NetworkConnectionHandler that was current when ShowMatchLoading took over the
        /// loading screen. StopSessionAndRestoreMenu restarts it only if it is still the current
        /// instance.
        /// </summary>
        NetworkConnectionHandler _matchUiOwner;
        /// <summary>
        /// _steamPlayerJoined makes sure CreatePlayer is called only once per lobby cycle.
        /// ApplyLobbyState resets it on a cycle change, and StopSession resets it too.
        /// </summary>
        bool _usingSteam, _steamPlayerJoined;
        int _savedMtu;
        /// <summary>
        /// Message shown by SteamStatus when no Steam session exists, or after the last Steam error
        /// reported through ShowSteamFailure.
        /// </summary>
        string _steamUnavailable;

        /// <summary>
        /// The Harmony patch methods are static and reach the live plugin through this property. It
        /// is null before Awake and after OnDestroy.
        /// </summary>
        internal static Plugin Instance { get; private set; }
        internal bool SmokeEnabled { get; private set; }
        internal bool Active { get { return _active; } }

        void Awake()
        {
            // Set before any patch is installed, because a patched method may run as soon as its
            // patch is in place.
            Instance = this;
            // Keeps frames running while the window is unfocused, so coroutines, deadlines and the
            // lobby pumps keep advancing.
            Application.runInBackground = true;
            _role = Config.Bind("Connection", "Role", PrototypeRole.Disabled,
                "Disabled, Host or Client. The default leaves stock networking alone.");
            _host = Config.Bind("Connection", "HostAddress", "127.0.0.1",
                "IPv4 of the PC running the server; host normally uses loopback.");
            _advertised = Config.Bind("Connection", "AdvertisedAddress", "127.0.0.1",
                "Host IPv4 reachable by the friend. This is NOT a bind-address/firewall restriction.");
            _room = Config.Bind("Connection", "RoomName", "rounds-prototype",
                "Same room on both PCs; ASCII letters/digits/-/_ only.");
            _masterPort = Config.Bind("Connection", "MasterPort", 5055,
                "UDP master port.");
            _gamePort = Config.Bind("Connection", "GamePort", 5056,
                "UDP game port.");
            _timeout = Config.Bind("Connection", "TimeoutSeconds", 30d,
                "Connection/room operation timeout, 1..120 seconds.");
            _autoConnect = Config.Bind("Connection", "AutoConnect", false,
                "Connect automatically after the stock main menu is ready.");
            // Flags must equal a whole argument; values use a prefix and are read by
            // CommandLineValue.
            SmokeEnabled = Array.IndexOf(Environment.GetCommandLineArgs(),
                "--rounds-p2p-smoke") >= 0;
            _lobbySmoke = SmokeEnabled && Array.IndexOf(Environment.GetCommandLineArgs(),
                "--rounds-p2p-lobby-smoke") >= 0;
            // The file is truncated on each launch, and AutoFlush writes every line out
            // immediately, so the log is complete even when a smoke test quits the application.
            string tracePath = CommandLineValue("--rounds-p2p-trace=") ??
                Path.Combine(Paths.BepInExRootPath, "RoundsP2P.trace.log");
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(tracePath)));
            _trace = new StreamWriter(tracePath, false) { AutoFlush = true };
            _wireHarmony = new Harmony("local.rounds.p2p.prototype.wire");
            InstallMatchHudHooks(_wireHarmony);
            // The postfix changes the operation parameters only while a session is active, so
            // stock room creation is left as it is.
            _wireHarmony.Patch(AccessTools.Method(typeof(LoadBalancingPeer), "RoomOptionsToOpParameters"),
                postfix: new HarmonyMethod(typeof(Plugin), nameof(NormalizeRoomOptions)));
            // These prefixes return false while active, which skips the stock disconnect and
            // join-failure handlers so that Connect and Update handle those events instead.
            foreach (string method in new[] { "OnDisconnected", "OnJoinRoomFailed" })
                _wireHarmony.Patch(AccessTools.Method(typeof(NetworkConnectionHandler), method),
                    prefix: new HarmonyMethod(typeof(Plugin), nameof(UseStockFailureHandling)));
            InstallSteamHooks(_wireHarmony);
            InstallMatchLobbyHooks(_wireHarmony);
            // Smoke patches are installed under a separate Harmony id, so OnDestroy can remove
            // them apart from the wire patches.
            if (SmokeEnabled)
            {
                _smokeHarmony = new Harmony("local.rounds.p2p.prototype.smoke");
                SmokeDriver.Install(_smokeHarmony);
                gameObject.AddComponent<SmokeDriver>();
            }
            WriteTrace("plugin_loaded", "unity=" + Application.unityVersion +
                ";smoke=" + SmokeEnabled);
            Logger.LogInfo("Standalone prototype loaded; no RWF/UnboundLib/DuctTape dependency. F8 opens connection controls.");
        }

        /// <summary>
        /// Waits one frame at a time until the stock handler, main menu and loading screen
        /// singletons exist, because Begin and the Steam setup use them.
        /// </summary>
        IEnumerator Start()
        {
            while (NetworkConnectionHandler.instance == null || MainMenuHandler.instance == null ||
                LoadingScreen.instance == null) yield return null;
            InitializeSteamFeatures();
            // A role given on the command line starts a session even when AutoConnect is off.
            // Otherwise the configured role is used.
            string roleArgument = CommandLineValue("--rounds-p2p-role=");
            if (roleArgument != null || _autoConnect.Value)
            {
                PrototypeRole role;
                try
                {
                    // Parsing ignores case, so "host" matches Host. An unknown name throws, and
                    // the catch turns that into Fail and ends the coroutine.
                    role = roleArgument != null ? (PrototypeRole)Enum.Parse(typeof(PrototypeRole),
                        roleArgument, true) : _role.Value;
                }
                catch (Exception e)
                {
                    Fail(e.Message);
                    yield break;
                }
                // Cancel-retry smoke. It starts a host, cancels one frame later, and waits up to 5
                // s for Photon to stop. It then checks that the coroutine is cleared and that the
                // app id and auth references were restored. If any check fails it quits with code
                // 2; otherwise it carries on to the normal Begin below.
                if (SmokeEnabled && Array.IndexOf(Environment.GetCommandLineArgs(),
                    "--rounds-p2p-cancel-retry-smoke") >= 0)
                {
                    try { Begin(PrototypeRole.Host); }
                    catch (Exception e) { Fail(e.Message); yield break; }
                    yield return null;
                    StopSession();
                    double deadline = _clock.Elapsed.TotalSeconds + 5;
                    while (!PhotonStopped() && _clock.Elapsed.TotalSeconds < deadline) yield return null;
                    if (!PhotonStopped() || _connectionRoutine != null ||
                        PhotonNetwork.NetworkingClient.AppId != _savedAppId ||
                        PhotonNetwork.AuthValues != _savedAuth)
                    {
                        WriteTrace("smoke_failed", "cancel_retry_did_not_restore_settings;state=" +
                            PhotonNetwork.NetworkClientState +
                            ";peer=" + PhotonNetwork.NetworkingClient.LoadBalancingPeer.PeerState +
                            ";routine_stopped=" + (_connectionRoutine == null) +
                            ";app_restored=" + (PhotonNetwork.NetworkingClient.AppId == _savedAppId) +
                            ";auth_restored=" + (PhotonNetwork.AuthValues == _savedAuth));
                        Application.Quit(2);
                        yield break;
                    }
                    WriteTrace("smoke_cancel_retry_complete",
                        "pending_attempt_cancelled;settings_restored");
                }
                try { Begin(role); }
                catch (Exception e) { Fail(e.Message); }
            }
        }

        /// <summary>
        /// PeerCreated counts as stopped because it is the client's state before any connect.
        /// </summary>
        static bool PhotonStopped()
        {
            return PhotonNetwork.NetworkClientState == ClientState.Disconnected ||
                PhotonNetwork.NetworkClientState == ClientState.PeerCreated;
        }

        /// <summary>
        /// Returns the rest of the first argument that starts with the prefix. With
        /// "--rounds-p2p-room=abc" and the prefix "--rounds-p2p-room=", the result is "abc". It
        /// returns null when no argument matches, which lets callers fall back with ??.
        /// </summary>
        static string CommandLineValue(string prefix)
        {
            foreach (string argument in Environment.GetCommandLineArgs())
                if (argument.StartsWith(prefix, StringComparison.Ordinal))
                    return argument.Substring(prefix.Length);
            return null;
        }

        /// <summary>
        /// Harmony postfix. Its parameters bind by name to the patched method's arguments, so they
        /// must keep these names.
        /// </summary>
        static void NormalizeRoomOptions(Dictionary<byte, object> op, bool usePropertiesKey)
        {
            if (Instance != null && Instance.Active)
                PhotonWireCompatibility.NormalizeRoomOptions(op, usePropertiesKey);
        }

        /// <summary>
        /// Harmony prefix: returning false skips the stock method, which happens whenever a session
        /// is active.
        /// </summary>
        static bool UseStockFailureHandling()
        {
            return Instance == null || !Instance.Active;
        }

        /// <summary>
        /// A return code of 0 means success and is ignored. Only failures of CreateGame or JoinGame
        /// are recorded, for example a client joining before the host has created the room.
        /// </summary>
        void OnOperationResponse(OperationResponse response)
        {
            if (!_active || response.ReturnCode == 0) return;
            if (response.OperationCode == (byte)OperationCode.CreateGame ||
                response.OperationCode == (byte)OperationCode.JoinGame)
                _operationError = "Room operation failed (" + response.ReturnCode + "): " +
                    response.DebugMessage;
        }

        /// <summary>
        /// Each field uses a command-line override first and the config value second. Ports are
        /// parsed with the invariant culture, so an override that is not a number throws a
        /// FormatException, and the callers of Begin catch it.
        /// </summary>
        PrototypeOptions Options(PrototypeRole role)
        {
            string host = CommandLineValue("--rounds-p2p-host=") ?? _host.Value;
            string advertised = CommandLineValue("--rounds-p2p-advertised=") ?? _advertised.Value;
            string room = CommandLineValue("--rounds-p2p-room=") ?? _room.Value;
            int master = int.Parse(CommandLineValue("--rounds-p2p-master-port=") ??
                _masterPort.Value.ToString(CultureInfo.InvariantCulture), CultureInfo.InvariantCulture);
            int game = int.Parse(CommandLineValue("--rounds-p2p-game-port=") ??
                _gamePort.Value.ToString(CultureInfo.InvariantCulture), CultureInfo.InvariantCulture);
            return new PrototypeOptions(role, host, advertised, room, master, game, _timeout.Value);
        }

        /// <summary>
        /// steamOptions comes from the Steam paths. When it is null, options are read through
        /// Options.
        /// </summary>
        void Begin(PrototypeRole role, PrototypeOptions steamOptions = null)
        {
            // Disabled does nothing and leaves _active false.
            if (role == PrototypeRole.Disabled) return;
            // Refuses to start while any session, Photon connection, load or running game exists,
            // because the saved settings below must be the stock ones.
            if (_active || PhotonNetwork.IsConnected || (LoadingScreen.instance?.IsLoading ?? false) ||
                (GameManager.instance != null && GameManager.instance.isPlaying))
                throw new InvalidOperationException("Leave the current game/connection before starting the prototype.");
            if (NetworkConnectionHandler.instance == null || LoadingScreen.instance == null)
                throw new InvalidOperationException("Wait for the main menu to finish loading.");
            // This call sits outside the try below, so a parse error in Options reaches the caller
            // before any state has changed.
            PrototypeOptions options = steamOptions ?? Options(role);
            // Captured before any change, so that StopSession restores exactly what was in place
            // before.
            _savedPorts = PhotonNetwork.ServerPortOverrides;
            _savedAuth = PhotonNetwork.AuthValues;
            _savedAppId = PhotonNetwork.NetworkingClient.AppId;
            _savedVersion = PhotonNetwork.GameVersion;
            _savedMtu = PhotonNetwork.NetworkingClient.LoadBalancingPeer.MaximumTransferUnit;
            _usingSteam = steamOptions != null;
            // Set before anything that can fail, so Fail's call to StopSession unwinds this
            // partial setup.
            _active = true;
            // Must come after _usingSteam and _active are assigned, because UsesMatchLobby reads
            // both.
            _matchScore = UsesMatchLobby || _hudSmoke ? new LobbyMatchScore() : null;
            _seenRoom = false;
            _connecting = true;
            _operationError = null;
            // Both handlers are removed again in StopSession.
            PhotonNetwork.NetworkingClient.OpResponseReceived += OnOperationResponse;
            if (UsesMatchLobby)
                PhotonNetwork.NetworkingClient.EventReceived += OnMatchLobbyEvent;
            _panel = false;
            try
            {
                if (role == PrototypeRole.Host)
                {
                    // The server executable is expected in a luxon folder beside the plugin. Each
                    // launch gets a new path under the BepInEx cache for the listen file that is
                    // handed to it.
                    string pluginFolder = Path.GetDirectoryName(Info.Location);
                    string listenFile = Path.Combine(Paths.CachePath, "RoundsP2P",
                        Guid.NewGuid().ToString("N"));
                    _server = new LuxonServerProcess(Path.Combine(pluginFolder, "luxon",
                        "luxon_server.exe"), listenFile, options,
                        message => Logger.LogInfo("[Luxon] " + message));
                    WriteTrace("server_started", "pid=" + _server.ProcessId);
                }
                _connectionRoutine = StartCoroutine(Connect(options));
            }
            catch (Exception e) { Fail(e.Message); }
        }

        /// <summary>
        /// Runs in three phases: wait for the hosted server to listen, connect to master, then
        /// create or join the room. Each phase gets its own full timeout, so with 30 s the whole
        /// routine can take up to 90 s.
        /// </summary>
        IEnumerator Connect(PrototypeOptions options)
        {
            double deadline = _clock.Elapsed.TotalSeconds + options.TimeoutSeconds;
            // Skipped entirely on clients, because _server is null there.
            while (_active && _server != null && !_server.IsListening)
            {
                if (_server.HasExited)
                {
                    Fail("The hosted server exited before binding its UDP ports.");
                    yield break;
                }
                if (_clock.Elapsed.TotalSeconds >= deadline)
                {
                    Fail("Timed out waiting for the hosted server to listen.");
                    yield break;
                }
                yield return null;
            }
            // Each phase ends here if the session was stopped meanwhile, so nothing below touches
            // Photon after StopSession.
            if (!_active) yield break;
            if (_server != null)
                WriteTrace("server_listening", "master=" + options.MasterPort + ";game=" + options.GamePort);
            // Points both the master and game server ports at the chosen values. StopSession
            // restores the saved overrides.
            PhotonNetwork.ServerPortOverrides = new PhotonPortDefinition
            {
                MasterServerPort = (ushort)options.MasterPort,
                GameServerPort = (ushort)options.GamePort
            };
            // A new random user id for every session.
            PhotonNetwork.AuthValues = new AuthenticationValues(Guid.NewGuid().ToString("N"));
            // Steam sessions lower the peer's MTU to 1000. StopSession puts back the value saved
            // in _savedMtu.
            if (_usingSteam) PhotonNetwork.NetworkingClient.LoadBalancingPeer.MaximumTransferUnit = 1000;

            // Connects straight to the master address over UDP, with no name server and no
            // protocol fallback.
            var settings = new AppSettings
            {
                AppIdRealtime = PrototypeAppId,
                AppVersion = ProtocolVersion,
                UseNameServer = false,
                Server = options.HostAddress,
                Port = options.MasterPort,
                Protocol = ConnectionProtocol.Udp,
                EnableProtocolFallback = false,
                AuthMode = AuthModeOption.Auth,
                EnableLobbyStatistics = false
            };
            _status = "Connecting to " + options.HostAddress + ":" + options.MasterPort;
            // A false return means Photon did not start connecting at all, so no waiting is
            // needed.
            if (!PhotonNetwork.ConnectUsingSettings(settings, false))
            {
                Fail("Photon rejected direct-master connection.");
                yield break;
            }
            WriteTrace("connect_started", _status);
            deadline = _clock.Elapsed.TotalSeconds + options.TimeoutSeconds;
            // A drop to Disconnected during this wait is reported along with Photon's
            // DisconnectedCause.
            while (_active && PhotonNetwork.NetworkClientState != ClientState.ConnectedToMasterServer)
            {
                if (PhotonNetwork.NetworkClientState == ClientState.Disconnected)
                {
                    Fail("Connection failed: " + PhotonNetwork.NetworkingClient.DisconnectedCause);
                    yield break;
                }
                if (_clock.Elapsed.TotalSeconds >= deadline)
                {
                    Fail("Timed out connecting to the local master server.");
                    yield break;
                }
                if (_server != null && _server.HasExited)
                {
                    Fail("The hosted server exited during connection.");
                    yield break;
                }
                yield return null;
            }
            if (!_active) yield break;
            // Sets the stock handler's private m_searchingType field to its HostRoom value through
            // reflection. This throws if the field or that enum name is missing.
            ConfigurePrivateRoom(NetworkConnectionHandler.instance);
            // Without the match lobby, loading starts right away. In lobby mode it waits until
            // ApplyLobbyState sees both players ready.
            if (!UsesMatchLobby) ShowMatchLoading();
            // The room holds two players, is hidden from listings, and carries the room name under
            // the stock ROOM_CODE property.
            var roomOptions = new RoomOptions
            {
                MaxPlayers = 2, IsOpen = true, IsVisible = false,
                CustomRoomProperties = new ExitGames.Client.Photon.Hashtable {
                    { NetworkConnectionHandler.ROOM_CODE, options.RoomName } }
            };
            // The host creates the room and the client joins it by name. A join that the server
            // answers with an error reaches _operationError through OnOperationResponse.
            bool accepted = options.Role == PrototypeRole.Host
                ? PhotonNetwork.CreateRoom(options.RoomName, roomOptions, TypedLobby.Default)
                : PhotonNetwork.JoinRoom(options.RoomName);
            if (!accepted)
            {
                Fail("Photon rejected the create/join operation.");
                yield break;
            }
            _status = "Waiting to join room " + options.RoomName;
            deadline = _clock.Elapsed.TotalSeconds + options.TimeoutSeconds;
            while (_active && !PhotonNetwork.InRoom)
            {
                if (_operationError != null) { Fail(_operationError); yield break; }
                if (_clock.Elapsed.TotalSeconds >= deadline)
                {
                    Fail("Timed out joining room; check host address, ports and room name.");
                    yield break;
                }
                if (PhotonNetwork.NetworkClientState == ClientState.Disconnected)
                {
                    Fail("Disconnected while joining the room.");
                    yield break;
                }
                yield return null;
            }
            if (!_active) yield break;
            // Clearing these marks the connection as finished. From here, Update ends the session
            // if the room is left.
            _connecting = false;
            _connectionRoutine = null;
            _seenRoom = true;
            _status = UsesMatchLobby
                ? "Room joined; waiting for both players to ready up."
                : "Room joined; waiting for the second player (press Space when the stock game asks).";
            WriteTrace("room_joined", "actor=" + PhotonNetwork.LocalPlayer.ActorNumber +
                ";server=" + PhotonNetwork.ServerAddress);
            // Steam sessions tell the lobby session that the room is ready. The non-Steam lobby
            // smoke opens the lobby page directly.
            if (_usingSteam)
            {
                if (_steam != null) _steam.OnPhotonRoomReady();
            }
            else if (_lobbySmoke)
                ShowSteamLobbyPage();
        }

        static void ConfigurePrivateRoom(NetworkConnectionHandler handler)
        {
            FieldInfo searchField = AccessTools.Field(typeof(NetworkConnectionHandler), "m_searchingType");
            searchField.SetValue(handler, Enum.Parse(searchField.FieldType, "HostRoom"));
        }

        /// <summary>
        /// The Steam, lobby and disconnect pumps run even with no active session, because
        /// PumpStoppedPhoton only does work after a session has stopped.
        /// </summary>
        void Update()
        {
            if (UnityEngine.Input.GetKeyDown(KeyCode.F8)) _panel = !_panel;
            PumpStoppedPhoton();
            UpdateSteamFeatures();
            PumpMatchLobby();
            if (!_active) return;
            ClientState state = PhotonNetwork.NetworkClientState;
            // Traces each change of client state once, rather than every frame.
            if (state != _lastState)
            {
                _lastState = state;
                WriteTrace("photon_state", state + ";server=" + PhotonNetwork.ServerAddress);
            }
            // Once the room has been joined, leaving it for any reason ends the session and gives
            // the menu back to the stock handler.
            if (!_connecting && _seenRoom && !PhotonNetwork.InRoom)
            {
                _status = "Session ended; stock network settings restored.";
                StopSessionAndRestoreMenu();
                return;
            }
            // On the host, the server process exiting at any time is treated as fatal.
            if (_server != null && _server.HasExited) Fail("The hosted server exited.");
        }

        /// <summary>
        /// The text fields write straight into the config entries, so the next Options call reads
        /// them unless a command-line override takes precedence.
        /// </summary>
        void OnGUI()
        {
            if (!_panel) return;
            GUILayout.BeginArea(new Rect(20, 90, 580, 320), GUI.skin.box);
            GUILayout.Label("ROUNDS P2P — IPv4 diagnostics 0.2 (F8)");
            GUILayout.Label(_status);
            if (!_active)
            {
                GUILayout.Label("Server IPv4 (client):"); _host.Value = GUILayout.TextField(_host.Value);
                GUILayout.Label("Host IPv4 reachable by friend (host advertises it):");
                _advertised.Value = GUILayout.TextField(_advertised.Value);
                GUILayout.Label("Room name:"); _room.Value = GUILayout.TextField(_room.Value);
                GUILayout.BeginHorizontal();
                if (GUILayout.Button("Host on this PC"))
                {
                    try { Begin(PrototypeRole.Host); } catch (Exception e) { Fail(e.Message); }
                }
                if (GUILayout.Button("Join host"))
                {
                    try { Begin(PrototypeRole.Client); } catch (Exception e) { Fail(e.Message); }
                }
                GUILayout.EndHorizontal();
            }
            else
            {
                GUILayout.Label("Photon: " + PhotonNetwork.NetworkClientState +
                    "; players: " + (PhotonNetwork.InRoom ? PhotonNetwork.CurrentRoom.PlayerCount : 0));
                // Shows round-trip time to the Photon server, not to the other player.
                GUILayout.Label("UDP server RTT: " + PhotonNetwork.GetPing() + " ms (not peer RTT)");
                if (GUILayout.Button("Disconnect prototype")) StopSessionAndRestoreMenu();
            }
            GUILayout.EndArea();
        }

        /// <summary>
        /// Shows the error on the panel and tears the session down. If no session is active,
        /// StopSession returns at once and only the status, log and trace change.
        /// </summary>
        void Fail(string message)
        {
            _status = "ERROR: " + message;
            _panel = true;
            Logger.LogError(_status);
            WriteTrace("error", message);
            StopSessionAndRestoreMenu();
        }

        /// <summary>
        /// Undoes Begin in this order: clear lobby and HUD state, remove event handlers, stop the
        /// connect coroutine, disconnect, stop the server, restore the saved Photon settings. It
        /// returns at once when inactive, so repeated calls are harmless.
        /// </summary>
        void StopSession()
        {
            if (!_active) return;
            _active = false;
            _matchUiOwner = null;
            _matchScore = null;
            _matchHud.Hide();
            _connecting = false;
            _lobbyReadiness = default(LobbyReadiness);
            _pendingLobbyState = null; _nextLobbyStateSend = 0;
            ResetLobbyVote();
            _steamPlayerJoined = false;
            if (_lobbyReload != null) { StopCoroutine(_lobbyReload); _lobbyReload = null; }
            PhotonNetwork.NetworkingClient.EventReceived -= OnMatchLobbyEvent;
            PhotonNetwork.NetworkingClient.OpResponseReceived -= OnOperationResponse;
            if (_connectionRoutine != null) { StopCoroutine(_connectionRoutine); _connectionRoutine = null; }
            // The inner finally disposes the server even if Disconnect throws. The outer finally
            // restores settings even if disposing throws.
            try
            {
                try
                {
                    if (PhotonNetwork.IsConnected) PhotonNetwork.Disconnect();
                }
                finally
                {
                    if (_server != null)
                    {
                        _server.Dispose();
                    }
                }
            }
            catch (Exception e)
            {
                Logger.LogError("Prototype cleanup: " + e.Message); WriteTrace("cleanup_error", e.Message);
            }
            finally
            {
                _server = null;
                PhotonNetwork.ServerPortOverrides = _savedPorts;
                PhotonNetwork.AuthValues = _savedAuth;
                PhotonNetwork.NetworkingClient.AppId = _savedAppId;
                PhotonNetwork.GameVersion = _savedVersion;
                PhotonNetwork.NetworkingClient.LoadBalancingPeer.MaximumTransferUnit =
                    _savedMtu;
                // When Disconnect leaves the client in Disconnecting, PumpStoppedPhoton is asked
                // to finish the job on later frames.
                _disconnectPending = PhotonNetwork.NetworkClientState == ClientState.Disconnecting;
                // Cleared before the Steam callback, so a call back into StopSteamPhoton from
                // OnPhotonStopped returns at its _usingSteam check.
                bool steamSession = _usingSteam; _usingSteam = false;
                WriteTrace("session_stopped", "settings_restored");
                if (steamSession && _steam != null) _steam.OnPhotonStopped();
            }
        }

        /// <summary>
        /// Runs only after StopSession and only while a disconnect is still pending. When the peer
        /// is already Disconnected but the client still says Disconnecting, it dispatches up to 64
        /// queued incoming commands in this frame so the client can reach Disconnected. It keeps
        /// doing so each frame until the state changes.
        /// </summary>
        void PumpStoppedPhoton()
        {
            if (!_disconnectPending || _active) return;
            LoadBalancingClient client = PhotonNetwork.NetworkingClient;
            if (client.LoadBalancingPeer.PeerState == PeerStateValue.Disconnected &&
                client.State == ClientState.Disconnecting)
                for (int i = 0; i < 64 && client.LoadBalancingPeer.DispatchIncomingCommands(); i++) {}
            _disconnectPending = client.State == ClientState.Disconnecting;
        }

        /// <summary>
        /// Writes one line per event: seconds with three decimals, a tab, the name, a tab, and the
        /// detail with CR and LF turned into spaces. For example:
        /// "12.345\troom_joined\tactor=1;server=…". After OnDestroy the writer is null and lines
        /// are dropped.
        /// </summary>
        internal void WriteTrace(string name, string detail)
        {
            lock (_traceLock)
                _trace?.WriteLine(_clock.Elapsed.TotalSeconds.ToString("F3", CultureInfo.InvariantCulture) +
                    "\t" + name + "\t" + detail.Replace('\r', ' ').Replace('\n', ' '));
        }

        /// <summary>
        /// Stopping here also disposes a hosted server process when the game quits.
        /// </summary>
        void OnApplicationQuit() { StopSession(); }
        /// <summary>
        /// Stops the session before disposing the Steam objects and removing the patches, because
        /// StopSession may call into the Steam session.
        /// </summary>
        void OnDestroy()
        {
            StopSession();
            if (_steam != null) _steam.Dispose();
            if (_steamMenu != null) _steamMenu.Dispose();
            _matchHud.Dispose();
            if (_smokeHarmony != null) _smokeHarmony.UnpatchSelf();
            if (_wireHarmony != null) _wireHarmony.UnpatchSelf();
            lock (_traceLock) { _trace?.Dispose(); _trace = null; }
            Instance = null;
        }

        /// <summary>
        /// The GameOver prefix records the winner before stock game-over handling runs. The
        /// ResetMatch postfix starts a new scoring match.
        /// </summary>
        void InstallMatchHudHooks(Harmony harmony)
        {
            _hudSmoke = SmokeEnabled && Array.IndexOf(Environment.GetCommandLineArgs(),
                "--rounds-p2p-hud-smoke") >= 0;
            harmony.Patch(AccessTools.Method(typeof(GM_ArmsRace), "GameOver"),
                prefix: new HarmonyMethod(typeof(Plugin), nameof(RecordMatchWinner)));
            harmony.Patch(AccessTools.Method(typeof(GM_ArmsRace), "ResetMatch"),
                postfix: new HarmonyMethod(typeof(Plugin), nameof(BeginScoringMatch)));
        }

        /// <summary>
        /// Counts a win only while a two-player room exists. In lobby mode only the master client
        /// counts wins, and only during an allowed match; the guest gets the totals through state
        /// broadcasts.
        /// </summary>
        static void RecordMatchWinner(int winningTeamID)
        {
            Plugin plugin = Instance;
            if (plugin?._matchScore == null ||
                !PhotonNetwork.InRoom || PhotonNetwork.CurrentRoom.PlayerCount != 2) return;
            if (plugin.UsesMatchLobby &&
                (!PhotonNetwork.IsMasterClient || !plugin.HostLobbyReadiness.MatchAllowed)) return;
            // When the score changes, the host queues a state broadcast so the guest's copy of the
            // wins updates too.
            if (plugin._matchScore.RecordMatchWinner(ActorForTeam(winningTeamID)))
            {
                if (plugin.UsesMatchLobby) plugin.QueueLobbyState(plugin.HostLobbyReadiness);
                plugin.WriteTrace("lobby_match_score", "team0=" +
                    plugin.MatchWinsForTeam(0) + ";team1=" + plugin.MatchWinsForTeam(1));
            }
        }

        static void BeginScoringMatch() { Instance?._matchScore?.BeginMatch(); }

        /// <summary>
        /// Returns the Photon actor that owns the first player on the team that has a view. It
        /// returns 0 when there is no manager or no such player, and 0 also means "no actor" in
        /// GetLobbyActors.
        /// </summary>
        static int ActorForTeam(int teamId)
        {
            PlayerManager manager = PlayerManager.instance;
            if (manager == null) return 0;
            foreach (Player player in manager.players)
                if (player != null && player.TeamID == teamId && player.data != null &&
                    player.data.view != null)
                    return player.data.view.OwnerActorNr;
            return 0;
        }

        internal int MatchWinsForTeam(int teamId)
        {
            return _matchScore?.WinsFor(ActorForTeam(teamId)) ?? 0;
        }

        /// <summary>
        /// Hides the HUD every frame unless scoring exists, the lobby allows the match, the stock
        /// small round counter is visible, and a room is joined. The peer ping is passed as
        /// nullable when no Steam session exists.
        /// </summary>
        void LateUpdate()
        {
            UIHandler handler = UIHandler.instance;
            if (_matchScore == null || (UsesMatchLobby && !_lobbyReadiness.MatchAllowed) ||
                handler == null || handler.roundCounterSmall == null ||
                !handler.roundCounterSmall.isActiveAndEnabled ||
                !PhotonNetwork.InRoom)
            { _matchHud.Hide(); return; }
            _matchHud.Refresh(handler.roundCounterSmall, MatchWinsForTeam(0),
                MatchWinsForTeam(1), _steam?.PeerPingMilliseconds);
        }

        /// <summary>
        /// Becomes false as soon as StopSession clears _active, which turns off every lobby-only
        /// patch.
        /// </summary>
        bool UsesMatchLobby { get { return _active && (_usingSteam || _lobbySmoke); } }
        bool HasOpponent
        {
            // Requires exactly two players, so lobby messages are ignored while the other player
            // is absent.
            get { return UsesMatchLobby && PhotonNetwork.InRoom && PhotonNetwork.CurrentRoom.PlayerCount == 2; }
        }
        /// <summary>
        /// The host's newest state, including one that has not yet been sent. On the guest it
        /// equals _lobbyReadiness, because only master-client paths queue states.
        /// </summary>
        LobbyReadiness HostLobbyReadiness
        {
            get { return _pendingLobbyState ?? _lobbyReadiness; }
        }
        /// <summary>
        /// Both the applied state and the newest host state must allow the match, so a return that
        /// is already queued cannot be requested twice.
        /// </summary>
        bool CanReturnToLobby
        {
            get { return HasOpponent && _lobbyReadiness.MatchAllowed && HostLobbyReadiness.MatchAllowed; }
        }
        /// <summary>
        /// Ready toggling is allowed only between matches and not while the menu reload from a
        /// cycle change is still running.
        /// </summary>
        internal bool CanReadyInLobby
        {
            get { return HasOpponent && !_lobbyReadiness.MatchAllowed &&
                !HostLobbyReadiness.MatchAllowed && _lobbyReload == null; }
        }
        internal int LobbyCycle { get { return _lobbyReadiness.Cycle; } }
        internal bool MatchAllowed { get { return _lobbyReadiness.MatchAllowed; } }
        internal string LobbyConnectionStatus { get { return HasOpponent ? string.Empty : SteamStatus; } }

        /// <summary>
        /// Returns the name, wins and ready flag for the host or the guest. When that actor is
        /// missing it returns (null, 0, false). The actor is 0 whenever no room is joined, so
        /// CurrentRoom is not read then. A blank nickname falls back to a translated Host or Guest
        /// label.
        /// </summary>
        internal (string, int, bool) LobbyPlayer(bool isHost)
        {
            int host, guest;
            GetLobbyActors(out host, out guest);
            int actor = isHost ? host : guest;
            Photon.Realtime.Player player;
            if (actor == 0 || !PhotonNetwork.CurrentRoom.Players.TryGetValue(actor, out player))
                return default((string, int, bool));
            string name = player.NickName;
            name = string.IsNullOrWhiteSpace(name)
                ? (isHost ? SteamMenuText.Translate("Хост", "Host") : SteamMenuText.Translate("Гость", "Guest"))
                : name.Replace('\r', ' ').Replace('\n', ' ').Trim();
            LobbyReadiness readiness = _lobbyReadiness;
            return (name, _matchScore?.WinsFor(actor) ?? 0,
                isHost ? readiness.HostReady : readiness.GuestReady);
        }

        /// <summary>
        /// These patches cover three things: declining a rematch, opening the pause menu, and the
        /// stock handler's Awake that runs when the menu scene reloads.
        /// </summary>
        static void InstallMatchLobbyHooks(Harmony harmony)
        {
            harmony.Patch(AccessTools.Method(typeof(GM_ArmsRace), "GetRematchYesNo"),
                prefix: new HarmonyMethod(typeof(Plugin), nameof(ReturnOnDeclinedRematch)));
            harmony.Patch(AccessTools.Method(typeof(EscapeMenuHandler), "ToggleEsc"),
                prefix: new HarmonyMethod(typeof(Plugin), nameof(PrepareMatchPauseMenu)));
            harmony.Patch(AccessTools.Method(typeof(NetworkConnectionHandler), "Awake"),
                prefix: new HarmonyMethod(typeof(Plugin), nameof(SavePortsDuringLobbyReload)),
                postfix: new HarmonyMethod(typeof(Plugin), nameof(RestorePortsAfterLobbyReload)));
        }

        /// <summary>
        /// Harmony passes __state from this prefix to the postfix, keeping the port overrides from
        /// before the stock Awake runs.
        /// </summary>
        static void SavePortsDuringLobbyReload(out PhotonPortDefinition __state)
        {
            __state = PhotonNetwork.ServerPortOverrides;
        }

        /// <summary>
        /// Only in lobby mode: puts back the ports from before Awake and sets the newly created
        /// handler to private-room mode again.
        /// </summary>
        static void RestorePortsAfterLobbyReload(NetworkConnectionHandler __instance,
            PhotonPortDefinition __state)
        {
            if (Instance?.UsesMatchLobby != true) return;
            PhotonNetwork.ServerPortOverrides = __state;
            ConfigurePrivateRoom(__instance);
        }

        /// <summary>
        /// Answering No to the stock rematch prompt with an opponent present sends a lobby return
        /// instead, and the stock method is skipped. Every other case runs the stock code.
        /// </summary>
        static bool ReturnOnDeclinedRematch(PopUpHandler.YesNo yesNo)
        {
            Plugin plugin = Instance;
            if (plugin?.HasOpponent != true || yesNo != PopUpHandler.YesNo.No) return true;
            plugin.RequestLobbyReturn();
            return false;
        }

        /// <summary>
        /// Before the escape menu toggles, the pause page is refreshed. It offers return-to-lobby
        /// only when that is allowed and a game is running.
        /// </summary>
        static void PrepareMatchPauseMenu(EscapeMenuHandler __instance)
        {
            Plugin plugin = Instance;
            if (plugin != null)
                plugin._steamMenu?.RefreshPause(__instance,
                    plugin.CanReturnToLobby && GameManager.instance.isPlaying);
        }

        /// <summary>
        /// Each toggle flips the choice and raises the revision: the first click sends revision 1
        /// as ready, the second sends revision 2 as not ready. The host applies its own side
        /// through SetReady with true for the host. The guest sends a vote.
        /// </summary>
        internal void ReadyInLobby()
        {
            if (!CanReadyInLobby) return;
            LobbyReadySelected = !LobbyReadySelected;
            _lobbyReadyRevision++;
            if (PhotonNetwork.IsMasterClient)
                QueueLobbyState(HostLobbyReadiness.SetReady(
                    _lobbyReadiness.Cycle, true, _lobbyReadyRevision, LobbyReadySelected));
            else SendGuestLobbyVote();
        }

        /// <summary>
        /// The host queues the return itself. The guest sends [Return, cycle], and a send that is
        /// refused ends the lobby through FailMatchLobby.
        /// </summary>
        internal void RequestLobbyReturn()
        {
            if (!CanReturnToLobby) return;
            if (PhotonNetwork.IsMasterClient)
                QueueLobbyState(HostLobbyReadiness.Return(_lobbyReadiness.Cycle));
            else if (!SendRequestToHost(new[] { (int)LobbyMessage.Return, _lobbyReadiness.Cycle }))
                FailMatchLobby(SteamMenuText.Translate("Не удалось отправить команду возврата в лобби.", "The return-to-lobby request could not be sent."));
        }

        /// <summary>
        /// Sends [Ready, cycle, revision, 1 or 0]. The next resend is scheduled even after a
        /// successful send, so PumpMatchLobby repeats the vote until the host's state carries this
        /// revision.
        /// </summary>
        void SendGuestLobbyVote()
        {
            _nextLobbyVoteSend = _clock.Elapsed.TotalSeconds + LobbyRetrySeconds;
            if (!SendRequestToHost(new[] { (int)LobbyMessage.Ready, _lobbyReadiness.Cycle,
                _lobbyReadyRevision, LobbyReadySelected ? 1 : 0 }))
                WriteTrace("lobby_ready_send_rejected", "cycle=" +
                    _lobbyReadiness.Cycle + ";revision=" + _lobbyReadyRevision + ";retry_pending");
        }

        /// <summary>
        /// Sent reliably, and only to the current master client.
        /// </summary>
        static bool SendRequestToHost(int[] request)
        {
            return PhotonNetwork.RaiseEvent(MatchLobbyEvent, request, new RaiseEventOptions
            { TargetActors = new[] { PhotonNetwork.MasterClient.ActorNumber } },
                ExitGames.Client.Photon.SendOptions.SendReliable);
        }

        /// <summary>
        /// The host retries a pending state that could not be sent. The guest resends its vote
        /// while the match has not started and the host's GuestRevision is behind: with a local
        /// revision of 3 and an echoed 2, it resends at most every 0.25 s.
        /// </summary>
        void PumpMatchLobby()
        {
            if (!HasOpponent) return;
            double now = _clock.Elapsed.TotalSeconds;
            if (PhotonNetwork.IsMasterClient)
            {
                if (_pendingLobbyState != null && now >= _nextLobbyStateSend) SendPendingLobbyState();
            }
            else if (!_lobbyReadiness.MatchAllowed && _lobbyReadyRevision > _lobbyReadiness.GuestRevision &&
                now >= _nextLobbyVoteSend) SendGuestLobbyVote();
        }

        /// <summary>
        /// Accepts only int arrays with the lobby event code while an opponent is present. The host
        /// treats them as guest requests. The guest accepts only a seven-element State message from
        /// the master, with flags from 0 to 3 and wins that are not negative.
        /// </summary>
        void OnMatchLobbyEvent(ExitGames.Client.Photon.EventData data)
        {
            if (data.Code != MatchLobbyEvent || !HasOpponent ||
                !(data.CustomData is int[] message)) return;
            try
            {
                if (PhotonNetwork.IsMasterClient)
                    HandleGuestLobbyRequest(data.Sender, message);
                else if (data.Sender == PhotonNetwork.MasterClient.ActorNumber &&
                    message.Length == 7 && (LobbyMessage)message[0] == LobbyMessage.State &&
                    message[2] >= 0 && message[2] <= 3 && message[3] >= 0 && message[4] >= 0)
                {
                    // The layout is [State, cycle, flags, hostWins, guestWins, hostRevision,
                    // guestRevision]. Flag bit 1 is host ready and bit 2 is guest ready, so 3
                    // means both are ready and 2 means only the guest.
                    var state = new LobbyReadiness(message[1], (message[2] & 1) != 0,
                        (message[2] & 2) != 0, message[5], message[6]);
                    // A state that CanFollow rejects against the current one is dropped before any
                    // score is overwritten.
                    if (!state.CanFollow(_lobbyReadiness)) return;
                    int host, guest; GetLobbyActors(out host, out guest);
                    _matchScore?.SetWins(host, message[3]); _matchScore?.SetWins(guest, message[4]);
                    ApplyLobbyState(state);
                }
            }
            catch (Exception e) { FailMatchLobby(e.Message); }
        }

        /// <summary>
        /// Only messages from the guest actor for the host's newest cycle are used. Requests with a
        /// stale cycle or an unknown code are ignored.
        /// </summary>
        void HandleGuestLobbyRequest(int actor, int[] message)
        {
            LobbyReadiness state = HostLobbyReadiness;
            int host, guest; GetLobbyActors(out host, out guest);
            if (actor != guest || message.Length < 2 || message[1] != state.Cycle) return;
            switch ((LobbyMessage)message[0])
            {
                case LobbyMessage.Ready:
                    // A vote needs exactly four elements, a positive revision and a choice of 0 or
                    // 1. It is applied to the guest side, so SetReady gets false.
                    if (message.Length == 4 && message[2] > 0 && (message[3] == 0 || message[3] == 1))
                        QueueLobbyState(state.SetReady(message[1], false, message[2], message[3] == 1));
                    break;
                case LobbyMessage.Return:
                    if (message.Length == 2 && CanReturnToLobby)
                        QueueLobbyState(state.Return(message[1])); break;
            }
        }

        /// <summary>
        /// Keeps the state as pending and tries to broadcast it at once. If the send is refused, it
        /// stays pending for PumpMatchLobby.
        /// </summary>
        void QueueLobbyState(LobbyReadiness state)
        {
            _pendingLobbyState = state;
            SendPendingLobbyState();
        }

        /// <summary>
        /// Broadcasts the pending state with the current wins to the other player. The host applies
        /// the state locally only after RaiseEvent accepts it, so its own applied state never gets
        /// ahead of what it has sent.
        /// </summary>
        void SendPendingLobbyState()
        {
            if (_pendingLobbyState == null) return;
            LobbyReadiness state = _pendingLobbyState ?? default(LobbyReadiness);
            _nextLobbyStateSend = _clock.Elapsed.TotalSeconds + LobbyRetrySeconds;
            int host, guest; GetLobbyActors(out host, out guest);
            int flags = (state.HostReady ? 1 : 0) | (state.GuestReady ? 2 : 0);
            if (!PhotonNetwork.RaiseEvent(MatchLobbyEvent, new[] { (int)LobbyMessage.State,
                state.Cycle, flags, _matchScore?.WinsFor(host) ?? 0,
                _matchScore?.WinsFor(guest) ?? 0, state.HostRevision, state.GuestRevision },
                new RaiseEventOptions { Receivers = ReceiverGroup.Others },
                ExitGames.Client.Photon.SendOptions.SendReliable))
                WriteTrace("lobby_state_send_rejected", "cycle=" + state.Cycle + ";retry_pending");
            else { _pendingLobbyState = null; ApplyLobbyState(state); }
        }

        /// <summary>
        /// Clears the local vote, so the next cycle starts from revision 0 and not ready.
        /// </summary>
        void ResetLobbyVote()
        {
            _lobbyReadyRevision = 0;
            LobbyReadySelected = false;
            _nextLobbyVoteSend = 0;
        }

        /// <summary>
        /// A new cycle means going back to the lobby: votes reset, the match stops, the host
        /// destroys all networked objects, and the menu reloads. It returns early so the
        /// match-start check is not run. Otherwise, the change from not allowed to allowed starts
        /// scoring, closes the lobby menu and runs the loading steps.
        /// </summary>
        void ApplyLobbyState(LobbyReadiness state)
        {
            LobbyReadiness previous = _lobbyReadiness;
            _lobbyReadiness = state;
            if (state.Cycle != previous.Cycle)
            {
                RoundsBugfixes.Plugin.Plugin.EnterRematchLobbyCycle(state.Cycle);
                ResetLobbyVote(); _steamPlayerJoined = false; _matchHud.Hide(); StopMatchForReload();
                if (PhotonNetwork.IsMasterClient) PhotonNetwork.DestroyAll();
                _lobbyReload = StartCoroutine(ReloadIntoMatchLobby());
                return;
            }
            if (state.MatchAllowed && !previous.MatchAllowed)
            {
                RoundsBugfixes.Plugin.Plugin.EnterRematchLobbyCycle(state.Cycle);
                _matchScore?.BeginMatch();
                _steamMenu?.CloseForMatch();
                ShowMatchLoading(); LoadingScreen.instance.StopLoading();
                WriteTrace("lobby_match_start", "cycle=" + state.Cycle + ";both_ready");
            }
        }

        /// <summary>
        /// Halts the stock match coroutines and card picking. The -= works because a delegate made
        /// for the same instance and method compares equal to the one MapManager registered for
        /// sceneLoaded.
        /// </summary>
        static void StopMatchForReload()
        {
            GameManager.instance.battleOngoing = false;
            GM_ArmsRace.instance?.StopAllCoroutines();
            PlayerManager.instance?.StopAllCoroutines();
            CardChoice cardChoice = CardChoice.instance;
            if (cardChoice != null)
            {
                cardChoice.IsPicking = false;
                cardChoice.StopAllCoroutines();
            }
            MapManager maps = MapManager.instance;
            if (maps != null)
            {
                maps.StopAllCoroutines();
                SceneManager.sceneLoaded -= (UnityAction<Scene, LoadSceneMode>)
                    AccessTools.Method(typeof(MapManager), "OnLevelFinishedLoading")
                        .CreateDelegate(typeof(UnityAction<Scene, LoadSceneMode>), maps);
            }
        }

        /// <summary>
        /// Closes the escape menu and calls GoToMenu. It then waits each frame for a new
        /// GameManager and an initialized ListMenu. It stops quietly if the lobby session or room
        /// is gone, and fails after the configured timeout.
        /// </summary>
        IEnumerator ReloadIntoMatchLobby()
        {
            GameManager oldGame = GameManager.instance; EscapeMenuHandler.isEscMenu = false;
            oldGame.GoToMenu();
            double deadline = _clock.Elapsed.TotalSeconds + _timeout.Value;
            do
            {
                yield return null;
                if (!UsesMatchLobby || !PhotonNetwork.InRoom) yield break;
                if (_clock.Elapsed.TotalSeconds >= deadline)
                { _lobbyReload = null; FailMatchLobby(SteamMenuText.Translate("Не удалось вернуться в лобби.", "The game could not return to the lobby.")); yield break; }
            } while (GameManager.instance == null || GameManager.instance == oldGame ||
                ListMenu.instance == null || !ListMenu.instance.IsInitialized);
            FindObjectOfType<SkipIntro>(true)?.Skip();
            // Clearing _lobbyReload lets players ready up again.
            ShowSteamLobbyPage(); _lobbyReload = null;
            WriteTrace("lobby_returned", "cycle=" + _lobbyReadiness.Cycle + ";actor=" +
                PhotonNetwork.LocalPlayer.ActorNumber +
                ";wins=" + LobbyPlayer(true).Item2 + ":" + LobbyPlayer(false).Item2);
        }

        /// <summary>
        /// A Steam session handles its own failure. Otherwise the whole session is stopped through
        /// Fail.
        /// </summary>
        void FailMatchLobby(string message)
        {
            if (_usingSteam && _steam != null) _steam.Fail(message);
            else Fail(message);
        }

        /// <summary>
        /// The host is the master client's actor; the guest is the other actor, and with more than
        /// two players the last one seen wins. In a room with actors 1 and 2 and master 1, this
        /// gives host 1 and guest 2. Both are 0 outside a room.
        /// </summary>
        static void GetLobbyActors(out int host, out int guest)
        {
            host = PhotonNetwork.InRoom ? (PhotonNetwork.MasterClient?.ActorNumber ?? 0) : 0;
            guest = 0;
            if (host == 0) return;
            foreach (Photon.Realtime.Player player in PhotonNetwork.CurrentRoom.Players.Values)
                if (player.ActorNumber != host) guest = player.ActorNumber;
        }

        /// <summary>
        /// Uses the session's status first, then the stored unavailable or error message, then a
        /// translated prompt to create a lobby.
        /// </summary>
        internal string SteamStatus
        {
            get
            {
                return _steam?.Status ?? _steamUnavailable ??
                    SteamMenuText.Translate("Создайте лобби, чтобы пригласить друга через Steam.", "Create a lobby to invite a friend on Steam.");
            }
        }
        internal bool HasSteamLobby { get { return _steam?.HasLobby ?? false; } }
        internal bool CanInviteSteamFriend { get { return _steam?.CanInvite ?? false; } }

        /// <summary>
        /// Sends the stock Online entry, the main-menu privilege button, both host buttons and
        /// Steam join requests to the Steam lobby code. The stock found-game RPC is skipped in
        /// lobby mode.
        /// </summary>
        static void InstallSteamHooks(Harmony harmony)
        {
            harmony.Patch(AccessTools.Method(typeof(MainMenuHandler), "PlayOnlineMultiplayer"),
                prefix: new HarmonyMethod(typeof(Plugin), nameof(OpenSteamOnline)));
            harmony.Patch(AccessTools.Method(typeof(CheckUserPrivilegeButton), "TestPrivilege"),
                prefix: new HarmonyMethod(typeof(Plugin), nameof(OpenSteamOnlineFromMainMenu)));
            foreach (string method in new[] { "HostPrivateRoom", "HostPrivateAndInviteFriend" })
                harmony.Patch(AccessTools.Method(typeof(NetworkConnectionHandler), method),
                    prefix: new HarmonyMethod(typeof(Plugin), nameof(CreateSteamLobbyFromStockRoom)));
            harmony.Patch(AccessTools.Method(typeof(Landfall.Network.ClientSteamLobby), "OnLobbyJoinRequest"),
                prefix: new HarmonyMethod(typeof(Plugin), nameof(HandleSteamInvite)));
            harmony.Patch(AccessTools.Method(typeof(NetworkConnectionHandler), "RPCA_FoundGame"),
                prefix: new HarmonyMethod(typeof(Plugin), nameof(UseStockMatchLoading)));
        }

        /// <summary>
        /// The menu is always created, but the lobby session only when Steam has initialized. An
        /// invite id is read from "+connect_lobby &lt;id&gt;" among the arguments and then from
        /// Steam's launch command line, and the launch value wins. A missing or non-numeric id
        /// means no invite.
        /// </summary>
        void InitializeSteamFeatures()
        {
            _steamMenu = new NativeSteamMenu(this);
            if (!SteamManager.Initialized)
            {
                _steamUnavailable = SteamMenuText.Translate("Steam недоступен. Запустите Steam и войдите в аккаунт.", "Steam is unavailable. Start Steam and sign in.");
                return;
            }
            _steam = new SteamLobbySession(this, GameFingerprint());
            string invite = null; string[] args = Environment.GetCommandLineArgs();
            for (int i = 0; i + 1 < args.Length; i++)
                if (args[i] == "+connect_lobby") invite = args[i + 1];
            string launch; Steamworks.SteamApps.GetLaunchCommandLine(out launch, 2048);
            Match launchInvite = Regex.Match(launch ?? string.Empty, @"(?:^|\s)\+connect_lobby\s+(\d+)");
            if (launchInvite.Success) invite = launchInvite.Groups[1].Value;
            ulong inviteId; if (ulong.TryParse(invite, out inviteId))
                _steam.ReceiveInvite(new Steamworks.CSteamID(inviteId), null);
            if (Array.IndexOf(args, "--rounds-p2p-steam-ui-smoke") >= 0)
                StartCoroutine(SteamUiSmoke());
        }

        /// <summary>
        /// Always skips the stock method once the plugin exists. Exceptions are shown as Steam
        /// failures instead of reaching the stock menu.
        /// </summary>
        static bool OpenSteamOnline()
        {
            if (Instance == null) return true;
            try { Instance._steamMenu?.OpenOnline(); }
            catch (Exception e) { Instance.ShowSteamFailure(e.Message); }
            return false;
        }

        /// <summary>
        /// Only the privilege button under the main menu page is redirected. Copies of it elsewhere
        /// keep stock behaviour.
        /// </summary>
        static bool OpenSteamOnlineFromMainMenu(CheckUserPrivilegeButton __instance)
        {
            ListMenuPage page = MainMenuHandler.instance?.MainMenu;
            if (page == null || !__instance.transform.IsChildOf(page.transform)) return true;
            Instance?.WriteTrace("steam_online_routed", "main_menu_privilege_button");
            return OpenSteamOnline();
        }

        /// <summary>
        /// Both stock host buttons create a Steam lobby and show the lobby page instead of a stock
        /// private room.
        /// </summary>
        static bool CreateSteamLobbyFromStockRoom()
        {
            if (Instance?._steamMenu == null) return true;
            Instance.CreateSteamLobby();
            Instance._steamMenu.ShowLobby();
            return false;
        }

        /// <summary>
        /// The stock join request is always skipped while a Steam session exists. ReceiveInvite
        /// gets a callback that runs the stock private JoinLobby on the same handler for that
        /// lobby.
        /// </summary>
        static bool HandleSteamInvite(Landfall.Network.ClientSteamLobby __instance,
            Steamworks.GameLobbyJoinRequested_t param)
        {
            Plugin plugin = Instance;
            if (plugin?._steam == null) return true;
            Steamworks.CSteamID lobby = param.m_steamIDLobby;
            plugin._steam.ReceiveInvite(lobby, () => AccessTools.Method(
                typeof(Landfall.Network.ClientSteamLobby), "JoinLobby")
                .Invoke(__instance, new object[] { lobby }));
            return false;
        }

        static bool UseStockMatchLoading()
        {
            return Instance?.UsesMatchLobby != true;
        }

        /// <summary>
        /// Records which stock handler owns loading, closes the menus, sets gameStartTime to 1 and
        /// starts the stock loading screen.
        /// </summary>
        void ShowMatchLoading()
        {
            _matchUiOwner = NetworkConnectionHandler.instance;
            CharacterCreatorHandler.instance?.CloseMenus();
            MainMenuHandler.instance.Close();
            TimeHandler.instance.gameStartTime = 1f;
            LoadingScreen.instance.StartLoading(true);
        }

        /// <summary>
        /// Without a session, the exception carries SteamStatus, and ShowSteamFailure displays it.
        /// </summary>
        internal void CreateSteamLobby()
        {
            try
            {
                if (_steam == null)
                    throw new InvalidOperationException(SteamStatus);
                _steam.Create();
            }
            catch (Exception e) { ShowSteamFailure(e.Message); }
        }

        internal void InviteSteamFriend()
        {
            try { _steam?.Invite(); }
            catch (Exception e) { ShowSteamFailure(e.Message); }
        }

        internal void LeaveSteamLobby()
        {
            if (_steam != null) _steam.Leave();
            else StopSteamPhoton();
        }

        /// <summary>
        /// Stores the message for SteamStatus, which shows it only when no session exists or the
        /// session's Status is null. It then refreshes the menu.
        /// </summary>
        internal void ShowSteamFailure(string message)
        {
            _steamUnavailable = message;
            WriteTrace("steam_error", message); Logger.LogError(message);
            if (_steamMenu != null) _steamMenu.Refresh();
        }

        /// <summary>
        /// Picks two different free loopback UDP ports for master and game, connects over loopback,
        /// and uses a 40 s timeout. The options are returned so their ports can be passed on.
        /// </summary>
        internal PrototypeOptions StartSteamHost(string room)
        {
            int port = FreeUdpPort();
            int peer;
            do { peer = FreeUdpPort(); } while (peer == port);
            var options = new PrototypeOptions(PrototypeRole.Host, "127.0.0.1", "127.0.0.1",
                room, port, peer, 40);
            BeginSteam(options);
            return options;
        }

        /// <summary>
        /// The client connects to the master and game ports that the host chose.
        /// </summary>
        internal void StartSteamClient(int master, int game, string room)
        {
            BeginSteam(new PrototypeOptions(PrototypeRole.Client, "127.0.0.1", "127.0.0.1",
                room, master, game, 40));
        }

        /// <summary>
        /// Begin turns errors into Fail instead of throwing, so a false _active here is rethrown
        /// for the Steam caller.
        /// </summary>
        void BeginSteam(PrototypeOptions options)
        {
            Begin(options.Role, options);
            if (!_active) throw new InvalidOperationException("Не удалось подготовить игровую сессию.");
        }

        internal void StopSteamPhoton()
        {
            if (!_usingSteam) return;
            StopSessionAndRestoreMenu();
        }

        /// <summary>
        /// The owner is read before StopSession clears it. The restart happens only if that handler
        /// is still current, so a handler from a reloaded scene is left alone.
        /// </summary>
        void StopSessionAndRestoreMenu()
        {
            NetworkConnectionHandler stockMenu = _matchUiOwner;
            StopSession();
            if (stockMenu != null && stockMenu == NetworkConnectionHandler.instance)
                stockMenu.NetworkRestart();
        }

        internal void ShowSteamLobbyPage()
        {
            if (!_lobbyReadiness.MatchAllowed)
                _steamMenu?.ShowLobby();
        }

        /// <summary>
        /// Forces _usingSteam so the failure takes the Steam session's shutdown path.
        /// </summary>
        internal void SimulateSteamFailureForSmoke()
        {
            if (!SmokeEnabled || _steam == null || !_active || _matchUiOwner == null)
                throw new InvalidOperationException(
                    "Steam failure smoke requires an active local match and a running Steam client.");
            _usingSteam = true;
            _steam.Fail("Тестовое завершение соединения.");
        }

        /// <summary>
        /// Pumps the Steam session and menu every frame. Once per cycle, after the match is
        /// allowed, the arms-race mode is active and loading has finished, it adds the player
        /// through the stock PlayerAssigner. Errors fail the lobby smoke, or the Steam session when
        /// one exists.
        /// </summary>
        void UpdateSteamFeatures()
        {
            try
            {
                if (_steam != null) _steam.Pump();
                if (_steamMenu != null) _steamMenu.Refresh();
                if (HasOpponent && _lobbyReadiness.MatchAllowed && !_steamPlayerJoined &&
                    GM_ArmsRace.instance != null && GM_ArmsRace.instance.gameObject.activeInHierarchy &&
                    LoadingScreen.instance != null && !LoadingScreen.instance.IsLoading)
                {
                    _steamPlayerJoined = true;
                    PlayerAssigner.instance.CreatePlayer(null, false);
                    WriteTrace("steam_player_joined", "stock_player_assignment");
                }
            }
            catch (Exception e)
            {
                if (_lobbySmoke) Fail(e.Message);
                else if (_steam != null) _steam.Fail(e.Message);
            }
        }

        /// <summary>
        /// Binding loopback port 0 lets the system pick a free port. The number is read and the
        /// socket is closed again.
        /// </summary>
        static int FreeUdpPort()
        {
            using (var socket = new System.Net.Sockets.UdpClient(
                new System.Net.IPEndPoint(System.Net.IPAddress.Loopback, 0)))
                return ((System.Net.IPEndPoint)socket.Client.LocalEndPoint).Port;
        }

        /// <summary>
        /// Hashes each of four managed assemblies with SHA-256 and joins them as "name:XX-XX-…". It
        /// then hashes that text and returns 64 lowercase hex characters. If any of the files is
        /// missing, it throws.
        /// </summary>
        static string GameFingerprint()
        {
            var source = new StringBuilder();
            using (var hash = System.Security.Cryptography.SHA256.Create())
            {
                foreach (string name in new[] { "Assembly-CSharp.dll", "Photon3Unity3D.dll",
                    "PhotonRealtime.dll", "PhotonUnityNetworking.dll" })
                using (var file = File.OpenRead(Path.Combine(Application.dataPath, "Managed", name)))
                    source.Append(name).Append(':')
                        .Append(BitConverter.ToString(hash.ComputeHash(file)));
                return BitConverter.ToString(hash.ComputeHash(
                    Encoding.ASCII.GetBytes(source.ToString()))).Replace("-", string.Empty).ToLowerInvariant();
            }
        }

        /// <summary>
        /// Steam UI smoke. It clicks the stock Online and create-lobby buttons, waits up to 45 s
        /// until inviting is possible, holds, then cleans up and quits with code 0. Every failed
        /// check quits with code 2.
        /// </summary>
        IEnumerator SteamUiSmoke()
        {
            while (ListMenu.instance == null || !ListMenu.instance.IsInitialized) yield return null;
            bool verifyNetworkOwnership = Array.IndexOf(Environment.GetCommandLineArgs(), "--rounds-p2p-steam-network-ownership-smoke") >= 0;
            // The ownership variant first checks that a failed invite lookup leaves the stock
            // loading screen, handler, client state and restart flag unchanged. It then restarts
            // the stock network to get back to the menu.
            if (verifyNetworkOwnership)
            {
                NetworkConnectionHandler stockHandler = NetworkConnectionHandler.instance;
                LoadingScreen stockLoading = LoadingScreen.instance;
                ClientState stockState = PhotonNetwork.NetworkClientState;
                stockLoading.StartLoading(true);
                _steam.SimulateInviteLookupFailureForSmoke();
                yield return null;
                if (stockHandler == null || stockHandler != NetworkConnectionHandler.instance ||
                    stockLoading == null || !stockLoading.IsLoading ||
                    PhotonNetwork.NetworkClientState != stockState ||
                    (bool)AccessTools.Field(typeof(NetworkConnectionHandler), "m_restarting")
                        .GetValue(stockHandler))
                {
                    FailSteamUiSmoke("A foreign invite lookup interrupted the stock loading screen.");
                    yield break;
                }
                WriteTrace("steam_ui_stock_loading_preserved", "invite_lookup_failure;scene_and_network_unchanged");
                stockHandler.NetworkRestart();
                yield return WaitForSteamSmokeMenu(stockHandler);
                if (!SteamSmokeMenuRestored(stockHandler))
                {
                    FailSteamUiSmoke("Stock loading fixture could not return to the menu.");
                    yield break;
                }
            }
            var page = MainMenuHandler.instance.MainMenu;
            Button online = page.GetComponentInChildren<CheckUserPrivilegeButton>(true)
                ?.GetComponent<Button>();
            if (online == null || !online.interactable)
            {
                FailSteamUiSmoke("Missing stock Online button.");
                yield break;
            }

            FindObjectOfType<SkipIntro>(true)?.Skip();
            page.Show();
            online.onClick.Invoke();
            yield return null;
            if (!_steamMenu.TryClickCreateLobbyForSmoke())
            {
                FailSteamUiSmoke("Stock Online button did not open the mod's Online page.");
                yield break;
            }
            WriteTrace("steam_ui_stock_online_verified", "clicked_native_online_and_create_lobby_buttons");

            double deadline = _clock.Elapsed.TotalSeconds + 45;
            while (_steam != null && !_steam.CanInvite && _clock.Elapsed.TotalSeconds < deadline)
                yield return null;
            if (_steam == null || !_steam.CanInvite)
            {
                WriteTrace("steam_ui_smoke_failed", SteamStatus);
                Application.Quit(2);
                yield break;
            }
            WriteTrace("steam_ui_smoke_ready", "lobby_created;host_photon_ready;invite_available;no_invites_sent");
            // The hold is limited to 0–120 s and defaults to 15 when missing or unparsable. For
            // example, "--rounds-p2p-steam-ui-hold=300" gives 120.
            float hold = float.TryParse(CommandLineValue("--rounds-p2p-steam-ui-hold="),
                out float requestedHold) ? Math.Max(0, Math.Min(120, requestedHold)) : 15;
            yield return new WaitForSecondsRealtime(hold);
            // Fakes a transport failure while the plugin owns match loading, then checks that the
            // menu came back and that the session, connection and lobby are all gone.
            if (verifyNetworkOwnership)
            {
                NetworkConnectionHandler stockHandler = NetworkConnectionHandler.instance;
                ShowMatchLoading();
                _steam.Fail("Synthetic transport failure while P2P owns match loading.");
                yield return WaitForSteamSmokeMenu(stockHandler);
                if (!SteamSmokeMenuRestored(stockHandler) || Active ||
                    PhotonNetwork.IsConnected || _steam.HasLobby)
                {
                    FailSteamUiSmoke("The failed P2P match load did not restore the menu.");
                    yield break;
                }
                WriteTrace("steam_ui_owned_loading_restored",
                    "match_load_failure;menu_restored;p2p_disconnected");
            }
            else LeaveSteamLobby();
            WriteTrace("steam_ui_smoke_complete", "lobby_and_host_cleaned");
            Application.Quit(0);
        }

        /// <summary>
        /// Waits up to 15 s without reporting the result; the caller checks SteamSmokeMenuRestored
        /// again afterwards.
        /// </summary>
        IEnumerator WaitForSteamSmokeMenu(NetworkConnectionHandler previous)
        {
            double deadline = _clock.Elapsed.TotalSeconds + 15;
            while (!SteamSmokeMenuRestored(previous) && _clock.Elapsed.TotalSeconds < deadline)
                yield return null;
        }

        /// <summary>
        /// The menu counts as restored only when a different handler instance exists, the ListMenu
        /// is initialized and no loading is in progress.
        /// </summary>
        static bool SteamSmokeMenuRestored(NetworkConnectionHandler previous)
        {
            return NetworkConnectionHandler.instance != null &&
                previous != NetworkConnectionHandler.instance && ListMenu.instance != null &&
                ListMenu.instance.IsInitialized && LoadingScreen.instance != null &&
                !LoadingScreen.instance.IsLoading;
        }

        void FailSteamUiSmoke(string reason)
        {
            WriteTrace("steam_ui_smoke_failed", reason);
            Application.Quit(2);
        }

        /// <summary>
        /// These numeric values are the first element of every lobby event payload, so they must
        /// match on both peers.
        /// </summary>
        enum LobbyMessage { Ready = 0, Return = 1, State = 2 }
    }
}
