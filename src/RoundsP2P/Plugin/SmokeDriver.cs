/*
 * Runs an automated two-player smoke test of the P2P plugin from inside the game. Harmony hooks
 * installed by Install inject delays, dropped network messages and offscreen collision cases, and
 * record what they see in this component's fields. Update polls room, lobby, card-pick, battle and
 * HUD state every frame and drives each stage, partly through coroutines. Static hooks find the
 * running driver through Plugin.Instance.GetComponent<SmokeDriver>(), so these instance fields are
 * the state shared between hooks, Update and coroutines. Command-line flags pick the scenario,
 * each check writes a trace line, and the process exits with code 0 on success or 2 on failure.
 */
using System.Collections;
using System.Collections.Generic;
using System.Reflection;
using ExitGames.Client.Photon;
using FriendlyFoe.Platform;
using HarmonyLib;
using InControl;
using Photon.Pun;
using Photon.Realtime;
using Steamworks;
using TMPro;
using UnityEngine;
using UnityEngine.UI;

namespace RoundsP2P.Plugin;

/// <summary>
/// Lives on the same GameObject as Plugin, since the static hooks reach it through
/// plugin.GetComponent&lt;SmokeDriver&gt;().
/// </summary>
internal sealed class SmokeDriver : MonoBehaviour
{
    /// <summary>
    /// Set once the local player has been created, so CreatePlayer runs only once per process.
    /// </summary>
    private bool _joined;
    /// <summary>
    /// Once true, Update returns at once. Failures set it, and so do stages that hand the final
    /// verification to a coroutine, so Update stops interfering.
    /// </summary>
    private bool _finished;
    /// <summary>
    /// Time of the last damage send. Update waits two seconds after it before running the battle
    /// checks and sending damage again.
    /// </summary>
    private float _lastDamage;
    /// <summary>
    /// Start time for the 300 second watchdog in Update.
    /// </summary>
    private float _started;
    /// <summary>
    /// Time of the last progress trace; Update emits one every 10 seconds.
    /// </summary>
    private float _lastReport;
    /// <summary>
    /// Starts at -1, which no packed score can equal, so the first observed score is always traced.
    /// </summary>
    private int _lastScore = -1;
    /// <summary>
    /// The scenario flags are read once, when the type initializes, from the process command line.
    /// They then gate both hook installation and per-frame behaviour.
    /// </summary>
    private static readonly bool TestHud =
        System.Array.IndexOf(System.Environment.GetCommandLineArgs(), "--rounds-p2p-hud-smoke") >= 0;
    private static readonly bool TestRematchTimeout =
        System.Array.IndexOf(System.Environment.GetCommandLineArgs(), "--rounds-p2p-rematch-timeout-smoke") >= 0;
    private static readonly bool TestLobby =
        System.Array.IndexOf(System.Environment.GetCommandLineArgs(), "--rounds-p2p-lobby-smoke") >= 0;
    private static readonly bool TestRematchReturn =
        System.Array.IndexOf(System.Environment.GetCommandLineArgs(), "--rounds-p2p-rematch-return-smoke") >= 0;
    /// <summary>
    /// The room size check runs once, on the first frame with two players in the room.
    /// </summary>
    private bool _capacityVerified;
    private bool _initialHudVerified;
    /// <summary>
    /// These two flags make the join-UI-closed trace fire once for the initial battle and once for
    /// the rematch battle.
    /// </summary>
    private bool _initialMenuVerified;
    private bool _rematchMenuVerified;
    /// <summary>
    /// Set by OnGameOver after a completed match in HUD or lobby runs. It stops further damage and
    /// enables counting in DelayRematchMapOnGuest.
    /// </summary>
    private bool _matchEnded;
    /// <summary>
    /// Set just before the rematch prompt is confirmed, so hooks that run during confirmation
    /// already treat the game as being in the rematch stage.
    /// </summary>
    private bool _rematchRequested;
    private int _rematchReadyDrops;
    /// <summary>
    /// True while a coroutine replays RPCA_LoadLevel itself, so the load prefixes let that call
    /// through instead of holding it again.
    /// </summary>
    private bool _replayingDelayedLoad;
    /// <summary>
    /// Counts rematch map load requests seen after match end. The HUD check requires exactly one.
    /// </summary>
    private int _rematchMapRequests;
    private int _cardPickNumber;
    /// <summary>
    /// A value of -1 means visibility has not yet been armed for the current card pick;
    /// OnCardPickStarted resets it to -1.
    /// </summary>
    private float _cardPickInjectedAt = -1f;
    private int _cardPickInjectionFrame;
    private string _cardPickStage = "initial";
    private bool _cardPickVisibilityVerified;
    /// <summary>
    /// Set when a card pick is armed. It makes VerifyBattleVisibility check that players came back
    /// on the map once the battle resumes.
    /// </summary>
    private bool _battleVisibilityPending;
    /// <summary>
    /// Temporary wall objects created for the offscreen collision case, and the collision
    /// components being counted. Both are emptied when the players become visible again.
    /// </summary>
    private readonly List<GameObject> _offscreenBlockers = new();
    private readonly HashSet<PlayerCollision> _offscreenCollisionChecks = new();
    private int _offscreenCollisionSteps;
    /// <summary>
    /// Reflection handles to private game fields: the spawned card list, the pick animation flag
    /// and the last collision position.
    /// </summary>
    private readonly FieldInfo _cards = AccessTools.Field(typeof(CardChoice), "spawnedCards");
    private readonly FieldInfo _pickingAnimation = AccessTools.Field(typeof(CardChoice), "isPlaying");
    private readonly FieldInfo _collisionLastPosition =
        AccessTools.Field(typeof(PlayerCollision), "lastPos");
    /// <summary>
    /// Lobby cycle whose ready click has been made, so each cycle's lobby is clicked only once.
    /// </summary>
    private int _lastReadyCycle = -1;
    private int _verifiedBattleCycle = -1;
    /// <summary>
    /// Time when the host was first seen ready alone; -1 means not waiting. The guest clicks only
    /// after 1.25 seconds of this.
    /// </summary>
    private float _hostReadyAt = -1f;
    /// <summary>
    /// Card names that OfferLobbySmokeCard forces: the first for lobby cycle 0, the second for
    /// later cycles. VerifyLobbyBattle checks for them.
    /// </summary>
    private const string DemonicPact = "Demonic pact";
    private const string Spray = "SPRAY";
    /// <summary>
    /// Nicknames set per role. VerifyLobbyAndReady acts only once the lobby rows show exactly these
    /// names.
    /// </summary>
    private const string SmokeHostName = "HostTester";
    private const string SmokeGuestName = "GuestTester";
    /// <summary>
    /// Room and local actor captured at the first lobby check. Later cycles must still match them,
    /// which proves the same room was kept.
    /// </summary>
    private Room _smokeRoom;
    private int _smokeActor;
    private bool _returnClicked;
    private bool _lobbyNicknameSet;
    /// <summary>
    /// Expected "host:guest" wins text in the lobby rows, updated by RememberLobbyVictory; for
    /// example "1:0" after a host win.
    /// </summary>
    private string _lobbySmokeScore = "0:0";
    /// <summary>
    /// Player custom property through which each peer publishes the ReadyStep it has reached in the
    /// ready-toggle exchange.
    /// </summary>
    private const string ReadyObservationKey = "r2p_smoke_ready_observation";
    /// <summary>
    /// Steps of the cycle 0 ready-toggle exchange, in order. The guest advances through them by
    /// clicking and the host by observing.
    /// </summary>
    private enum ReadyStep { Start, GuestReady, GuestUnready, RetriedReady, RetriedUnready, HostReady }
    private ReadyStep _readyStep = ReadyStep.Start;
    /// <summary>
    /// Every ready request the guest tried to send as (revision, ready), including rejected sends
    /// and retries, in send order.
    /// </summary>
    private readonly List<(int Revision, bool Ready)> _readyVoteAttempts = new();
    private bool _readyAckRejected;
    /// <summary>
    /// Map index parsed from the guest's stale rematch key in cycle 2; -1 until parsed.
    /// </summary>
    private int _scopedRematchMapId = -1;
    private int _rematchBattleVerifiedCycle = -1;
    /// <summary>
    /// Player custom property holding rematch-map readiness. The code compares its string values in
    /// the form "a:b:&lt;map id&gt;", for example "1:1:4".
    /// </summary>
    private const string RematchReadyKey = "bugfixes_rematch_map";
    /// <summary>
    /// Property the guest sets to the lobby cycle number once it has verified the first rematch;
    /// the host waits for it.
    /// </summary>
    private const string GuestRematchVerifiedKey = "r2p_smoke_guest_rematch_verified";
    /// <summary>
    /// These one-shot flags make each injected rejection happen only once, so the retry that
    /// follows can succeed.
    /// </summary>
    private bool _scoreSendRejected;
    private bool _guestReadyClearRejected;
    private bool _hasFreshRematchPick;

    /// <summary>
    /// Patches game, platform and network methods. The first five patches are always applied; the
    /// rest depend on the scenario flags, so hooks for other scenarios are never active.
    /// </summary>
    internal static void Install(Harmony harmony)
    {
        // Achievement calls on PlatformManager get a prefix that returns false, so Harmony skips
        // the original method and nothing is unlocked during tests.
        var skip = new HarmonyMethod(typeof(SmokeDriver), nameof(SuppressStats));
        foreach (var name in new[]
                 {
                     "UnlockAchievement", "ProgressAchievement", "ClearAchievementsProgress"
                 })
        {
            harmony.Patch(
                AccessTools.Method(typeof(PlatformManager), name),
                prefix: skip);
        }
        // Only public static Steam stats methods that return bool and have one of these names are
        // patched. SuppressSteamWrite makes each of them report failure without running.
        foreach (var method in typeof(SteamUserStats).GetMethods(
                     BindingFlags.Public | BindingFlags.Static))
        {
            if (method.ReturnType == typeof(bool) && (method.Name is "SetAchievement" or "SetStat" or
                    "UpdateAvgRateStat" or "ClearAchievement" or "ResetAllStats" or "StoreStats" or
                    "IndicateAchievementProgress"))
                harmony.Patch(method,
                    prefix: new HarmonyMethod(typeof(SmokeDriver), nameof(SuppressSteamWrite)));
        }
        // Postfix on GameOver decides whether the match ended with a legal five-round win.
        harmony.Patch(
            AccessTools.Method(typeof(GM_ArmsRace), nameof(GM_ArmsRace.GameOver)),
            postfix: new HarmonyMethod(typeof(SmokeDriver), nameof(OnGameOver)));
        // Postfix on StartPick resets per-pick verification state and runs the rematch pick
        // guards.
        harmony.Patch(
            AccessTools.Method(typeof(CardChoice), nameof(CardChoice.StartPick)),
            postfix: new HarmonyMethod(typeof(SmokeDriver), nameof(OnCardPickStarted)));
        // The prefix runs first among prefixes so the blocker wall exists before players are moved
        // offscreen. The postfix removes the wall when players are shown again.
        harmony.Patch(
            AccessTools.Method(typeof(PlayerManager), nameof(PlayerManager.SetPlayersVisible)),
            prefix: new HarmonyMethod(typeof(SmokeDriver), nameof(PrepareOffscreenCollision)) { priority = Priority.First },
            postfix: new HarmonyMethod(typeof(SmokeDriver), nameof(RemoveOffscreenCollision)));
        // Counts physics steps of the collision components under test, to prove the wall check
        // actually ran.
        harmony.Patch(
            AccessTools.Method(typeof(PlayerCollision), "FixedUpdate"),
            postfix: new HarmonyMethod(typeof(SmokeDriver), nameof(RecordOffscreenCollisionStep)));
        // Only the HUD and lobby scenarios inspect the rematch prompt.
        if (TestHud || TestLobby)
            harmony.Patch(
                AccessTools.Method(typeof(GM_ArmsRace), nameof(GM_ArmsRace.GameOverRematch)),
                postfix: new HarmonyMethod(typeof(SmokeDriver), nameof(OnRematchPrompt)));
        // In the HUD scenario, rematch map loads are counted and delayed on the guest.
        if (TestHud)
            harmony.Patch(
                AccessTools.Method(typeof(MapManager), nameof(MapManager.RPCA_LoadLevel),
                    new[] { typeof(string) }),
                prefix: new HarmonyMethod(typeof(SmokeDriver), nameof(DelayRematchMapOnGuest)));
        // In the lobby scenario the first offered card is forced, so the picked card is known in
        // advance.
        if (TestLobby)
            harmony.Patch(
                AccessTools.Method(typeof(CardChoice), nameof(CardChoice.GetRandomCard)),
                postfix: new HarmonyMethod(typeof(SmokeDriver), nameof(OfferLobbySmokeCard)));
        // Rematch-return and ready-toggle checks both prefix RaiseEvent, so the ready-toggle
        // checks are only installed when rematch-return is off.
        if (TestRematchReturn)
            InstallRematchReturnChecks(harmony);
        if (TestLobby && !TestRematchReturn)
            InstallReadyToggleChecks(harmony);
        // The timeout scenario fakes a successful readiness update that is never sent, to test the
        // rematch wait and its timeout path.
        if (TestRematchTimeout)
        {
            harmony.Patch(
                AccessTools.Method(typeof(Photon.Realtime.Player), nameof(Photon.Realtime.Player.SetCustomProperties),
                    new[] { typeof(ExitGames.Client.Photon.Hashtable), typeof(ExitGames.Client.Photon.Hashtable), typeof(WebFlags) }),
                prefix: new HarmonyMethod(typeof(SmokeDriver), nameof(DropRematchReady)));
        }
    }

    /// <summary>
    /// A prefix returning false makes Harmony skip the original method; the caller gets the default
    /// result.
    /// </summary>
    private static bool SuppressStats() => false;

    /// <summary>
    /// Forces the caller to see false, meaning the write failed, and skips the original Steam call.
    /// </summary>
    private static bool SuppressSteamWrite(ref bool __result)
    {
        __result = false;
        return false;
    }

    /// <summary>
    /// The optional mute flag silences audio before anything plays. The start time begins the
    /// watchdog window.
    /// </summary>
    private void Start()
    {
        if (System.Array.IndexOf(System.Environment.GetCommandLineArgs(), "--rounds-p2p-mute") >= 0)
            AudioListener.volume = 0f;
        _started = Time.realtimeSinceStartup;
        Plugin.Instance.WriteTrace("smoke_started", "steam_stat_writes_suppressed;normal_rules_2_points_5_rounds");
    }

    /// <summary>
    /// Main per-frame driver. Gate conditions return early until the room, game and loading state
    /// allow a step, then the card pick, score trace, menu and visibility checks, HUD checks and
    /// damage injection run in that order.
    /// </summary>
    private void Update()
    {
        if (_finished)
            return;
        var plugin = Plugin.Instance;
        if (plugin == null)
            return;
        // Hard 300 second limit for the whole run, measured in real time, so a stuck stage still
        // ends the process with code 2.
        if (Time.realtimeSinceStartup - _started > 300f)
        {
            plugin.WriteTrace("smoke_failed", "timeout");
            _finished = true;
            Application.Quit(2);
            return;
        }
        // Heartbeat trace every 10 seconds. Player count is -1 when PlayerManager does not exist
        // yet.
        if (Time.realtimeSinceStartup - _lastReport > 10f)
        {
            _lastReport = Time.realtimeSinceStartup;
            plugin.WriteTrace("smoke_progress",
                $"room={PhotonNetwork.InRoom};loading={(LoadingScreen.instance != null && LoadingScreen.instance.IsLoading)};players={(PlayerManager.instance == null ? -1 : PlayerManager.instance.players.Count)}");
        }
        if (!plugin.Active || !PhotonNetwork.InRoom)
            return;
        // The nickname is set as soon as the player is in a room, before the second player
        // arrives, so the lobby rows show the smoke names.
        if (TestLobby)
            SetLobbyNickname();
        if (PhotonNetwork.CurrentRoom.PlayerCount != 2)
            return;
        // While the lobby has not yet allowed a match, only the lobby and ready checks run.
        if (TestLobby && !plugin.MatchAllowed)
        {
            VerifyLobbyAndReady(plugin);
            return;
        }
        // The plugin is expected to cap the room at two players. Any other MaxPlayers value fails
        // the run once both players are in.
        if (!_capacityVerified)
        {
            if (PhotonNetwork.CurrentRoom.MaxPlayers != 2)
            {
                plugin.WriteTrace("smoke_failed", "wire_patch_did_not_enforce_max_players_2");
                _finished = true;
                Application.Quit(2);
                return;
            }
            _capacityVerified = true;
            plugin.WriteTrace("smoke_capacity_verified", "max_players=2");
        }
        var game = GM_ArmsRace.instance;
        var loading = LoadingScreen.instance;
        var manager = PlayerManager.instance;
        // Waits for the game mode object to be active and loading to finish; otherwise player and
        // card state is not usable yet.
        if (game == null || loading == null || manager == null || !game.gameObject.activeInHierarchy ||
            loading.IsLoading)
            return;
        // Non-lobby runs create the local player with no input device. The lobby scenario skips
        // this step.
        if (!_joined && !TestLobby)
        {
            _joined = true;
            PlayerAssigner.instance.CreatePlayer((InputDevice)null, false);
            plugin.WriteTrace("smoke_player_created", $"actor={PhotonNetwork.LocalPlayer.ActorNumber}");
        }
        var choice = CardChoice.instance;
        // Acts only while a picker is set and the private pick animation flag is false, so a card
        // is not picked before the pick screen is settled.
        if (choice != null && choice.IsPicking && choice.pickrID >= 0 &&
            !(bool)_pickingAnimation.GetValue(choice))
        {
            // After a rematch was requested, a pick while the prompt or its particles are still
            // visible fails the run.
            if (_rematchRequested && !RematchPromptClosed())
            {
                plugin.WriteTrace("smoke_failed", "rematch_prompt_visible_during_card_pick");
                _finished = true;
                Application.Quit(2);
                return;
            }
            // Visibility checks must pass before any card is picked. They return false for several
            // frames while they wait.
            if (!VerifyCardPickVisibility(plugin, manager, game))
                return;
            // Only the peer that owns the picking player picks. It takes the first spawned card
            // and clears pickrID, so the next frame does not pick a second time.
            var player = manager.players.Find(p => p.PlayerID == choice.pickrID);
            var cards = (List<GameObject>)_cards.GetValue(choice);
            if (player != null && player.data.view.IsMine && cards.Count > 0)
            {
                var playerId = choice.pickrID;
                choice.Pick(cards[0], false);
                choice.pickrID = -1;
                plugin.WriteTrace("smoke_card_picked", $"player={playerId}");
            }
        }
        // Packs the four counters into one number for change detection. For example, rounds 2:1
        // and points 1:0 give 2000 + 100 + 10 + 0 = 2110.
        var score = game.p1Rounds * 1000 + game.p2Rounds * 100 + game.p1Points * 10 + game.p2Points;
        if (score != _lastScore)
        {
            _lastScore = score;
            plugin.WriteTrace("smoke_score",
                $"rounds={game.p1Rounds}:{game.p2Rounds};points={game.p1Points}:{game.p2Points}");
        }
        // Everything below runs only during a battle, and no more often than once every two
        // seconds after a damage send.
        if (!GameManager.instance.battleOngoing || Time.realtimeSinceStartup - _lastDamage < 2f)
            return;
        // A missing main menu handler, or an open main or character menu, during battle fails the
        // run.
        var menu = MainMenuHandler.instance;
        if (menu == null || menu.isOpen || menu.CharacterSelect.IsOpen)
        {
            plugin.WriteTrace("smoke_failed", "join_or_character_menu_visible_during_battle");
            _finished = true;
            Application.Quit(2);
            return;
        }
        // Traces the closed join UI once for the initial battle and once more after a rematch.
        if (_rematchRequested ? !_rematchMenuVerified : !_initialMenuVerified)
        {
            if (_rematchRequested)
                _rematchMenuVerified = true;
            else
                _initialMenuVerified = true;
            plugin.WriteTrace("smoke_join_ui_closed", $"stage={(_rematchRequested ? "rematch" : "initial")}");
        }
        // Each ready-cycle and lobby check can hold the frame here until it passes or fails the
        // run.
        if (!VerifyBattleVisibility(plugin, manager))
            return;
        if (TestLobby && !VerifyLobbyBattle(plugin, game, manager))
            return;
        // The orange team is found from skin colours, not assumed to be team 0.
        var orangeTeamID = OrangeTeam();
        if (TestHud)
        {
            // In a HUD rematch the orange team must show one match win, and exactly one rematch
            // map request must have happened with the map entered. A coroutine then watches the
            // battle and ends the run.
            if (_rematchRequested)
            {
                if (!VerifyHud(orangeTeamID == 0 ? 1 : 0, orangeTeamID == 1 ? 1 : 0))
                    return;
                if (_rematchMapRequests != 1 || MapManager.instance.currentMap?.Map.hasEntered != true)
                {
                    plugin.WriteTrace("smoke_failed",
                        $"rematch_map_requests={_rematchMapRequests};expected=1;map_must_be_entered");
                    _finished = true;
                    Application.Quit(2);
                    return;
                }
                _finished = true;
                StartCoroutine(VerifyRematchStaysPlayable(plugin, game, MapManager.instance.currentMap));
                return;
            }
            // Before the first win, the HUD must show 0:0 and the ping placeholder.
            if (!_initialHudVerified)
            {
                if (!VerifyHud(0, 0))
                    return;
                _initialHudVerified = true;
                plugin.WriteTrace("smoke_initial_hud_verified", "orange=0;blue=0;ping_placeholder_visible");
            }
        }
        // The Steam failure scenario runs on the host only. It is injected in the middle of a live
        // battle, then a coroutine waits for the game to return to the menu.
        if (PhotonNetwork.IsMasterClient &&
            System.Array.IndexOf(System.Environment.GetCommandLineArgs(),
                "--rounds-p2p-steam-failure-smoke") >= 0)
        {
            _finished = true;
            plugin.WriteTrace("smoke_steam_failure_injected", "battle_was_ongoing");
            plugin.SimulateSteamFailureForSmoke();
            plugin.StartCoroutine(VerifyFailureRecovery(plugin));
            return;
        }
        // After a completed match, no more damage is sent while the rematch flow runs.
        if (_matchEnded)
            return;
        // HUD and lobby runs make the non-orange team lose, so orange wins; other runs make team 1
        // lose.
        var losingTeam = TestHud || TestLobby ? 1 - orangeTeamID : 1;
        // Each local, playing, alive player on the losing team takes lethal damage attributed to a
        // player from the other team. Each side therefore only damages players it owns.
        foreach (var player in manager.players)
        {
            if (player.TeamID != losingTeam || !player.data.view.IsMine || !player.data.isPlaying ||
                player.data.dead)
                continue;
            _lastDamage = Time.realtimeSinceStartup;
            var attacker = manager.players.Find(candidate => candidate.TeamID != losingTeam);
            if (attacker == null)
                continue;
            // An upward damage vector of 999999999 is meant to kill in one hit. The final true
            // argument is passed as given.
            player.data.healthHandler.CallTakeDamage(
                new Vector2(0f, 999999999f),
                player.transform.position,
                null,
                attacker,
                true);
            plugin.WriteTrace("smoke_damage_sent", $"losing_team={losingTeam}");
        }
    }

    /// <summary>
    /// Resets per-pick state, so VerifyCardPickVisibility arms again for each new pick. First it
    /// runs the guards for rematch picks in the timeout and rematch-return scenarios.
    /// </summary>
    private static void OnCardPickStarted()
    {
        var plugin = Plugin.Instance;
        var smoke = plugin?.GetComponent<SmokeDriver>();
        if (smoke == null || plugin?.Active != true)
            return;
        // In the timeout scenario the rematch must never reach a card pick.
        if (TestRematchTimeout && smoke._rematchRequested)
        {
            smoke.FailVisibility(plugin, "card_pick_started_without_rematch_map_readiness");
            return;
        }
        if (TestRematchReturn && !smoke.VerifyFreshReadinessBeforeRematchPick(plugin))
            return;
        smoke._cardPickNumber++;
        smoke._cardPickInjectedAt = -1f;
        smoke._cardPickVisibilityVerified = false;
    }

    /// <summary>
    /// Runs before players are hidden. For each local active player whose collision checks for
    /// passing through walls, it places a wide wall above the map and sets the last position on the
    /// map. A wall check during the teleport offscreen would then see a wall between the two
    /// positions.
    /// </summary>
    private static void PrepareOffscreenCollision(bool visible)
    {
        var plugin = Plugin.Instance;
        var smoke = plugin?.GetComponent<SmokeDriver>();
        if (visible || smoke == null || plugin?.Active != true)
            return;
        smoke.ClearOffscreenBlockers();
        foreach (var player in PlayerManager.instance.players)
        {
            var collision = player.GetComponent<PlayerCollision>();
            // Remote players, inactive players and collisions without the wall check are skipped.
            if (!player.data.view.IsMine || !player.gameObject.activeInHierarchy ||
                !collision.checkForGoThroughWall)
                continue;
            // Finds the lowest layer the collision mask includes. For example, mask value 0b1000
            // gives layer 3, so the blocker is on a layer the check actually hits.
            var layer = 0;
            while (layer < 32 && (collision.mask.value & (1 << layer)) == 0)
                layer++;
            // Reaching 32 means the mask is empty, so no blocker could be hit, and the run fails.
            if (layer == 32)
            {
                smoke.FailVisibility(plugin, "collision_mask_did_not_allow_regression_blocker");
                return;
            }
            // The wall is 1000 units wide and sits at y = 100, between the map and offscreen
            // positions, which AtExpectedPosition treats as above 100.
            var blocker = new GameObject("RoundsP2P.SmokeOffscreenBlocker") { layer = layer };
            blocker.transform.position = new Vector3(0f, 100f, 0f);
            blocker.AddComponent<BoxCollider2D>().size = new Vector2(1000f, 1f);
            smoke._offscreenBlockers.Add(blocker);
            // Player 0 gets a last position of x = -3 and others x = 3, both at y = 0 on the map.
            smoke._collisionLastPosition.SetValue(collision, new Vector2(player.PlayerID == 0 ? -3f : 3f, 0f));
            // Asks for zero frames of wall ignoring, so the wall check stays in effect for the
            // next step.
            collision.IgnoreWallForFrames(0);
            smoke._offscreenCollisionChecks.Add(collision);
        }
        // Syncs transforms so the new colliders are in the physics scene before the next physics
        // query.
        Physics2D.SyncTransforms();
        if (smoke._offscreenCollisionChecks.Count > 0)
            plugin.WriteTrace("smoke_offscreen_collision_injected",
                "overhead_wall;previous_position_on_map;local_collision_checks_enabled");
    }

    /// <summary>
    /// When players are shown again, the blockers are removed and the step count is cleared.
    /// </summary>
    private static void RemoveOffscreenCollision(bool visible)
    {
        if (visible)
            Plugin.Instance?.GetComponent<SmokeDriver>()?.ClearOffscreenBlockers();
    }

    /// <summary>
    /// Counts FixedUpdate runs of the collision components under test. VerifyCardPickVisibility
    /// needs at least two.
    /// </summary>
    private static void RecordOffscreenCollisionStep(PlayerCollision __instance)
    {
        var smoke = Plugin.Instance?.GetComponent<SmokeDriver>();
        if (smoke != null && smoke._offscreenCollisionChecks.Contains(__instance))
            smoke._offscreenCollisionSteps++;
    }

    /// <summary>
    /// Destroys any blockers that still exist and resets both the tracking set and the step count.
    /// </summary>
    private void ClearOffscreenBlockers()
    {
        foreach (var blocker in _offscreenBlockers)
        {
            if (blocker != null)
                Destroy(blocker);
        }
        _offscreenBlockers.Clear();
        _offscreenCollisionChecks.Clear();
        _offscreenCollisionSteps = 0;
    }

    /// <summary>
    /// Two phases per pick. The first call records the stage, time and frame and returns false.
    /// Later calls wait at least two frames and one real second, then require every player visual
    /// offscreen and, if a blocker was placed, at least two collision steps.
    /// </summary>
    private bool VerifyCardPickVisibility(Plugin plugin, PlayerManager manager, GM_ArmsRace game)
    {
        if (_cardPickVisibilityVerified)
            return true;
        if (_cardPickInjectedAt < 0f)
        {
            // The stage is "rematch" after a rematch request, "round" if any round has been won,
            // else "initial". It tags the traces of this pick and the battle that follows.
            _cardPickStage = _rematchRequested ? "rematch" :
                game.p1Rounds + game.p2Rounds > 0 ? "round" : "initial";
            _battleVisibilityPending = true;
            _cardPickInjectedAt = Time.realtimeSinceStartup;
            _cardPickInjectionFrame = Time.frameCount;
            return false;
        }
        // Both waits must pass. For example, a pick armed at frame 100 is first checked at frame
        // 102 and only once a second has passed.
        if (Time.frameCount < _cardPickInjectionFrame + 2 ||
            Time.realtimeSinceStartup - _cardPickInjectedAt < 1f)
            return false;
        foreach (var player in manager.players)
        {
            if (!PlayerVisualsAtExpectedPosition(player, true))
            {
                FailVisibility(plugin,
                    $"player_visual_or_ui_on_screen_during_card_pick;player={player.PlayerID}");
                return false;
            }
        }
        // If collisions were armed, fewer than two steps means the wall case never ran.
        if (_offscreenCollisionChecks.Count > 0)
        {
            if (_offscreenCollisionSteps < 2)
            {
                FailVisibility(plugin, "offscreen_collision_regression_did_not_run_fixed_updates");
                return false;
            }
            plugin.WriteTrace("smoke_offscreen_collision_verified",
                $"stage={_cardPickStage};fixed_updates={_offscreenCollisionSteps};teleport_not_cancelled_by_wall");
        }
        _cardPickVisibilityVerified = true;
        plugin.WriteTrace("smoke_card_visibility_verified",
            $"stage={_cardPickStage};pick={_cardPickNumber};players_visuals_guns_and_ui_offscreen");
        return true;
    }

    /// <summary>
    /// After each card pick, checks once that every player is back on the map. Until then it
    /// returns false and stops the battle steps in Update.
    /// </summary>
    private bool VerifyBattleVisibility(Plugin plugin, PlayerManager manager)
    {
        if (!_battleVisibilityPending)
            return true;
        // Round wins reset both players one FixedUpdate at a time. Wait for an
        // actual playable spawn before treating stock offscreen placement as
        // visually correct.
        if (manager.players.Exists(player => player.data.dead || !player.data.isPlaying))
            return false;
        foreach (var player in manager.players)
        {
            if (!PlayerVisualsAtExpectedPosition(player, false))
            {
                FailVisibility(plugin,
                    $"player_visual_or_ui_still_offscreen_in_battle;player={player.PlayerID}");
                return false;
            }
        }
        _battleVisibilityPending = false;
        plugin.WriteTrace("smoke_battle_visibility_verified",
            $"stage={_cardPickStage};players_visuals_guns_and_ui_back_on_map");
        return true;
    }

    /// <summary>
    /// Checks the player root and its gun. For each, it checks the root, every wobble-position
    /// child, every enabled active renderer and every active canvas renderer, including inactive
    /// children in the search, and stops at the first one out of place.
    /// </summary>
    private static bool PlayerVisualsAtExpectedPosition(Player player, bool offscreen)
    {
        foreach (var root in new[] { player.transform, player.data.weaponHandler.gun.transform })
        {
            if (!AtExpectedPosition(root, offscreen))
                return false;
            foreach (var wobbled in root.GetComponentsInChildren<PlayerWobblePosition>(true))
            {
                if (!AtExpectedPosition(wobbled.transform, offscreen))
                    return false;
            }
            foreach (var renderer in root.GetComponentsInChildren<Renderer>(true))
            {
                if (renderer.enabled && renderer.gameObject.activeInHierarchy &&
                    !AtExpectedPosition(renderer.transform, offscreen))
                    return false;
            }
            foreach (var renderer in root.GetComponentsInChildren<CanvasRenderer>(true))
            {
                if (renderer.gameObject.activeInHierarchy && !AtExpectedPosition(renderer.transform, offscreen))
                    return false;
            }
        }
        return true;
    }

    /// <summary>
    /// Offscreen means y above 100 and on-map means |y| below 100, so y of exactly 100 satisfies
    /// neither. Each miss traces the object, its parent and its y.
    /// </summary>
    private static bool AtExpectedPosition(Transform target, bool offscreen)
    {
        var result = offscreen ? target.position.y > 100f : Mathf.Abs(target.position.y) < 100f;
        if (!result)
        {
            Plugin.Instance?.WriteTrace("smoke_visibility_position",
                $"object={target.name};parent={target.parent?.name};y={target.position.y};expected_offscreen={offscreen}");
        }
        return result;
    }

    /// <summary>
    /// The shared failure exit, used by many checks besides visibility: it traces the detail, stops
    /// Update and exits with code 2.
    /// </summary>
    private void FailVisibility(Plugin plugin, string detail)
    {
        plugin.WriteTrace("smoke_failed", detail);
        _finished = true;
        Application.Quit(2);
    }

    /// <summary>
    /// A match counts as complete only when the round limit is 5 and the winning team has exactly 5
    /// rounds; anything else is traced as a failure.
    /// </summary>
    private static void OnGameOver(GM_ArmsRace __instance, int winningTeamID)
    {
        var plugin = Plugin.Instance;
        if (plugin == null || !plugin.SmokeEnabled || !plugin.Active)
            return;
        var completed = __instance.roundsToWinGame == 5 &&
                        ((winningTeamID == 0 && __instance.p1Rounds == 5) ||
                         (winningTeamID == 1 && __instance.p2Rounds == 5));
        plugin.WriteTrace(completed ? "smoke_match_complete" : "smoke_failed",
            $"winner={winningTeamID};rounds={__instance.p1Rounds}:{__instance.p2Rounds};limit={__instance.roundsToWinGame}");
        var smoke = plugin.GetComponent<SmokeDriver>();
        // Completed HUD and lobby matches continue into the rematch prompt. Every other outcome
        // quits after the default 5 second delay with code 0 or 2.
        if ((TestHud || TestLobby) && completed)
        {
            smoke._matchEnded = true;
            return;
        }
        smoke._finished = true;
        plugin.StartCoroutine(QuitAfterDelivery(completed ? 0 : 2));
    }

    /// <summary>
    /// The winner must be the orange team and the HUD must already show its new lobby win. That is
    /// one win, or in rematch-return runs the lobby cycle plus one.
    /// </summary>
    private static void OnRematchPrompt(int winningTeamID)
    {
        var plugin = Plugin.Instance;
        var smoke = plugin.GetComponent<SmokeDriver>();
        var expectedLobbyWins = TestRematchReturn ? plugin.LobbyCycle + 1 : 1;
        if (winningTeamID != OrangeTeam() ||
            !VerifyHud(winningTeamID == 0 ? expectedLobbyWins : 0,
                winningTeamID == 1 ? expectedLobbyWins : 0))
        {
            plugin.WriteTrace("smoke_failed", "orange_win_missing_before_rematch_vote");
            smoke._finished = true;
            Application.Quit(2);
            return;
        }
        // The lobby scenario remembers the win to check the lobby score text later.
        if (TestLobby)
            smoke.RememberLobbyVictory(plugin, winningTeamID, expectedLobbyWins);
        // The lobby smoke declines the first promotional prompt so the same
        // room returns to the normal ready-check lobby instead of resetting.
        if (TestLobby && !TestRematchReturn)
        {
            smoke.StartCoroutine(smoke.DeclineLobbyRematch(plugin));
            return;
        }
        smoke.StartCoroutine(smoke.AcceptRematch(plugin));
    }

    /// <summary>
    /// Waits 0.75 real seconds, then confirms the prompt through its private YES state and
    /// DonePicking. The prompt must be open before and closed afterwards.
    /// </summary>
    private System.Collections.IEnumerator AcceptRematch(Plugin plugin)
    {
        // Rounds starts the promotional countdown after this callback returns.
        // Allow it to leave SelectYesNo, then use the same stock confirmation.
        yield return new WaitForSecondsRealtime(0.75f);
        var handler = UIHandler.instance.popUpHandler;
        if (!handler.isPicking || RematchPromptClosed())
        {
            plugin.WriteTrace("smoke_failed", "rematch_prompt_did_not_open");
            _finished = true;
            Application.Quit(2);
            yield break;
        }
        // Set before confirming, so hooks triggered by the confirmation see the rematch stage.
        _rematchRequested = true;
        AccessTools.Field(typeof(PopUpHandler), "currentYesNo")
            .SetValue(handler, PopUpHandler.YesNo.YES);
        AccessTools.Method(typeof(PopUpHandler), "DonePicking").Invoke(handler, null);
        if (!RematchPromptClosed())
        {
            plugin.WriteTrace("smoke_failed", "rematch_prompt_stayed_visible_after_confirmation");
            _finished = true;
            Application.Quit(2);
            yield break;
        }
        plugin.WriteTrace("smoke_rematch_prompt_closed", "stock_confirmation_stopped_and_cleared_yes_no");
        // In the timeout scenario, the coroutine takes over and Update stops.
        if (TestRematchTimeout)
        {
            _finished = true;
            StartCoroutine(VerifyRematchTimeoutRecovery(plugin));
        }
    }

    // Drops the guest's rematch-map readiness update while reporting success,
    // reproducing the delayed-response case. The successful peer must not
    // enter the battle.
    private static bool DropRematchReady(Photon.Realtime.Player __instance, ExitGames.Client.Photon.Hashtable __0, ref bool __result)
    {
        // Only intercepts the guest's own local player after a rematch request, and only when the
        // update carries a non-null value under the rematch key. Other updates, including clears
        // with a null value, go through.
        var plugin = Plugin.Instance;
        var smoke = plugin?.GetComponent<SmokeDriver>();
        if (smoke == null || !smoke._rematchRequested || PhotonNetwork.IsMasterClient ||
            !ReferenceEquals(__instance, PhotonNetwork.LocalPlayer) ||
            !__0.TryGetValue(RematchReadyKey, out var proposal) || proposal == null)
            return true;
        smoke._rematchReadyDrops++;
        plugin.WriteTrace("smoke_rematch_ready_dropped",
            $"attempt={smoke._rematchReadyDrops};room_players={(PhotonNetwork.InRoom ? PhotonNetwork.CurrentRoom.PlayerCount : 0)}");
        // The caller is told the update succeeded, but the original method is skipped, so no
        // property is sent.
        __result = true;
        return false;
    }

    /// <summary>
    /// Watches for up to 60 seconds. Any battle or card pick fails the run. After 10 seconds with
    /// both players still in the room, the wait is marked verified. Success needs the game stopped,
    /// the menu open, Photon disconnected and the plugin inactive, all after that mark.
    /// </summary>
    private static IEnumerator VerifyRematchTimeoutRecovery(Plugin plugin)
    {
        const float waitSeconds = 10f;
        var started = Time.realtimeSinceStartup;
        var roomWaitVerified = false;
        while (Time.realtimeSinceStartup - started < 60f)
        {
            var elapsed = Time.realtimeSinceStartup - started;
            if (GameManager.instance?.battleOngoing == true ||
                CardChoice.instance?.IsPicking == true)
            {
                plugin.WriteTrace("smoke_failed", "rematch_progressed_without_map_readiness");
                Application.Quit(2);
                yield break;
            }
            if (!roomWaitVerified && elapsed >= waitSeconds && PhotonNetwork.InRoom &&
                PhotonNetwork.CurrentRoom.PlayerCount == 2)
            {
                roomWaitVerified = true;
                plugin.WriteTrace("smoke_rematch_wait_verified",
                    $"room_players=2;no_card_pick;elapsed_seconds={elapsed.ToString("F1", System.Globalization.CultureInfo.InvariantCulture)}");
            }
            if (GameManager.instance != null && !GameManager.instance.isPlaying)
            {
                var menu = MainMenuHandler.instance;
                if (menu?.isOpen == true && !PhotonNetwork.IsConnected && !plugin.Active)
                {
                    // A return to the menu before the 10 second in-room wait was seen fails, since
                    // the wait itself was not proven.
                    if (!roomWaitVerified)
                    {
                        plugin.WriteTrace("smoke_failed", "rematch_ended_before_connected_wait_was_verified");
                        Application.Quit(2);
                        yield break;
                    }
                    plugin.WriteTrace("smoke_rematch_timeout_complete",
                        "game_stopped;menu_restored;photon_disconnected;p2p_stopped");
                    yield return QuitAfterDelivery(0, 2f);
                    yield break;
                }
            }
            yield return null;
        }
        plugin.WriteTrace("smoke_failed", "rematch_readiness_timeout_did_not_restore_menu");
        Application.Quit(2);
    }

    /// <summary>
    /// Closed means not picking, neither side looping and no visible particle children on either
    /// side.
    /// </summary>
    private static bool RematchPromptClosed()
    {
        var popup = UIHandler.instance.popUpHandler;
        return !popup.isPicking && !popup.yesPart.loop && !popup.noPart.loop &&
            !HasVisiblePromptParticles(popup.yesPart) && !HasVisiblePromptParticles(popup.noPart);
    }

    /// <summary>
    /// Only the children of the emitter's first child are checked for active objects. An emitter
    /// with no children counts as not visible.
    /// </summary>
    private static bool HasVisiblePromptParticles(GeneralParticleSystem emitter)
    {
        if (emitter.transform.childCount == 0)
            return false;
        foreach (Transform child in emitter.transform.GetChild(0))
        {
            if (child.gameObject.activeInHierarchy)
                return true;
        }
        return false;
    }

    // Guest-only finite delay before the rematch map loads. The RPC is
    // replayed unchanged, so normal prompt cancellation/loading paths remain
    // intact.
    private static bool DelayRematchMapOnGuest(MapManager __instance, string sceneName)
    {
        var smoke = Plugin.Instance?.GetComponent<SmokeDriver>();
        // Counting starts only after a completed match and skips the replayed call. The host's
        // load runs at once; only the guest's load is deferred.
        if (smoke == null || !smoke._matchEnded || smoke._replayingDelayedLoad)
            return true;
        smoke._rematchMapRequests++;
        if (PhotonNetwork.IsMasterClient)
            return true;
        smoke.StartCoroutine(smoke.LoadDelayedRematchMap(__instance, sceneName));
        return false;
    }

    /// <summary>
    /// The same RPC is replayed after 2.5 real seconds. The finally block resets the replay flag
    /// even if loading throws.
    /// </summary>
    private System.Collections.IEnumerator LoadDelayedRematchMap(MapManager manager, string sceneName)
    {
        Plugin.Instance?.WriteTrace("smoke_delayed_rematch_map", "guest_waits_2.5_seconds_before_loading");
        yield return new WaitForSecondsRealtime(2.5f);
        _replayingDelayedLoad = true;
        try
        {
            manager.RPCA_LoadLevel(sceneName);
        }
        finally
        {
            _replayingDelayedLoad = false;
        }
    }

    /// <summary>
    /// Checks every frame for 3 real seconds that the battle stays running on the same loaded map,
    /// with two live players, the prompt closed and points and rounds at 0. After that, the HUD
    /// must show the given number of orange wins. With onVerified the caller continues; otherwise
    /// the run quits with 0 after 12 seconds.
    /// </summary>
    private static IEnumerator VerifyRematchStaysPlayable(
        Plugin plugin,
        GM_ArmsRace game,
        MapWrapper map,
        int wins = 1,
        System.Action onVerified = null)
    {
        var deadline = Time.realtimeSinceStartup + 3f;
        while (Time.realtimeSinceStartup < deadline)
        {
            var players = PlayerManager.instance.players;
            if (!GameManager.instance.battleOngoing || MapManager.instance.currentMap != map ||
                !map.Scene.isLoaded || players.Count != 2 ||
                players.Exists(player => player.data.dead || !player.data.isPlaying) ||
                !RematchPromptClosed() || game.p1Points != 0 || game.p2Points != 0 ||
                game.p1Rounds != 0 || game.p2Rounds != 0)
            {
                plugin.WriteTrace("smoke_failed", "rematch_battle_did_not_stay_playable");
                Application.Quit(2);
                yield break;
            }
            yield return null;
        }
        var orangeTeamID = OrangeTeam();
        if (!VerifyHud(orangeTeamID == 0 ? wins : 0, orangeTeamID == 1 ? wins : 0))
        {
            plugin.WriteTrace("smoke_failed", "rematch_lobby_score_changed_during_battle");
            Application.Quit(2);
            yield break;
        }
        plugin.WriteTrace("smoke_rematch_hud_verified",
            $"orange={wins};blue=0;rounds={game.p1Rounds}:{game.p2Rounds}");
        if (onVerified != null)
        {
            onVerified();
            yield break;
        }
        yield return QuitAfterDelivery(0, 12f);
    }

    /// <summary>
    /// Picks the team whose win text colour is redder, by red minus blue. For example, team 0 at
    /// (1, 0.5, 0) scores 1 and team 1 at (0.2, 0.4, 1) scores -0.8, so team 0 is orange; a tie
    /// gives team 1.
    /// </summary>
    private static int OrangeTeam()
    {
        var team0 = PlayerSkinBank.GetPlayerSkinColors(0).winText;
        var team1 = PlayerSkinBank.GetPlayerSkinColors(1).winText;
        return (team0.r - team0.b) > (team1.r - team1.b) ? 0 : 1;
    }

    /// <summary>
    /// Requires the active match HUD under the small round counter, both team win labels and the
    /// ping label with its placeholder text.
    /// </summary>
    private static bool VerifyHud(int team0, int team1)
    {
        var root = UIHandler.instance.roundCounterSmall.transform.Find("RoundsP2P.MatchHud");
        if (root == null || !root.gameObject.activeInHierarchy)
            return false;
        return VerifyLabel(root, "Team0MatchWins", team0.ToString()) &&
            VerifyLabel(root, "Team1MatchWins", team1.ToString()) &&
            VerifyLabel(root, "PeerPing", "Ping —");
    }

    /// <summary>
    /// The label must exist, be active and enabled, and show exactly the expected text.
    /// </summary>
    private static bool VerifyLabel(Transform hud, string name, string expected)
    {
        var label = hud.Find(name)?.GetComponent<TextMeshProUGUI>();
        if (label == null || !label.isActiveAndEnabled || label.text != expected)
            return false;
        // A direct text comparison can pass while the atlas lacks the visible
        // glyph. Validate the generated mesh as well.
        label.ForceMeshUpdate();
        // The rebuilt mesh must contain as many characters as the expected string.
        return label.textInfo.characterCount == expected.Length;
    }

    /// <summary>
    /// Waits in real time, so time scale changes in the game do not stretch the wait before exit.
    /// </summary>
    private static IEnumerator QuitAfterDelivery(int exitCode, float delay = 5f)
    {
        yield return new WaitForSecondsRealtime(delay);
        Application.Quit(exitCode);
    }

    /// <summary>
    /// The host waits up to 20 real seconds for the game to stop, the main menu to be active and
    /// Photon to disconnect, then exits with 0, or with 2 on timeout.
    /// </summary>
    private static IEnumerator VerifyFailureRecovery(Plugin plugin)
    {
        var deadline = Time.realtimeSinceStartup + 20f;
        while (Time.realtimeSinceStartup < deadline)
        {
            if (GameManager.instance != null && !GameManager.instance.isPlaying &&
                MainMenuHandler.instance != null && MainMenuHandler.instance.gameObject.activeInHierarchy &&
                !PhotonNetwork.IsConnected)
            {
                plugin.WriteTrace("smoke_failure_recovery_complete", "game_stopped;menu_restored;photon_disconnected");
                Application.Quit(0);
                yield break;
            }
            yield return null;
        }
        plugin.WriteTrace("smoke_failed", "steam_failure_did_not_restore_menu");
        Application.Quit(2);
    }

    /// <summary>
    /// Sets the role nickname once, host or guest by master client status, so the lobby rows can be
    /// matched by name.
    /// </summary>
    private void SetLobbyNickname()
    {
        if (_lobbyNicknameSet)
            return;
        PhotonNetwork.LocalPlayer.NickName =
            PhotonNetwork.IsMasterClient ? SmokeHostName : SmokeGuestName;
        _lobbyNicknameSet = true;
    }

    /// <summary>
    /// Drives one ready click per lobby cycle. Both rows must show the smoke nicknames, the same
    /// room and actor, the remembered score, no game running and no players. Then it runs the
    /// role-specific readiness rule and the centring check, and finally clicks ready and resets the
    /// per-match flags.
    /// </summary>
    private void VerifyLobbyAndReady(Plugin plugin)
    {
        if (_smokeRoom == null)
        {
            _smokeRoom = PhotonNetwork.CurrentRoom;
            _smokeActor = PhotonNetwork.LocalPlayer.ActorNumber;
        }
        var cycle = plugin.LobbyCycle;
        // Only cycle 0 of the plain lobby scenario runs the ready-toggle exchange. In that mode
        // the normal can-ready and interactable gates are left to VerifyReadyToggle.
        var verifyReset = cycle == 0 && !TestRematchReturn;
        if (_lastReadyCycle == cycle || !verifyReset && !plugin.CanReadyInLobby)
            return;
        var host = GameObject.Find("RoundsP2P.HostPlayer");
        var guest = GameObject.Find("RoundsP2P.GuestPlayer");
        // Host row, guest row and ready button are found by fixed object names; until all three
        // exist, the method waits.
        var ready = GameObject.Find("RoundsP2P.Готов")?.GetComponent<Button>();
        if (host == null || guest == null || ready == null || !verifyReset && !ready.interactable)
            return;
        var hostName = host.transform.Find("Nickname").GetComponent<TextMeshProUGUI>().text;
        var guestName = guest.transform.Find("Nickname").GetComponent<TextMeshProUGUI>().text;
        // The names must both match before any check runs, since the rows may still show older
        // names.
        if (hostName != SmokeHostName || guestName != SmokeGuestName)
            return;
        var hostWins = host.transform.Find("Wins").GetComponent<TextMeshProUGUI>().text;
        var guestWins = guest.transform.Find("Wins").GetComponent<TextMeshProUGUI>().text;
        // Any mismatch in room, actor, score text, game state or player count fails the run. For
        // example, wins "1" and "0" must equal the remembered "1:0".
        if (_smokeRoom != PhotonNetwork.CurrentRoom || _smokeActor != PhotonNetwork.LocalPlayer.ActorNumber ||
            hostWins + ":" + guestWins != _lobbySmokeScore || GameManager.instance.isPlaying ||
            PlayerManager.instance.players.Count != 0)
        {
            FailVisibility(plugin,
                $"invalid_lobby;cycle={cycle};host={hostName} {hostWins};guest={guestName} {guestWins}");
            return;
        }
        var hostReady = host.transform.Find("Ready").gameObject.activeSelf;
        var guestReady = guest.transform.Find("Ready").gameObject.activeSelf;
        if (verifyReset)
        {
            if (!VerifyReadyToggle(plugin, ready, hostReady, guestReady))
                return;
        }
        // The guest waits until the host alone has stayed ready for a while
        // without the match starting, then makes its single ready click.
        else if (!PhotonNetwork.IsMasterClient)
        {
            // The guest clicks only after seeing the host ready alone for 1.25 real seconds, which
            // shows that one ready player does not start the match.
            if (!hostReady || guestReady)
                return;
            if (_hostReadyAt < 0f)
                _hostReadyAt = Time.realtimeSinceStartup;
            if (Time.realtimeSinceStartup - _hostReadyAt < 1.25f)
                return;
            plugin.WriteTrace("smoke_lobby_single_ready_verified",
                $"cycle={cycle};score={_lobbySmokeScore};match_not_started");
            _hostReadyAt = -1f;
        }
        else if (hostReady || guestReady)
        {
            FailVisibility(plugin, $"lobby_readiness_not_reset;cycle={cycle}");
            return;
        }
        // Forces a canvas layout update, so the row rectangles are current before their screen
        // positions are measured.
        Canvas.ForceUpdateCanvases();
        if (!VerifyCenteredLobbyRow(plugin, host) || !VerifyCenteredLobbyRow(plugin, guest))
            return;
        // In rematch-return runs, every lobby after the first must also pass the rematch state
        // reset checks.
        if (TestRematchReturn && cycle > 0 && !VerifyRematchLobbyReset(plugin, cycle))
            return;
        // Records the cycle and clears match flags before clicking, so the next match's rematch
        // and card checks start fresh.
        _lastReadyCycle = cycle;
        _matchEnded = false;
        _rematchRequested = false;
        _cardPickVisibilityVerified = false;
        ready.onClick.Invoke();
        plugin.WriteTrace("smoke_lobby_ready_clicked",
            $"cycle={cycle};actor={_smokeActor};host={hostName} {hostWins};guest={guestName} {guestWins}");
    }

    /// <summary>
    /// Measures the row from the nickname's left edge to the ready marker's right edge, or to the
    /// wins text when the marker is hidden. The row must be fully on screen, with its centre within
    /// 3.5% of the screen width from the middle. At 1920 pixels the centre must lie between 892.8
    /// and 1027.2.
    /// </summary>
    private bool VerifyCenteredLobbyRow(Plugin plugin, GameObject row)
    {
        var nickname = row.transform.Find("Nickname").GetComponent<TextMeshProUGUI>();
        var nicknameRect = nickname.rectTransform;
        var readyRect = (RectTransform)row.transform.Find("Ready");
        var lastRect = readyRect.gameObject.activeSelf
            ? readyRect
            : (RectTransform)row.transform.Find("Wins");
        // Screen-space overlay (renderMode == ScreenSpaceOverlay) rejects
        // any camera. World/Camera-space canvases give an explicit one.
        var guiCanvas = nickname.canvas.rootCanvas;
        Camera guiCamera =
            guiCanvas.renderMode == RenderMode.ScreenSpaceOverlay
                ? null
                : guiCanvas.worldCamera ?? Camera.main;
        var left = RectTransformUtility.WorldToScreenPoint(guiCamera,
            nicknameRect.TransformPoint(new Vector3(nicknameRect.rect.xMin, 0f))).x;
        var right = RectTransformUtility.WorldToScreenPoint(guiCamera,
            lastRect.TransformPoint(new Vector3(lastRect.rect.xMax, 0f))).x;
        var center = (left + right) / 2f;
        var detail = $"row={row.name};left={left:F0};center={center:F0};right={right:F0};screen={Screen.width}";
        if (left < 0f || right > Screen.width ||
            Mathf.Abs(center - Screen.width / 2f) > Screen.width * 0.035f)
        {
            FailVisibility(plugin, $"lobby_row_off_center;{detail}");
            return false;
        }
        plugin.WriteTrace("smoke_lobby_center_verified", detail);
        return true;
    }

    /// <summary>
    /// Replaces only the first card of a pick, when none have spawned yet. Update picks cards[0],
    /// so this fixes which card is taken. If no card has the name, the random choice stays.
    /// </summary>
    private static void OfferLobbySmokeCard(
        CardChoice __instance,
        List<GameObject> ___spawnedCards,
        ref GameObject __result)
    {
        if (___spawnedCards.Count != 0)
            return;
        var name = Plugin.Instance?.LobbyCycle == 0 ? DemonicPact : Spray;
        var card = System.Array.Find(__instance.cards, candidate => candidate.name == name);
        if (card != null)
            __result = card.gameObject;
    }

    /// <summary>
    /// Returns true only when the lobby battle may go on to damage. In rematch-return runs after a
    /// rematch it hands over to VerifyScopedRematchBattle and returns false.
    /// </summary>
    private bool VerifyLobbyBattle(Plugin plugin, GM_ArmsRace game, PlayerManager manager)
    {
        var cycle = plugin.LobbyCycle;
        if (TestRematchReturn && _rematchRequested)
        {
            VerifyScopedRematchBattle(plugin, game, cycle);
            return false;
        }
        // Once per cycle, the new match must start clean: zero points and rounds, the expected
        // card on the local player, no first-cycle card after cycle 0, and auto-fire blocked
        // exactly in cycle 0. Cycle 2 also needs the HUD win count.
        if (_verifiedBattleCycle != cycle)
        {
            var local = manager.players.Find(candidate => candidate.IsLocal);
            var gun = local?.data.weaponHandler.gun;
            if (gun == null)
                return false;
            var expectedCard = cycle == 0 ? DemonicPact : Spray;
            var orangeTeamID = OrangeTeam();
            // Rematch-return runs expect the cycle number of orange wins; the plain lobby run
            // expects 1.
            var expectedWins = TestRematchReturn ? cycle : 1;
            if (cycle == 2)
            {
                if (!VerifyHud(orangeTeamID == 0 ? expectedWins : 0, orangeTeamID == 1 ? expectedWins : 0))
                    return false;
            }
            if (game.p1Points != 0 || game.p2Points != 0 || game.p1Rounds != 0 ||
                game.p2Rounds != 0 || !local.data.currentCards.Exists(
                    picked => picked.name == expectedCard) ||
                (cycle > 0 && local.data.currentCards.Exists(picked => picked.name == DemonicPact)) ||
                gun.dontAllowAutoFire != (cycle == 0))
            {
                FailVisibility(plugin,
                    $"lobby_match_not_clean;cycle={cycle};card={expectedCard};autofire_blocked={gun.dontAllowAutoFire}");
                return false;
            }
            _verifiedBattleCycle = cycle;
            plugin.WriteTrace("smoke_lobby_battle_verified",
                $"cycle={cycle};rounds=0:0;points=0:0;card={expectedCard};autofire_blocked={gun.dontAllowAutoFire}");
            // The plain lobby run ends after checking the cycle 2 battle, quitting with 0 after 6
            // seconds.
            if (!TestRematchReturn && cycle == 2)
            {
                _finished = true;
                plugin.WriteTrace("smoke_lobby_complete",
                    "same_room;ready_required;abort_kept_score;decline_kept_win;rounds_cards_and_effects_reset");
                StartCoroutine(QuitAfterDelivery(0, 6f));
                return false;
            }
        }
        // Return through Rounds' stock pause menu to prove the normal
        // battle-to-lobby path preserves the normalized score and reset state.
        if (!TestRematchReturn && cycle == 0 && game.p1Points + game.p2Points > 0)
        {
            if (!PhotonNetwork.IsMasterClient && !_returnClicked)
            {
                _returnClicked = true;
                if (ClickPauseReturn(plugin))
                    plugin.WriteTrace("smoke_lobby_pause_return_clicked", "guest");
            }
            return false;
        }
        return true;
    }

    /// <summary>
    /// Opens the escape menu if it is closed, then presses the return button found by its fixed
    /// object name. A missing or disabled button fails the run.
    /// </summary>
    private bool ClickPauseReturn(Plugin plugin)
    {
        if (!EscapeMenuHandler.isEscMenu)
            UnityEngine.Object.FindObjectOfType<EscapeMenuHandler>(true).ToggleEsc();
        var quit = GameObject.Find("RoundsP2P.Выйти в лобби")?.GetComponent<Button>();
        if (quit == null || !quit.interactable)
        {
            FailVisibility(plugin, "missing_return_to_lobby_pause_button");
            return false;
        }
        quit.onClick.Invoke();
        return true;
    }

    /// <summary>
    /// Maps the winning team to the lobby order host:guest. The win goes on the left when the
    /// winner's owner is the master client, so 2 wins for the guest gives "0:2".
    /// </summary>
    private void RememberLobbyVictory(Plugin plugin, int winningTeamID, int wins)
    {
        var winnerActor = PlayerManager.instance.players
            .Find(player => player.TeamID == winningTeamID).data.view.OwnerActorNr;
        _lobbySmokeScore = winnerActor == PhotonNetwork.MasterClient.ActorNumber
            ? $"{wins}:0"
            : $"0:{wins}";
        plugin.WriteTrace("smoke_lobby_win_before_vote", _lobbySmokeScore);
    }

    private IEnumerator DeclineLobbyRematch(Plugin plugin)
    {
        // The prompt's NO side returns the match to the lobby. Click it from
        // the host only so exactly one reset happens.
        if (!PhotonNetwork.IsMasterClient)
            yield break;
        // Waits 0.75 real seconds, as AcceptRematch does, so the prompt is in its pick state
        // before NO is set through the private field.
        yield return new WaitForSecondsRealtime(0.75f);
        var popup = UIHandler.instance.popUpHandler;
        AccessTools.Field(typeof(PopUpHandler), "currentYesNo")
            .SetValue(popup, PopUpHandler.YesNo.NO);
        AccessTools.Method(typeof(PopUpHandler), "DonePicking").Invoke(popup, null);
        plugin.WriteTrace("smoke_lobby_rematch_declined", "host");
    }

    /// <summary>
    /// Installed only for the plain lobby run's ready-toggle exchange.
    /// </summary>
    private static void InstallReadyToggleChecks(Harmony harmony)
    {
        harmony.Patch(
            AccessTools.Method(typeof(PhotonNetwork), nameof(PhotonNetwork.RaiseEvent),
                new[] { typeof(byte), typeof(object), typeof(RaiseEventOptions), typeof(SendOptions) }),
            prefix: new HarmonyMethod(typeof(SmokeDriver), nameof(RejectReadySends)));
    }

    /// <summary>
    /// Filters on event code 0xAB with an int[] body whose second element is 0. Returning false
    /// with a false result makes the send look failed to the caller, so its retry path runs.
    /// </summary>
    private static bool RejectReadySends(byte __0, object __1, ref bool __result)
    {
        const int setReady = 2;
        const int readyGeneration = 0;
        const int rejectedRevision = 5;
        if (__0 != 0xAB || __1 is not int[] message || message.Length < 2 || message[1] != readyGeneration)
            return true;
        var plugin = Plugin.Instance;
        var smoke = plugin?.GetComponent<SmokeDriver>();
        if (smoke == null)
            return true;
        if (PhotonNetwork.IsMasterClient)
        {
            // Drop only the first ACK for the guest's revision 5; its retries
            // must still confirm it.
            if (smoke._readyAckRejected || message[0] != setReady || message.Length != 7 ||
                message[2] != 2 || message[6] != rejectedRevision)
                return true;
            // The host drops this one message once and traces the guest revision it carried.
            smoke._readyAckRejected = true;
            plugin.WriteTrace("smoke_lobby_ready_ack_rejected",
                $"cycle=0;guest_revision={rejectedRevision}");
        }
        else
        {
            const int readyRequest = 0;
            // The guest filters request messages of length 4 with revision numbers 3 to 5.
            if (message[0] != readyRequest || message.Length != 4 || message[2] < 3 || message[2] > 5)
                return true;
            // The first guest requests are revisions 3 to 5: on, off, on.
            // Every attempt is recorded; only the first send of each is
            // rejected, so retries get through.
            var retried = smoke._readyVoteAttempts.Exists(vote => vote.Revision == message[2]);
            // Each attempt is recorded before the decision, so the list holds rejected sends and
            // retries in order. ExerciseGuestReadyToggle later checks it.
            smoke._readyVoteAttempts.Add((message[2], message[3] == 1));
            if (retried)
                return true;
            plugin.WriteTrace("smoke_lobby_ready_request_rejected",
                $"cycle=0;revision={message[2]};ready={message[3]}");
        }
        __result = false;
        return false;
    }

    /// <summary>
    /// A disabled button before the exchange starts just means wait; once started, it fails the
    /// run. The host must stay unready until the guest reaches its final step.
    /// </summary>
    private bool VerifyReadyToggle(Plugin plugin, Button ready, bool hostReady, bool guestReady)
    {
        if (!plugin.CanReadyInLobby || !ready.interactable)
        {
            if (_readyStep != ReadyStep.Start)
                FailVisibility(plugin, $"ready_button_disabled_before_start;stage={_readyStep}");
            return false;
        }
        if (hostReady && _readyStep != ReadyStep.HostReady)
        {
            FailVisibility(plugin, $"host_ready_before_guest_toggle_finished;stage={_readyStep}");
            return false;
        }
        return !PhotonNetwork.IsMasterClient
            ? ExerciseGuestReadyToggle(plugin, ready, hostReady, guestReady)
            : ObserveGuestReadyToggle(plugin, guestReady);
    }

    // The guest changes its own readiness, so the host observes each edge
    // and publishes what it saw.
    private bool ObserveGuestReadyToggle(Plugin plugin, bool guestReady)
    {
        switch (_readyStep)
        {
            case ReadyStep.Start when guestReady:
                TraceReadyMark(plugin, "guest_ready", guestReady);
                PublishReadyObservation(plugin, ReadyStep.GuestReady);
                _readyStep = ReadyStep.GuestUnready;
                break;
            case ReadyStep.GuestUnready when !guestReady:
                TraceReadyMark(plugin, "guest_unready", guestReady);
                PublishReadyObservation(plugin, ReadyStep.GuestUnready);
                _readyStep = ReadyStep.RetriedReady;
                break;
            case ReadyStep.RetriedReady when guestReady:
                // Reaching the retried ready state without the confirmation drop means the
                // rejection path was never tested.
                if (!_readyAckRejected)
                {
                    FailVisibility(plugin, "guest_ready_confirmation_rejection_not_exercised");
                    return false;
                }
                TraceReadyMark(plugin, "latest_vote_retried", guestReady);
                PublishReadyObservation(plugin, ReadyStep.RetriedReady);
                _readyStep = ReadyStep.RetriedUnready;
                break;
            case ReadyStep.RetriedUnready when !guestReady:
                if (PeerObserved(ReadyStep.RetriedUnready))
                {
                    TraceReadyMark(plugin, "guest_unready_after_retry", guestReady);
                    return true;
                }
                break;
        }
        return false;
    }

    /// <summary>
    /// The guest makes each click only after the host has published that it saw the previous edge.
    /// The two peers therefore move in lockstep through the ReadyStep order, and each returns false
    /// until its last step completes.
    /// </summary>
    private bool ExerciseGuestReadyToggle(Plugin plugin, Button ready, bool hostReady, bool guestReady)
    {
        switch (_readyStep)
        {
            // The step advances before the click, so a failed click does not repeat it on the next
            // frame.
            case ReadyStep.Start when !guestReady:
                _readyStep = ReadyStep.GuestReady;
                ClickReadyToggle(plugin, ready, true);
                break;
            case ReadyStep.GuestReady when guestReady && PeerObserved(ReadyStep.GuestReady):
                TraceReadyMark(plugin, "guest_ready", guestReady);
                _readyStep = ReadyStep.GuestUnready;
                ClickReadyToggle(plugin, ready, false);
                break;
            case ReadyStep.GuestUnready when !guestReady && PeerObserved(ReadyStep.GuestUnready):
                TraceReadyMark(plugin, "guest_unready", guestReady);
                _readyStep = ReadyStep.RetriedReady;
                // Toggle on, off, on at once so that only the newest vote
                // needs to be retried.
                if (ClickReadyToggle(plugin, ready, true) && ClickReadyToggle(plugin, ready, false))
                    ClickReadyToggle(plugin, ready, true);
                break;
            case ReadyStep.RetriedReady when guestReady && PeerObserved(ReadyStep.RetriedReady):
                // The first three attempts must be revisions 3 on, 4 off and 5 on, and every later
                // attempt must be a resend of 5 on. Fewer than four attempts means no retry
                // happened.
                if (_readyVoteAttempts.Count < 4 || _readyVoteAttempts[0] != (3, true) ||
                    _readyVoteAttempts[1] != (4, false) || _readyVoteAttempts[2] != (5, true) ||
                    _readyVoteAttempts.FindIndex(3, vote => vote != (5, true)) >= 0)
                {
                    FailVisibility(plugin, "latest_ready_vote_was_not_retried");
                    return false;
                }
                TraceReadyMark(plugin, "latest_vote_retried", guestReady);
                _readyStep = ReadyStep.RetriedUnready;
                ClickReadyToggle(plugin, ready, false);
                break;
            case ReadyStep.RetriedUnready when !guestReady:
                // Publish the final unready state before waiting for the
                // host's ready.
                TraceReadyMark(plugin, "guest_unready_after_retry", guestReady);
                PublishReadyObservation(plugin, ReadyStep.RetriedUnready);
                _readyStep = ReadyStep.HostReady;
                break;
            // After the exchange, the guest waits for the host to be ready alone for 1.25 real
            // seconds, then returns true so the caller makes its single ready click.
            case ReadyStep.HostReady:
                if (hostReady && !guestReady)
                {
                    if (_hostReadyAt < 0f) _hostReadyAt = Time.realtimeSinceStartup;
                    if (Time.realtimeSinceStartup - _hostReadyAt < 1.25f)
                        return false;
                    plugin.WriteTrace("smoke_lobby_single_ready_verified", "cycle=0;score=" + _lobbySmokeScore + ";match_not_started");
                    _hostReadyAt = -1f;
                    return true;
                }
                break;
        }
        return false;
    }

    /// <summary>
    /// True if any other player has published exactly this step number under the observation key.
    /// </summary>
    private static bool PeerObserved(ReadyStep step)
    {
        foreach (var peer in PhotonNetwork.PlayerListOthers)
        {
            if (peer.CustomProperties.TryGetValue(ReadyObservationKey, out var observed) &&
                observed is int rawStep && rawStep == (int)step)
            {
                return true;
            }
        }
        return false;
    }

    /// <summary>
    /// A rejected property update fails the run, since the peer would otherwise wait for ever.
    /// </summary>
    private void PublishReadyObservation(Plugin plugin, ReadyStep step)
    {
        var player = PhotonNetwork.LocalPlayer;
        var properties = new ExitGames.Client.Photon.Hashtable { { ReadyObservationKey, (int)step } };
        if (!player.SetCustomProperties(properties))
            FailVisibility(plugin, $"ready_toggle_observation_send_rejected;step={step}");
    }

    /// <summary>
    /// After each click, the plugin must already report the requested selection while the button
    /// stays usable, which means the toggle does not wait for an acknowledgement.
    /// </summary>
    private bool ClickReadyToggle(Plugin plugin, Button ready, bool selected)
    {
        ready.onClick.Invoke();
        if (plugin.LobbyReadySelected == selected && plugin.CanReadyInLobby && ready.interactable)
            return true;
        FailVisibility(plugin, $"ready_toggle_unavailable_before_ack;selected={selected}");
        return false;
    }

    private static void TraceReadyMark(Plugin plugin, string step, bool guestReady)
    {
        plugin.WriteTrace("smoke_lobby_ready_toggle_verified",
            $"{step};host=0;guest={(guestReady ? 1 : 0)}");
    }

    /// <summary>
    /// The rematch-return scenario holds the first vote, tracks the first reset, rejects one score
    /// message and one key clear, and picks and holds the cycle 2 rematch map.
    /// </summary>
    private static void InstallRematchReturnChecks(Harmony harmony)
    {
        harmony.Patch(
            AccessTools.Method(typeof(GM_ArmsRace), "RPCA_PlayAgain"),
            prefix: new HarmonyMethod(typeof(SmokeDriver), nameof(HoldFirstHostRematchVote)));
        harmony.Patch(
            AccessTools.Method(typeof(GM_ArmsRace), nameof(GM_ArmsRace.ResetMatch)),
            postfix: new HarmonyMethod(typeof(SmokeDriver), nameof(TrackFirstRematchReset)));
        harmony.Patch(
            AccessTools.Method(typeof(PhotonNetwork), nameof(PhotonNetwork.RaiseEvent),
                new[] { typeof(byte), typeof(object), typeof(RaiseEventOptions), typeof(SendOptions) }),
            prefix: new HarmonyMethod(typeof(SmokeDriver), nameof(RejectFirstSecondWinSnapshot)));
        harmony.Patch(
            AccessTools.Method(typeof(Photon.Realtime.Player), nameof(Photon.Realtime.Player.SetCustomProperties),
                new[] { typeof(ExitGames.Client.Photon.Hashtable), typeof(ExitGames.Client.Photon.Hashtable), typeof(WebFlags) }),
            prefix: new HarmonyMethod(typeof(SmokeDriver), nameof(RejectGuestReadyKeyClear)));
        harmony.Patch(
            AccessTools.Method(typeof(MapManager), nameof(MapManager.GetRandomMap)),
            postfix: new HarmonyMethod(typeof(SmokeDriver), nameof(ChooseScopedRematchMap)));
        harmony.Patch(
            AccessTools.Method(typeof(MapManager), nameof(MapManager.RPCA_LoadLevel),
                new[] { typeof(string) }),
            prefix: new HarmonyMethod(typeof(SmokeDriver), nameof(HoldScopedRematchMapOnGuest)));
    }

    /// <summary>
    /// On the guest during cycle 0, every RPCA_PlayAgain call is skipped and traced with the
    /// current generation. The guest therefore never resets for that rematch.
    /// </summary>
    private static bool HoldFirstHostRematchVote()
    {
        var plugin = Plugin.Instance;
        if (plugin == null || plugin.LobbyCycle != 0 || PhotonNetwork.IsMasterClient)
            return true;
        plugin.WriteTrace("smoke_rematch_vote_held",
            $"cycle=0;generation={BugfixesRematchGeneration()}");
        return false;
    }

    /// <summary>
    /// In cycle 0 only the host should reset; a reset on the guest fails the run because the held
    /// vote did not hold.
    /// </summary>
    private static void TrackFirstRematchReset()
    {
        var plugin = Plugin.Instance;
        if (plugin == null || plugin.LobbyCycle != 0)
            return;
        var smoke = plugin.GetComponent<SmokeDriver>();
        if (PhotonNetwork.IsMasterClient)
        {
            // The host leaves the first rematch through the pause menu just
            // after it starts.
            smoke.StartCoroutine(smoke.InterruptRematchStart(plugin));
            return;
        }
        smoke.FailVisibility(plugin, "guest_reset_before_first_rematch_return");
    }

    /// <summary>
    /// One frame after the reset, the first rematch must be at generation 1, playing but not yet in
    /// battle, before the host returns to the lobby through the pause menu.
    /// </summary>
    private IEnumerator InterruptRematchStart(Plugin plugin)
    {
        yield return null;
        var generation = BugfixesRematchGeneration();
        if (generation != 1 || !GameManager.instance.isPlaying || GameManager.instance.battleOngoing)
        {
            FailVisibility(plugin,
                $"first_rematch_not_starting;generation={generation}");
            yield break;
        }
        if (ClickPauseReturn(plugin))
            plugin.WriteTrace("smoke_rematch_start_return_clicked",
                "cycle=0;generation=1;host");
    }

    // Reject, once, the host's first score message showing two wins in total,
    // proving that a later snapshot is still accepted.
    private static bool RejectFirstSecondWinSnapshot(
        byte __0,
        object __1,
        ref bool __result)
    {
        var plugin = Plugin.Instance;
        // Only host sends with event code 0xAB and a 7-element int[] body whose first element is 2
        // and second is 1 are considered. Of those, only one whose fourth and fifth elements sum
        // to 2 is rejected.
        if (plugin == null || !PhotonNetwork.IsMasterClient || __0 != 0xAB ||
            __1 is not int[] message || message.Length != 7 || message[0] != 2 ||
            message[1] != 1 || message[3] + message[4] != 2)
            return true;
        var smoke = plugin.GetComponent<SmokeDriver>();
        if (smoke._scoreSendRejected)
            return true;
        smoke._scoreSendRejected = true;
        plugin.WriteTrace("smoke_rematch_score_send_rejected",
            "cycle=1;wins=2;once");
        __result = false;
        return false;
    }

    // Reject the guest's first clear of its rematch-map key in the third
    // lobby cycle, so the stale key survives.
    private static bool RejectGuestReadyKeyClear(
        Photon.Realtime.Player __instance,
        ExitGames.Client.Photon.Hashtable __0,
        ref bool __result)
    {
        var plugin = Plugin.Instance;
        // Only the guest's own local player in cycle 2 is intercepted, and only an update that
        // clears the key by setting it to null.
        if (plugin == null || plugin.LobbyCycle != 2 || PhotonNetwork.IsMasterClient ||
            !ReferenceEquals(__instance, PhotonNetwork.LocalPlayer) ||
            !__0.TryGetValue(RematchReadyKey, out var proposal) || proposal != null)
            return true;
        var smoke = plugin.GetComponent<SmokeDriver>();
        if (smoke._guestReadyClearRejected)
            return true;
        smoke._guestReadyClearRejected = true;
        plugin.WriteTrace("smoke_rematch_ready_clear_rejected",
            $"cycle=2;prior={PeerRematchReady(false)};once");
        __result = false;
        return false;
    }

    /// <summary>
    /// Each later lobby must show rematch generation 0. In cycle 2, the guest's stale key must
    /// start "1:1:" and end in a non-negative map index; for example "1:1:7" sets the scoped map to
    /// 7.
    /// </summary>
    private bool VerifyRematchLobbyReset(Plugin plugin, int cycle)
    {
        var generation = BugfixesRematchGeneration();
        if (generation != 0)
        {
            FailVisibility(plugin, $"rematch_generation_survived_lobby_reload;generation={generation}");
            return false;
        }
        plugin.WriteTrace("smoke_rematch_generation_reset",
            $"cycle={cycle};generation=0;same_room");
        if (cycle != 2)
            return true;
        var prior = PeerRematchReady(false);
        if (prior == null || !prior.StartsWith("1:1:", System.StringComparison.Ordinal) ||
            !int.TryParse(prior.Substring("1:1:".Length), out _scopedRematchMapId) ||
            _scopedRematchMapId < 0)
        {
            FailVisibility(plugin, $"stale_guest_rematch_key_missing;cycle=2;prior={prior}");
            return false;
        }
        plugin.WriteTrace("smoke_rematch_stale_key_retained", $"cycle=2;prior={prior}");
        return true;
    }

    /// <summary>
    /// Runs once per cycle when a rematch battle starts. It requires cycle 1 or 2, generation 1 and
    /// an entered map. Cycle 1 is verified before the host's return; cycle 2 must have seen fresh
    /// readiness before the pick and must reuse the scoped map, then expects three orange wins.
    /// </summary>
    private void VerifyScopedRematchBattle(Plugin plugin, GM_ArmsRace game, int cycle)
    {
        if (_rematchBattleVerifiedCycle == cycle)
            return;
        var map = MapManager.instance.currentMap;
        if ((cycle != 1 && cycle != 2) || BugfixesRematchGeneration() != 1 || map?.Map.hasEntered != true)
        {
            FailVisibility(plugin, "rematch_battle_started_without_fresh_generation");
            return;
        }
        _rematchBattleVerifiedCycle = cycle;
        if (cycle == 1)
        {
            // The first rematch is verified before the host returns to the
            // lobby.
            StartCoroutine(VerifyRematchBeforeReturn(plugin, game, map, cycle));
            return;
        }
        if (!_hasFreshRematchPick || MapManager.instance.currentLevelID != _scopedRematchMapId)
        {
            FailVisibility(plugin, "rematch_did_not_reuse_the_map_with_fresh_readiness");
            return;
        }
        _finished = true;
        StartCoroutine(VerifyRematchStaysPlayable(plugin, game, map, 3));
    }

    /// <summary>
    /// Both peers first check that the rematch stays playable with two orange wins. The guest then
    /// publishes its confirmation, retrying every 0.25 seconds until accepted. The host waits for
    /// it before returning. The loop stops after 15 seconds, or if the room or lobby cycle changes.
    /// </summary>
    private IEnumerator VerifyRematchBeforeReturn(
        Plugin plugin,
        GM_ArmsRace game,
        MapWrapper map,
        int cycle)
    {
        var room = PhotonNetwork.CurrentRoom;
        var isHost = PhotonNetwork.IsMasterClient;
        if (!isHost)
        {
            // The guest waits briefly; the host observes its verification
            // flag before returning.
            yield return new WaitForSecondsRealtime(1f);
        }
        bool verified = false;
        yield return VerifyRematchStaysPlayable(plugin, game, map, 2, () => verified = true);
        // If the playable check failed, it has already quit, so nothing more is done.
        if (!verified)
            yield break;
        var deadline = Time.realtimeSinceStartup + 15f;
        var confirmation = new ExitGames.Client.Photon.Hashtable
        {
            { GuestRematchVerifiedKey, cycle }
        };
        while (PhotonNetwork.InRoom && ReferenceEquals(room, PhotonNetwork.CurrentRoom) &&
               plugin.LobbyCycle == cycle && Time.realtimeSinceStartup < deadline)
        {
            if (isHost)
            {
                if (PeerRematchProperty(false, GuestRematchVerifiedKey) is int observedCycle &&
                    observedCycle == cycle)
                {
                    plugin.WriteTrace("smoke_rematch_guest_verification_observed",
                        $"cycle={cycle}");
                    ReturnWithPublishedRematchReady(plugin);
                    yield break;
                }
            }
            else if (PhotonNetwork.LocalPlayer.SetCustomProperties(confirmation))
            {
                plugin.WriteTrace("smoke_rematch_guest_verification_sent",
                    $"cycle={cycle}");
                yield break;
            }
            else
            {
                yield return new WaitForSecondsRealtime(0.25f);
                continue;
            }
            yield return null;
        }
        FailVisibility(plugin,
            $"rematch_guest_verification_{(isHost ? "not_observed" : "not_sent")};cycle={cycle}");
    }

    /// <summary>
    /// Both the guest's and the host's keys must equal "1:1:" plus the current level, for example
    /// "1:1:4" on level 4, before the host returns to the lobby.
    /// </summary>
    private void ReturnWithPublishedRematchReady(Plugin plugin)
    {
        var ready = $"1:1:{MapManager.instance.currentLevelID}";
        var localReady = PeerRematchReady(false);
        if (localReady != ready || PeerRematchReady(true) != ready)
        {
            FailVisibility(plugin,
                $"missing_rematch_ready_before_return;expected={ready};guest={localReady}");
            return;
        }
        if (ClickPauseReturn(plugin))
            plugin.WriteTrace("smoke_rematch_published_return_clicked",
                $"cycle=1;ready={ready};host");
    }

    /// <summary>
    /// Host only, in cycle 2. The rematch gets the scoped map, while the lobby battle before it is
    /// steered away from that map.
    /// </summary>
    private static void ChooseScopedRematchMap(MapManager __instance, ref string __result)
    {
        var plugin = Plugin.Instance;
        if (plugin == null || plugin.LobbyCycle != 2 || !PhotonNetwork.IsMasterClient)
            return;
        var smoke = plugin.GetComponent<SmokeDriver>();
        // The unsigned cast also catches -1, which becomes 4294967295 and so is never below the
        // level count.
        if ((uint)smoke._scopedRematchMapId >= __instance.levels.Length)
        {
            smoke.FailVisibility(plugin, "stale_readiness_map_is_not_available");
            return;
        }
        var scoped = __instance.levels[smoke._scopedRematchMapId];
        // The rematch picks the stale key's map; otherwise that map is
        // avoided so the lobby battle loads a different scene.
        if (smoke._rematchRequested)
            __result = scoped;
        else if (__result == scoped)
        {
            // Takes the first level that is neither the scoped map nor the current one. If none
            // exists, the result stays the scoped map.
            for (var i = 0; i < __instance.levels.Length; i++)
            {
                if (i != smoke._scopedRematchMapId && i != __instance.currentLevelID)
                {
                    __result = __instance.levels[i];
                    break;
                }
            }
        }
    }

    // Hold the guest's rematch map load until the host publishes fresh
    // readiness, proving the stale key alone does not start the battle.
    private static bool HoldScopedRematchMapOnGuest(MapManager __instance, string sceneName)
    {
        var plugin = Plugin.Instance;
        if (plugin == null || plugin.LobbyCycle != 2 || PhotonNetwork.IsMasterClient)
            return true;
        var smoke = plugin.GetComponent<SmokeDriver>();
        // Only rematch loads are held; the replayed call passes through.
        if (!smoke._rematchRequested || smoke._replayingDelayedLoad)
            return true;
        // The held load must be the scoped map coming from a different current level, otherwise
        // the run fails.
        if (sceneName != __instance.levels[smoke._scopedRematchMapId] ||
            __instance.currentLevelID == smoke._scopedRematchMapId)
        {
            smoke.FailVisibility(plugin,
                "the_next_rematch_must_load_the_same_map_from_a_different_scene");
            return false;
        }
        smoke.StartCoroutine(smoke.WaitWithStaleGuestReady(plugin, __instance, sceneName));
        return false;
    }

    /// <summary>
    /// Each frame for up to 15 seconds, there must be no card pick and no battle, and the guest's
    /// key must still be the stale value. Once the host's fresh key has been visible for 2 seconds,
    /// the held load is replayed.
    /// </summary>
    private IEnumerator WaitWithStaleGuestReady(Plugin plugin, MapManager manager, string sceneName)
    {
        var stale = $"1:1:{_scopedRematchMapId}";
        var fresh = $"2:1:{_scopedRematchMapId}";
        var deadline = Time.realtimeSinceStartup + 15f;
        var firstHostReady = -1f;
        while (Time.realtimeSinceStartup < deadline)
        {
            if (CardChoice.instance.IsPicking || GameManager.instance.battleOngoing ||
                PeerRematchReady(false) != stale)
            {
                FailVisibility(plugin,
                    "guest_map_wait_did_not_preserve_the_stale_key_with_no_card_picks");
                yield break;
            }
            if (PeerRematchReady(true) == fresh)
            {
                // Keep the stale key for two seconds after the host's fresh
                // key appears before loading the map.
                if (firstHostReady < 0f)
                    firstHostReady = Time.realtimeSinceStartup;
                else if (Time.realtimeSinceStartup - firstHostReady >= 2f)
                {
                    plugin.WriteTrace("smoke_rematch_stale_key_blocked",
                        $"prior={stale};host={fresh};same_map;no_picks");
                    _replayingDelayedLoad = true;
                    try { manager.RPCA_LoadLevel(sceneName); }
                    finally { _replayingDelayedLoad = false; }
                    yield break;
                }
            }
            yield return null;
        }
        FailVisibility(plugin,
            "host_did_not_publish_fresh_rematch_readiness_while_guest_map_was_held");
    }

    /// <summary>
    /// Checked at the first cycle 2 rematch pick: both peers' keys must already be fresh, "2:1:"
    /// plus the scoped map index.
    /// </summary>
    private bool VerifyFreshReadinessBeforeRematchPick(Plugin plugin)
    {
        if (plugin.LobbyCycle != 2 || !_rematchRequested || _hasFreshRematchPick)
            return true;
        var expected = $"2:1:{_scopedRematchMapId}";
        if (PeerRematchReady(true) != expected || PeerRematchReady(false) != expected)
        {
            FailVisibility(plugin,
                $"card_pick_started_from_stale_rematch_readiness;expected={expected}");
            return false;
        }
        _hasFreshRematchPick = true;
        plugin.WriteTrace("smoke_rematch_fresh_readiness_before_pick",
            $"ready={expected};both");
        return true;
    }

    /// <summary>
    /// Returns the peer's readiness value as a string, or null when it is missing or not a string.
    /// </summary>
    private static string PeerRematchReady(bool isHost)
    {
        return PeerRematchProperty(isHost, RematchReadyKey) as string;
    }

    /// <summary>
    /// Returns the property of the first room player whose master status equals isHost, or null if
    /// that player lacks the key. The comparison parses as (ActorNumber == masterActor) == isHost.
    /// </summary>
    private static object PeerRematchProperty(bool isHost, string key)
    {
        var masterActor = PhotonNetwork.MasterClient.ActorNumber;
        foreach (var player in PhotonNetwork.CurrentRoom.Players.Values)
        {
            if (player.ActorNumber == masterActor == isHost)
                return player.CustomProperties.TryGetValue(key, out var value) ? value : null;
        }
        return null;
    }

    // Read-only reflection over the Bugfixes plugin's rematch protocol
    // generation number.
    private static int BugfixesRematchGeneration()
    {
        // Follows the other plugin's static Instance to its private _rematchProtocol field, then
        // reads that object's Number property as an int.
        var type = AccessTools.TypeByName("RoundsBugfixes.Plugin.Plugin");
        var instance = AccessTools.Property(type, "Instance").GetValue(null);
        var protocol = AccessTools.Field(type, "_rematchProtocol");
        var number = AccessTools.Property(protocol.FieldType, "Number");
        return (int)number.GetValue(protocol.GetValue(instance));
    }
}
