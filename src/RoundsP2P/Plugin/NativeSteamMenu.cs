/*
 * Adds two pages to the game's list-based main menu: an online page with a status line and Create
 * and Back buttons, and a lobby page with host and guest rows, a connection status line, and
 * Ready, Invite and Leave buttons. The pages are built by cloning the stock main menu's grid and
 * one of its buttons, then removing the game's behaviours from the copies. EnsurePages builds them
 * on demand and rebuilds them when the main menu page changes. OpenOnline and ShowLobby bring a
 * page up, Refresh copies the plugin's state into labels and buttons, and button clicks call the
 * plugin and then move between pages. A return-to-lobby button is added to the pause menu, a
 * locale handler relabels the buttons, and Dispose removes everything built here.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text;
using HarmonyLib;
using TMPro;
using UnityEngine;
using UnityEngine.Events;
using UnityEngine.EventSystems;
using UnityEngine.Localization;
using UnityEngine.Localization.Settings;
using UnityEngine.UI;

namespace RoundsP2P.Plugin;

internal sealed class NativeSteamMenu : IDisposable
{
    private readonly Plugin _plugin;
    /// <summary>
    /// The main menu page the current pages were cloned from. EnsurePages compares it with the live
    /// MainMenu to decide whether to rebuild.
    /// </summary>
    private ListMenuPage _sourcePage;
    private ListMenuPage _onlinePage;
    private ListMenuPage _lobbyPage;
    private Button _createButton;
    private Button _backButton;
    private Button _inviteButton;
    private Button _readyButton;
    private Button _leaveButton;
    private Button _returnButton;
    /// <summary>
    /// Last text written to the ready button. RefreshReadyLabel uses it to skip SetLabel when
    /// nothing changed, and DestroyPages clears it so a rebuilt button gets labelled.
    /// </summary>
    private string _shownReadyLabel;
    private TextMeshProUGUI _onlineStatus;
    private TextMeshProUGUI _lobbyStatus;
    private GameObject _lobbyStatusRow;
    private PlayerRow _hostRow;
    private PlayerRow _guestRow;

    internal NativeSteamMenu(Plugin plugin)
    {
        _plugin = plugin ?? throw new ArgumentNullException(nameof(plugin));
        // Subscribed to a static event, so Dispose must remove this handler. Otherwise locale
        // changes keep calling into this instance after its objects are destroyed.
        LocalizationSettings.SelectedLocaleChanged += OnLocaleChanged;
    }

    internal void OpenOnline()
    {
        // Throws while the main menu is still loading, so the caller gets an exception rather than
        // a silent no-op.
        EnsurePages();
        // The true argument also finds an inactive intro object. The null-conditional call makes
        // this do nothing when there is no intro.
        UnityEngine.Object.FindObjectOfType<SkipIntro>(true)?.Skip();
        MainMenuHandler.instance.Open();
        ListMenu.instance.Unfocus = false;
        // An existing lobby sends the player straight to the lobby page instead of the online
        // page.
        Open(_plugin.HasSteamLobby ? _lobbyPage : _onlinePage);
        // Must follow Open, because Refresh updates the lobby rows only while the lobby page
        // reports IsOpen.
        Refresh();
    }

    internal void ShowLobby()
    {
        EnsurePages();
        MainMenuHandler.instance.Open();
        ListMenu.instance.Unfocus = false;
        Open(_lobbyPage);
        Refresh();
    }

    internal void Refresh()
    {
        // Returns quietly until EnsurePages has built both pages, so it can be called before any
        // menu was opened.
        if (_onlinePage == null || _lobbyPage == null) return;

        var status = _plugin.SteamStatus ?? string.Empty;
        // Comparing first avoids rewriting the TextMeshPro text when the status has not changed.
        if (_onlineStatus != null && _onlineStatus.text != status)
            _onlineStatus.text = status;
        // Creating a lobby stays disabled while one already exists.
        if (_createButton != null) _createButton.interactable = !_plugin.HasSteamLobby;

        if (!_lobbyPage.IsOpen) return;
        // true asks for the host and false for the guest. A row hides itself when the player has
        // no nickname.
        _hostRow?.Refresh(_plugin.LobbyPlayer(true));
        _guestRow?.Refresh(_plugin.LobbyPlayer(false));
        if (_lobbyStatus != null)
        {
            var connection = _plugin.LobbyConnectionStatus;
            if (_lobbyStatus.text != connection) _lobbyStatus.text = connection;
            // An empty connection string hides the whole status row rather than leaving a blank
            // row.
            _lobbyStatusRow?.SetActive(connection.Length != 0);
        }
        if (_inviteButton != null) _inviteButton.interactable = _plugin.CanInviteSteamFriend;
        if (_readyButton != null)
        {
            _readyButton.interactable = _plugin.CanReadyInLobby;
            RefreshReadyLabel();
        }
    }

    internal void CloseForMatch()
    {
        CloseOwnedTopPages();
    }

    /// <summary>
    /// Hides the button when returning is not allowed. Otherwise it creates the button once by
    /// cloning a button from the pause menu's page. If no template is found it returns without
    /// creating anything, and the next call tries again.
    /// </summary>
    internal void RefreshPause(EscapeMenuHandler menu, bool canReturn)
    {
        if (!canReturn)
        {
            if (_returnButton != null) _returnButton.gameObject.SetActive(false);
            return;
        }

        if (_returnButton == null)
        {
            // The pause menu's page is read through reflection from the private m_pageToOpen
            // field.
            var field = AccessTools.Field(typeof(EscapeMenuHandler), "m_pageToOpen");
            var template = FindButtonTemplate((ListMenuPage)field.GetValue(menu));
            if (template == null) return;
            _returnButton = CreateButton(template, template.transform.parent, "Выйти в лобби", "Return to lobby",
                _plugin.RequestLobbyReturn);
            // Places the new button directly after the button it was cloned from.
            _returnButton.transform.SetSiblingIndex(template.transform.GetSiblingIndex() + 1);
        }
        _returnButton.gameObject.SetActive(true);
    }

    /// <summary>
    /// Clicks Create only when the online page is on top of the menu stack and the button is
    /// active, enabled and interactable. Otherwise it returns false and does nothing.
    /// </summary>
    internal bool TryClickCreateLobbyForSmoke()
    {
        if (_onlinePage == null || !IsTop(_onlinePage) || _createButton == null ||
            !_createButton.isActiveAndEnabled || !_createButton.interactable)
            return false;

        _createButton.onClick.Invoke();
        return true;
    }

    /// <summary>
    /// Rebuilds only when a page is missing or MainMenu now refers to a different page than the one
    /// cloned. If anything throws during the build, the partly built pages are destroyed and the
    /// exception is rethrown, so the next call starts from a clean state.
    /// </summary>
    private void EnsurePages()
    {
        var handler = MainMenuHandler.instance;
        if (handler == null || handler.MainMenu == null || ListMenu.instance == null)
            throw new InvalidOperationException(SteamMenuText.Translate("Главное меню ещё загружается.",
                "The main menu is still loading."));

        if (_onlinePage != null && _lobbyPage != null && _sourcePage == handler.MainMenu) return;

        DestroyPages();
        _sourcePage = handler.MainMenu;
        var buttonTemplate = FindButtonTemplate(_sourcePage);
        if (buttonTemplate == null)
            throw new InvalidOperationException(SteamMenuText.Translate("Не удалось подготовить меню онлайн-игры.",
                "Could not prepare the online menu."));

        try
        {
            _onlinePage = CreatePage("RoundsP2P.Online", _sourcePage, out var onlineGrid);
            _onlineStatus = CreateStatus(buttonTemplate, onlineGrid, "OnlineStatus", out _);
            _createButton = CreateButton(buttonTemplate, onlineGrid, "Создать лобби", "Create lobby", () =>
            {
                _plugin.CreateSteamLobby();
                ShowLobby();
            });
            _backButton = CreateButton(buttonTemplate, onlineGrid, "Назад", "Back", () => ListMenu.instance.CloseTopPage());
            // The first button passed to FinishPage is the one the page selects when opened.
            FinishPage(_onlinePage, _createButton);

            _lobbyPage = CreatePage("RoundsP2P.Lobby", _sourcePage, out var lobbyGrid);
            _hostRow = CreatePlayerRow(buttonTemplate, lobbyGrid, "RoundsP2P.HostPlayer");
            _guestRow = CreatePlayerRow(buttonTemplate, lobbyGrid, "RoundsP2P.GuestPlayer");
            _lobbyStatus = CreateStatus(buttonTemplate, lobbyGrid, "LobbyStatus", out _lobbyStatusRow);
            _readyButton = CreateButton(buttonTemplate, lobbyGrid, "Готов", "Ready", _plugin.ReadyInLobby);
            _inviteButton = CreateButton(buttonTemplate, lobbyGrid, "Пригласить друга", "Invite friend", _plugin.InviteSteamFriend);
            _leaveButton = CreateButton(buttonTemplate, lobbyGrid, "Покинуть лобби", "Leave lobby", () =>
            {
                _plugin.LeaveSteamLobby();
                // Closes this class's pages before reopening. OpenOnline then picks the lobby or
                // online page from HasSteamLobby as it stands after leaving.
                CloseOwnedTopPages();
                OpenOnline();
            });
            FinishPage(_lobbyPage, _readyButton);
        }
        catch
        {
            DestroyPages();
            throw;
        }
    }

    /// <summary>
    /// Picks the first button that has a ListMenuButton and a TextMeshPro label, preferring one
    /// without privilege-check, quit or options components. For example, if the first candidate is
    /// Quit and the second is plain, the second is returned. If every candidate is special, the
    /// first is returned, and null if none qualify.
    /// </summary>
    private static Button FindButtonTemplate(ListMenuPage page)
    {
        Button fallback = null;
        foreach (var button in page.GetComponentsInChildren<Button>(true))
        {
            if (button.GetComponent<ListMenuButton>() == null ||
                button.GetComponentInChildren<TextMeshProUGUI>(true) == null) continue;
            fallback ??= button;
            if (button.GetComponent<CheckUserPrivilegeButton>() == null &&
                button.GetComponent<QuitButton>() == null &&
                button.GetComponent<OptionsButton>() == null) return button;
        }
        return fallback;
    }

    /// <summary>
    /// Precondition: the source page's first child is its button grid. The new root becomes a
    /// sibling of the source with the same transform, and the cloned grid is emptied and stripped
    /// of game behaviours.
    /// </summary>
    private static ListMenuPage CreatePage(string name, ListMenuPage source, out Transform grid)
    {
        if (source.transform.childCount == 0)
            throw new InvalidOperationException(SteamMenuText.Translate(
                "Штатная страница меню не содержит список кнопок.", "The stock menu page is missing its button list."));

        var root = new GameObject(name, typeof(RectTransform));
        // Kept inactive so the ListMenuPage added below does not run Awake until FinishPage
        // activates the page.
        root.SetActive(false);
        root.transform.SetParent(source.transform.parent, false);
        CopyTransform(source.transform, root.transform);

        var nativeGrid = UnityEngine.Object.Instantiate(source.transform.GetChild(0).gameObject, root.transform, false);
        nativeGrid.name = "Grid";
        grid = nativeGrid.transform;
        while (grid.childCount > 0) UnityEngine.Object.DestroyImmediate(grid.GetChild(0).gameObject);
        StripGameActions(nativeGrid);

        var layout = nativeGrid.GetComponent<VerticalLayoutGroup>();
        // If the clone has no vertical layout, other layout groups are removed first so only the
        // new vertical group arranges the rows.
        if (layout == null)
        {
            foreach (var old in nativeGrid.GetComponents<LayoutGroup>())
                UnityEngine.Object.DestroyImmediate(old);
            layout = nativeGrid.AddComponent<VerticalLayoutGroup>();
            layout.spacing = 12;
            layout.childAlignment = TextAnchor.UpperLeft;
        }
        // Rows fill the grid's width, and their heights come from each row's LayoutElement rather
        // than being stretched.
        layout.childControlHeight = true;
        layout.childControlWidth = true;
        layout.childForceExpandHeight = false;
        layout.childForceExpandWidth = true;

        var page = root.AddComponent<ListMenuPage>();
        page.barHeight = source.barHeight;
        return page;
    }

    private static void CopyTransform(Transform source, Transform target)
    {
        target.localPosition = source.localPosition;
        target.localRotation = source.localRotation;
        target.localScale = source.localScale;
        if (source is RectTransform sourceRect && target is RectTransform targetRect)
        {
            targetRect.anchorMin = sourceRect.anchorMin;
            targetRect.anchorMax = sourceRect.anchorMax;
            targetRect.pivot = sourceRect.pivot;
            targetRect.sizeDelta = sourceRect.sizeDelta;
            targetRect.anchoredPosition3D = sourceRect.anchoredPosition3D;
        }
    }

    /// <summary>
    /// The clone gets a fresh onClick on itself and on any nested button, so no listener from the
    /// template fires. The object name is prefixed with the Russian label. Height is at least 80,
    /// or the template's height if larger: a 60-unit template gives 80, a 100-unit one gives 100.
    /// </summary>
    private static Button CreateButton(Button template, Transform parent, string russian, string english, UnityAction action)
    {
        var go = UnityEngine.Object.Instantiate(template.gameObject, parent, false);
        go.name = "RoundsP2P." + russian;
        StripGameActions(go, preserveMenuStyle: true);
        var button = go.GetComponent<Button>();
        button.onClick = new Button.ButtonClickedEvent();
        button.onClick.AddListener(action);
        // Automatic navigation lets keyboard and controller focus move between the cloned buttons.
        button.navigation = new Navigation { mode = Navigation.Mode.Automatic };
        foreach (var innerButton in go.GetComponentsInChildren<Button>(true))
            if (innerButton != button) innerButton.onClick = new Button.ButtonClickedEvent();
        SetLabel(go, SteamMenuText.Translate(russian, english));
        var layout = go.GetComponent<LayoutElement>() ?? go.AddComponent<LayoutElement>();
        layout.minHeight = 80;
        layout.preferredHeight = Math.Max(80, template.GetComponent<RectTransform>().rect.height);
        layout.flexibleHeight = 0;
        go.SetActive(true);
        return button;
    }

    /// <summary>
    /// Takes the button's look but removes its Button and ListMenuButton components and all raycast
    /// targets, so the status line can be neither clicked nor selected. The root is returned
    /// through the out parameter so callers can hide the row.
    /// </summary>
    private static TextMeshProUGUI CreateStatus(Button template, Transform parent, string name, out GameObject root)
    {
        var go = UnityEngine.Object.Instantiate(template.gameObject, parent, false);
        root = go;
        go.name = "RoundsP2P." + name;
        StripGameActions(go, preserveMenuStyle: true);
        foreach (var button in go.GetComponentsInChildren<Button>(true)) UnityEngine.Object.DestroyImmediate(button);
        foreach (var item in go.GetComponentsInChildren<ListMenuButton>(true)) UnityEngine.Object.DestroyImmediate(item);
        SetLabel(go, string.Empty);
        var label = go.GetComponentInChildren<TextMeshProUGUI>(true);
        // Clears only the bold flag and keeps other style flags. The size is capped at 30, so a
        // 40-point template becomes 30.
        label.fontStyle &= ~FontStyles.Bold;
        label.fontSize = Math.Min(label.fontSize, 30);
        label.enableWordWrapping = true;
        label.raycastTarget = false;
        foreach (var graphic in go.GetComponentsInChildren<Graphic>(true)) graphic.raycastTarget = false;
        var layout = go.GetComponent<LayoutElement>() ?? go.AddComponent<LayoutElement>();
        layout.minHeight = 100;
        layout.preferredHeight = 120;
        layout.flexibleHeight = 0;
        go.SetActive(true);
        return label;
    }

    /// <summary>
    /// Builds a horizontal row holding a nickname, a win count and a green square with a drawn
    /// tick. It starts inactive until PlayerRow.Refresh receives a nickname.
    /// </summary>
    private static PlayerRow CreatePlayerRow(Button template, Transform parent, string name)
    {
        var root = new GameObject(name, typeof(RectTransform), typeof(HorizontalLayoutGroup), typeof(LayoutElement));
        root.transform.SetParent(parent, false);
        root.GetComponent<LayoutElement>().minHeight = 46;
        var layout = root.GetComponent<HorizontalLayoutGroup>();
        layout.childAlignment = TextAnchor.MiddleCenter;
        layout.childControlWidth = true;
        layout.childControlHeight = true;
        layout.childForceExpandWidth = false;
        layout.childForceExpandHeight = false;
        layout.spacing = 12;

        var model = template.GetComponentInChildren<TextMeshProUGUI>(true);
        var nameLabel = CreatePlayerLabel(root.transform, "Nickname", model);
        nameLabel.overflowMode = TextOverflowModes.Ellipsis;
        // A zero minimum width lets a long nickname shrink and end in an ellipsis instead of
        // pushing the win count out of the row.
        nameLabel.GetComponent<LayoutElement>().minWidth = 0;
        var scoreLabel = CreatePlayerLabel(root.transform, "Wins", model);

        var ready = new GameObject("Ready", typeof(RectTransform), typeof(Image), typeof(LayoutElement));
        ready.transform.SetParent(root.transform, false);
        var readyLayout = ready.GetComponent<LayoutElement>();
        readyLayout.minWidth = 24;
        readyLayout.minHeight = 24;
        var icon = ready.GetComponent<Image>();
        icon.color = new Color32(40, 139, 76, 255);
        icon.raycastTarget = false;
        // Strokes start at the given point from the box's bottom-left corner. The first, 8 long at
        // -45°, runs from (5,12) down to about (10.7,6.3). The second, 13 long at 45°, rises from
        // (10,7) to about (19.2,16.2).
        AddCheckStroke(ready.transform, new Vector2(5, 12), 8, -45);
        AddCheckStroke(ready.transform, new Vector2(10, 7), 13, 45);
        root.SetActive(false);
        return new PlayerRow(root, nameLabel, scoreLabel, ready);
    }

    private static TextMeshProUGUI CreatePlayerLabel(Transform parent, string name, TextMeshProUGUI model)
    {
        var go = new GameObject(name, typeof(RectTransform), typeof(TextMeshProUGUI), typeof(LayoutElement));
        go.transform.SetParent(parent, false);
        var label = go.GetComponent<TextMeshProUGUI>();
        label.font = model.font;
        // Capped at 38, so a 50-point template gives 38-point player labels.
        label.fontSize = Math.Min(model.fontSize, 38);
        label.color = model.color;
        label.alignment = TextAlignmentOptions.MidlineLeft;
        // With rich text off, a nickname containing tags is shown literally.
        label.richText = false;
        label.enableWordWrapping = false;
        label.raycastTarget = false;
        return label;
    }

    private static void AddCheckStroke(Transform parent, Vector2 start, float length, float degrees)
    {
        var go = new GameObject("CheckStroke", typeof(RectTransform), typeof(Image));
        go.transform.SetParent(parent, false);
        var rect = go.GetComponent<RectTransform>();
        rect.anchorMin = rect.anchorMax = Vector2.zero;
        rect.pivot = new Vector2(0, 0.5f);
        rect.anchoredPosition = start;
        rect.sizeDelta = new Vector2(length, 2.5f);
        rect.localRotation = Quaternion.Euler(0, 0, degrees);
        go.GetComponent<Image>().raycastTarget = false;
    }

    /// <summary>
    /// For every localized string under the root, this sets the text, resets its reference, and
    /// replaces the private m_onStringUpdated event with an empty one, which drops its listeners.
    /// Precondition: the root contains a TextMeshProUGUI.
    /// </summary>
    private static void SetLabel(GameObject root, string label)
    {
        foreach (var text in root.GetComponentsInChildren<UILocalizedString>(true))
        {
            text.Text.text = label;
            text.ResetReference(label);
            AccessTools.Field(typeof(UILocalizedString), "m_onStringUpdated").SetValue(text, new UnityEvent());
        }
        root.GetComponentInChildren<TextMeshProUGUI>(true).text = label;
    }

    /// <summary>
    /// Status lines are not touched here. Refresh rewrites them from the plugin's strings.
    /// </summary>
    private void OnLocaleChanged(Locale locale)
    {
        if (_createButton != null)
            SetLabel(_createButton.gameObject, SteamMenuText.Translate("Создать лобби", "Create lobby"));
        if (_backButton != null)
            SetLabel(_backButton.gameObject, SteamMenuText.Translate("Назад", "Back"));
        if (_inviteButton != null)
            SetLabel(_inviteButton.gameObject, SteamMenuText.Translate("Пригласить друга", "Invite friend"));
        if (_leaveButton != null)
            SetLabel(_leaveButton.gameObject, SteamMenuText.Translate("Покинуть лобби", "Leave lobby"));
        if (_returnButton != null)
            SetLabel(_returnButton.gameObject, SteamMenuText.Translate("Выйти в лобби", "Return to lobby"));
        RefreshReadyLabel();
    }

    /// <summary>
    /// The cached text is the translated string, so a locale change yields a different string and
    /// the label is rewritten.
    /// </summary>
    private void RefreshReadyLabel()
    {
        if (_readyButton == null) return;
        var label = _plugin.LobbyReadySelected
            ? SteamMenuText.Translate("Не готов", "Unready")
            : SteamMenuText.Translate("Готов", "Ready");
        if (_shownReadyLabel == label) return;
        SetLabel(_readyButton.gameObject, label);
        _shownReadyLabel = label;
    }

    /// <summary>
    /// Removes EventTriggers and every MonoBehaviour from the assembly that defines
    /// MainMenuHandler. With preserveMenuStyle, ListMenuButton and UILocalizedString are kept. Null
    /// entries, from missing scripts, are skipped.
    /// </summary>
    private static void StripGameActions(GameObject root, bool preserveMenuStyle = false)
    {
        foreach (var component in root.GetComponentsInChildren<MonoBehaviour>(true))
        {
            if (component == null) continue;
            if (preserveMenuStyle && (component is ListMenuButton || component is UILocalizedString)) continue;
            if (component is EventTrigger || component.GetType().Assembly == typeof(MainMenuHandler).Assembly)
                UnityEngine.Object.DestroyImmediate(component);
        }
    }

    private static void FinishPage(ListMenuPage page, Button first)
    {
        // The private first-selection fields are set through reflection. The page is activated so
        // its components initialise, then hidden until opened.
        AccessTools.Field(typeof(ListMenuPage), "firstSelected").SetValue(page, first.GetComponent<ListMenuButton>());
        AccessTools.Field(typeof(ListMenuPage), "firstActiveChild").SetValue(page, first.transform.parent);
        page.gameObject.SetActive(true);
        page.Hide();
    }

    private static void Open(ListMenuPage page)
    {
        // A page already on top of the stack is only shown. Any other page goes through Open.
        if (IsTop(page)) page.Show(); else page.Open();
        ListMenu.instance.UpdateBar(page);
    }

    private static bool IsTop(ListMenuPage page)
    {
        // Reads ListMenu's private m_menuStack field. An empty stack means no page is on top.
        var stack = (Stack<ListMenuPage>)AccessTools.Field(typeof(ListMenu), "m_menuStack").GetValue(ListMenu.instance);
        return stack.Count > 0 && stack.Peek() == page;
    }

    private void CloseOwnedTopPages()
    {
        // Pops while either owned page is on top and stops at the first page that is not its own.
        // For example, a stack of main, online, lobby loses lobby and then online, and stops at
        // main.
        while ((_lobbyPage != null && IsTop(_lobbyPage)) || (_onlinePage != null && IsTop(_onlinePage)))
            ListMenu.instance.CloseTopPage();
    }

    /// <summary>
    /// Clears every reference except _returnButton, which lives in the pause menu and is destroyed
    /// only by Dispose.
    /// </summary>
    private void DestroyPages()
    {
        if (ListMenu.instance != null) CloseOwnedTopPages();
        if (_onlinePage != null) UnityEngine.Object.Destroy(_onlinePage.gameObject);
        if (_lobbyPage != null) UnityEngine.Object.Destroy(_lobbyPage.gameObject);
        _sourcePage = _onlinePage = _lobbyPage = null;
        _createButton = _backButton = _inviteButton = _readyButton = _leaveButton = null;
        _shownReadyLabel = null;
        _onlineStatus = _lobbyStatus = null;
        _lobbyStatusRow = null;
        _hostRow = _guestRow = null;
    }

    /// <summary>
    /// Lists the main menu and any owned pages, one line per object. Each line is indented two
    /// spaces per depth and followed by its component type names in brackets.
    /// </summary>
    internal string DumpHierarchy()
    {
        var output = new StringBuilder();
        var handler = MainMenuHandler.instance;
        if (handler == null || handler.MainMenu == null) return "Main menu not available.";
        AppendHierarchy(output, handler.MainMenu.transform, 0);
        if (_onlinePage != null) AppendHierarchy(output, _onlinePage.transform, 0);
        if (_lobbyPage != null) AppendHierarchy(output, _lobbyPage.transform, 0);
        return output.ToString();
    }

    private static void AppendHierarchy(StringBuilder output, Transform transform, int depth)
    {
        output.Append(' ', depth * 2).Append(transform.name).Append(" [");
        var first = true;
        foreach (var component in transform.GetComponents<Component>())
        {
            // Missing scripts appear as null components and are skipped.
            if (component == null) continue;
            if (!first) output.Append(", ");
            output.Append(component.GetType().Name);
            first = false;
        }
        output.AppendLine("]");
        for (var i = 0; i < transform.childCount; i++) AppendHierarchy(output, transform.GetChild(i), depth + 1);
    }

    public void Dispose()
    {
        LocalizationSettings.SelectedLocaleChanged -= OnLocaleChanged;
        DestroyPages();
        if (_returnButton != null) UnityEngine.Object.Destroy(_returnButton.gameObject);
    }

    /// <summary>
    /// Holds the objects of one lobby player row so Refresh can update them.
    /// </summary>
    private sealed class PlayerRow
    {
        internal readonly GameObject Root;
        internal readonly TextMeshProUGUI NameLabel;
        internal readonly TextMeshProUGUI ScoreLabel;
        internal readonly GameObject Ready;

        internal PlayerRow(GameObject root, TextMeshProUGUI nameLabel, TextMeshProUGUI scoreLabel, GameObject ready)
        {
            Root = root;
            NameLabel = nameLabel;
            ScoreLabel = scoreLabel;
            Ready = ready;
        }

        /// <summary>
        /// A null nickname hides the row and skips the rest. When the win text changes, the score
        /// label's minimum width grows to its preferred width, so going from "9" to "10" widens the
        /// column.
        /// </summary>
        internal void Refresh((string Nickname, int Wins, bool Ready) player)
        {
            Root.SetActive(player.Nickname != null);
            if (player.Nickname == null) return;
            if (NameLabel.text != player.Nickname) NameLabel.text = player.Nickname;
            var wins = player.Wins.ToString();
            if (ScoreLabel.text != wins)
            {
                ScoreLabel.text = wins;
                ScoreLabel.GetComponent<LayoutElement>().minWidth = ScoreLabel.preferredWidth;
            }
            Ready.SetActive(player.Ready);
        }
    }
}
