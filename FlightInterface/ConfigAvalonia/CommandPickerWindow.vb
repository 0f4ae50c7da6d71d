Imports System.Threading.Tasks
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports FlightInterface.SimAdapters

Namespace ConfigAvalonia
    ''' <summary>
    ''' Fenêtre modale de choix de commande à attribuer à une entrée d'un
    ''' périphérique (bouton pressable, rotary ou switch 3-états).
    '''
    ''' On gère deux slots par entrée :
    ''' <list type="bullet">
    ''' <item><b>Slot PRESS</b> : action déclenchée à l'appui (bouton) /
    ''' cran positif (rotary) / cran position 1 (switch 3-états).</item>
    ''' <item><b>Slot RELEASE</b> : action déclenchée au relâchement (bouton) /
    ''' cran 0 (rotary) / cran position 2 (switch 3-états).</item>
    ''' </list>
    ''' Pour un rotary on peut remplir les deux slots en parallèle (CW + CCW).
    ''' Pour un bouton on peut juste remplir le slot Press. Tout est facultatif.
    '''
    ''' L'utilisateur peut également activer la répétition (AutoRepeat) si
    ''' l'action est placée sur le slot Press — utile pour les boutons
    ''' "maintenus".
    ''' </summary>
    Public NotInheritable Class CommandPickerWindow
        Inherits Window

        ''' <summary>Résultat de la modale.</summary>
        Public Enum PickOutcome
            ''' <summary>Fenêtre fermée sans action particulière.</summary>
            Skip
            ''' <summary>Une commande a été attribuée (voir <see cref="PickResult"/>).</summary>
            Assign
            ''' <summary>L'utilisateur a choisi de retirer toutes les attributions.</summary>
            Unassign
        End Enum

        ''' <summary>
        ''' Dialog result handed back through Close: Binding carries the edited binding only when
        ''' Outcome is Assign, and is Nothing for Skip and Unassign.
        ''' </summary>
        Public Structure PickResult
            Public ReadOnly Outcome As PickOutcome
            Public ReadOnly Binding As ButtonBinding
            Public Sub New(outcome As PickOutcome, binding As ButtonBinding)
                Me.Outcome = outcome
                Me.Binding = binding
            End Sub
        End Structure

        ' calculé à l'exécution (la langue est connue alors)
        Private Shared ReadOnly Property NoneText As String
            Get
                ' Read on every access rather than cached, so the label follows whatever language
                ' Lang is set to when the slot labels are rebuilt; Lang.L takes the French text
                ' first and the English text second.
                Return Lang.L("(aucune)", "(none)")
            End Get
        End Property

        ''' <summary>
        ''' Built once for all instances from the Cmd enum; the list shows these values' names in
        ''' this order, and RefreshList only filters it.
        ''' </summary>
        Private Shared ReadOnly AllCmds As Cmd() = [Enum].GetValues(Of Cmd)().ToArray()

        ''' <summary>
        ''' Optional callback that runs a command on the simulator and returns a reply text; when it
        ''' is Nothing, the test button and result line are hidden.
        ''' </summary>
        Private ReadOnly _tester As Func(Of Cmd, Task(Of String))
        ''' <summary>
        ''' Working binding that every slot and repeat edit writes to; the caller's current binding
        ''' is not written by this class, and only this object is returned on Assign.
        ''' </summary>
        Private ReadOnly _binding As ButtonBinding

        Private ReadOnly Header As TextBlock
        Private ReadOnly PressSlot As RadioButton
        Private ReadOnly ReleaseSlot As RadioButton
        Private ReadOnly SearchBox As TextBox
        Private ReadOnly List As ListBox
        Private ReadOnly TestResult As TextBlock
        Private ReadOnly TestBtn As Button
        Private ReadOnly ClearSlotBtn As Button
        Private ReadOnly RepeatCheck As CheckBox
        Private ReadOnly RepeatDelayBox As NumericUpDown
        Private ReadOnly RepeatIntervalBox As NumericUpDown
        Private ReadOnly UnassignBtn As Button
        Private ReadOnly SkipBtn As Button
        Private ReadOnly SaveBtn As Button
        Private ReadOnly OkBtn As Button

        ''' <param name="deviceName">Libellé court du périphérique (affiché dans l'en-tête).</param>
        ''' <param name="deviceKey">Clé technique du périphérique (son PID en hexadécimal, ex. BF0F).</param>
        ''' <param name="index">Numéro de l'entrée (bouton, rotary, switch).</param>
        ''' <param name="current">
        ''' Binding existant (les deux slots peuvent être déjà renseignés). Peut contenir
        ''' <c>Nothing</c> (nouvelle attribution).
        ''' </param>
        ''' <param name="tester">Optionnel : fonction de test qui exécute une commande sur le simulateur.</param>
        Public Sub New(deviceName As String, deviceKey As String, index As Integer, current As ButtonBinding, tester As Func(Of Cmd, Task(Of String)))
            _tester = tester
            ' Edits go to the value returned by current.Clone(), or to a new empty binding when
            ' current is Nothing.
            _binding = If(current?.Clone(), New ButtonBinding())

            Title = Lang.L("Attribuer une commande", "Assign a command")
            Icon = GuiEntry.AppIcon()
            Width = 780
            Height = 700
            CanResize = True            ' utilisateur peut agrandir si nécessaire
            MinWidth = 700
            MinHeight = 600
            WindowStartupLocation = WindowStartupLocation.CenterOwner

            Dim root As New Grid() With {.Margin = New Thickness(12), .RowSpacing = 8}
            root.RowDefinitions.Add(New RowDefinition(GridLength.Auto))   ' 0: en-tête
            root.RowDefinitions.Add(New RowDefinition(GridLength.Auto))   ' 1: slots
            root.RowDefinitions.Add(New RowDefinition(GridLength.Auto))   ' 2: recherche
            ' The list row is the only star-sized row, so it absorbs all extra height when the
            ' window is resized.
            root.RowDefinitions.Add(New RowDefinition(GridLength.Star))   ' 3: liste
            root.RowDefinitions.Add(New RowDefinition(GridLength.Auto))   ' 4: résultat du test
            root.RowDefinitions.Add(New RowDefinition(GridLength.Auto))   ' 5: boutons d'action

            ' ── En-tête ──────────────────────────────────────────────────
            Header = New TextBlock() With {.TextWrapping = TextWrapping.Wrap}
            Grid.SetRow(Header, 0) : root.Children.Add(Header)

            ' ── Slots Press / Release + options AutoRepeat ──────────────
            PressSlot = New RadioButton() With {.GroupName = "slot", .IsChecked = True}
            ReleaseSlot = New RadioButton() With {.GroupName = "slot"}
            ClearSlotBtn = New Button() With {
                .Content = Lang.L("Vider le slot", "Clear slot"),
                .HorizontalAlignment = HorizontalAlignment.Left}

            ' Repeat controls are initialised from the existing binding; the NumericUpDown values
            ' are clamped to the same ranges CloseWithBinding enforces on close.
            RepeatCheck = New CheckBox() With {
                .Content = Lang.L("Répéter la commande (appui maintenu)", "Repeat the command (while held)"),
                .IsChecked = _binding.AutoRepeat}
            RepeatDelayBox = New NumericUpDown() With {
                .Minimum = 0, .Maximum = 5000, .Increment = 50,
                .FormatString = "0", .Width = 130,
                .Value = Math.Clamp(_binding.RepeatDelayMs, 0, 5000)}
            ' The interval floor is 10 ms, not 0, so a stored 0 is shown as 10 and saved back as
            ' 10.
            RepeatIntervalBox = New NumericUpDown() With {
                .Minimum = 10, .Maximum = 5000, .Increment = 10,
                .FormatString = "0", .Width = 130,
                .Value = Math.Clamp(_binding.RepeatIntervalMs, 10, 5000)}
            Dim delayRow As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 8}
            delayRow.Children.Add(New TextBlock() With {
                .Text = Lang.L("ms avant répétition :", "ms before repeat:"),
                .VerticalAlignment = VerticalAlignment.Center})
            delayRow.Children.Add(RepeatDelayBox)
            delayRow.Children.Add(New TextBlock() With {
                .Text = Lang.L("ms entre répétitions :", "ms between repeats:"),
                .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(8, 0, 0, 0)})
            delayRow.Children.Add(RepeatIntervalBox)

            ' Delay and interval boxes are only editable while repeat is ticked; the direct call
            ' below applies the initial state, because the event only fires on later changes.
            Dim applyRepeatEnable As Action =
                Sub()
                    RepeatDelayBox.IsEnabled = RepeatCheck.IsChecked.GetValueOrDefault()
                    RepeatIntervalBox.IsEnabled = RepeatCheck.IsChecked.GetValueOrDefault()
                End Sub
            AddHandler RepeatCheck.IsCheckedChanged, Sub(s, e) applyRepeatEnable()
            applyRepeatEnable()

            Dim slotsPanel As New StackPanel() With {.Spacing = 4}
            slotsPanel.Children.Add(PressSlot)
            slotsPanel.Children.Add(ReleaseSlot)
            slotsPanel.Children.Add(ClearSlotBtn)
            slotsPanel.Children.Add(RepeatCheck)
            slotsPanel.Children.Add(delayRow)
            Dim slotsBorderPanel As New Border() With {
                .BorderBrush = New SolidColorBrush(Color.FromArgb(64, 128, 128, 128), 1),
                .BorderThickness = New Thickness(1),
                .CornerRadius = New CornerRadius(6),
                .Padding = New Thickness(8),
                .Child = slotsPanel}
            Grid.SetRow(slotsBorderPanel, 1)
            root.Children.Add(slotsBorderPanel)

            ' ── Recherche + liste ──────────────────────────────────────
            SearchBox = New TextBox() With {.Watermark = Lang.L("Rechercher (ex. LNAV, HDG, EXEC, ALT...)", "Search (e.g. LNAV, HDG, EXEC, ALT...)")}
            Grid.SetRow(SearchBox, 2) : root.Children.Add(SearchBox)

            List = New ListBox() : Grid.SetRow(List, 3) : root.Children.Add(List)

            ' ── Résultat de test + boutons ─────────────────────────────
            TestResult = New TextBlock() With {
                .TextWrapping = TextWrapping.Wrap,
                .Foreground = Brushes.Gray,
                .MinHeight = 48}     ' assez pour 2-3 lignes
            Grid.SetRow(TestResult, 4) : root.Children.Add(TestResult)

            Dim bar As New StackPanel() With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Spacing = 8}
            TestBtn = New Button() With {.Content = Lang.L("🔊 Tester", "🔊 Test")}
            UnassignBtn = New Button() With {.Content = Lang.L("Tout retirer", "Remove all")}
            SkipBtn = New Button() With {.Content = Lang.L("Ignorer", "Skip")}
            SaveBtn = New Button() With {.Content = Lang.L("Enregistrer", "Save")}
            OkBtn = New Button() With {.Content = Lang.L("Attribuer", "Assign"), .IsDefault = True}
            bar.Children.Add(TestBtn)
            bar.Children.Add(UnassignBtn)
            bar.Children.Add(SkipBtn)
            bar.Children.Add(SaveBtn)
            bar.Children.Add(OkBtn)
            Grid.SetRow(bar, 5) : root.Children.Add(bar)

            Content = root

            ' Header text is assembled after the layout is built, from the constructor arguments,
            ' one line per piece joined with line feeds.
            Header.Text = $"🎯 {deviceName}  (PID {deviceKey})" & vbLf &
                          Lang.L($"Bouton / rotary / switch : index {index}", $"Button / rotary / switch: index {index}") & vbLf &
                          Lang.L("Choisis le slot (appui / relâchement) puis la commande. Les deux sont facultatifs.", "Choose the slot (press / release), then the command. Both are optional.") & vbLf &
                          Lang.L("Double-clic = affecter au slot actif · Attribuer = affecter et fermer.", "Double-click = assign to the active slot · Assign = assign and close.")

            TestBtn.IsVisible = (_tester IsNot Nothing)
            TestResult.IsVisible = (_tester IsNot Nothing)
            TestResult.Text = If(_tester IsNot Nothing, Lang.L("Astuce : sélectionne une commande puis « Tester » pour l'envoyer au sim.", "Tip: select a command, then ""Test"" to send it to the sim."), "")
            ' Remove all is only offered when the caller passed a binding with at least one filled
            ' slot; for a new assignment there is nothing to remove.
            UnassignBtn.IsEnabled = (current IsNot Nothing AndAlso Not current.IsEmpty)

            AddHandler TestBtn.Click, AddressOf OnTestClick
            ' Unassign and Skip close immediately and discard the working binding, including any
            ' slot or repeat edits made so far.
            AddHandler UnassignBtn.Click, Sub(s, e) Close(New PickResult(PickOutcome.Unassign, Nothing))
            AddHandler SkipBtn.Click, Sub(s, e) Close(New PickResult(PickOutcome.Skip, Nothing))
            AddHandler SaveBtn.Click, Sub(s, e) CloseWithBinding()
            AddHandler OkBtn.Click, Sub(s, e) AcceptSelection()
            ' Passing Nothing empties whichever slot is active, leaving the other slot untouched.
            AddHandler ClearSlotBtn.Click, Sub(s, e) SetActiveSlot(Nothing)
            ' Only PressSlot is watched, but both radio buttons share the group "slot", so
            ' switching to either one toggles PressSlot and this fires on every slot change.
            AddHandler PressSlot.IsCheckedChanged, Sub(s, e) SelectActiveSlotInList()
            AddHandler SearchBox.TextChanged, Sub(s, e) RefreshList()
            ' Double-clic sur un item de la liste → l'affecte au slot actif.
            AddHandler List.DoubleTapped, Sub(s, e) AssignSelectionToActiveSlot()
            ' Attached to the window itself, so Enter and Escape work from the search box and the
            ' list as well.
            AddHandler KeyDown, AddressOf OnPickerKeyDown

            ' Order matters: slot labels first, then RefreshList fills the list and selects its
            ' first item, then SelectActiveSlotInList moves the selection to the command already
            ' on the Press slot if there is one.
            RefreshSlots()
            RefreshList()
            SelectActiveSlotInList()

            ' Focus la barre de recherche à l'ouverture, pour taper directement.
            AddHandler Opened, Sub(s, e) SearchBox.Focus()
        End Sub

        ''' <summary>True = slot Release actif.</summary>
        Private ReadOnly Property ActiveIsRelease As Boolean
            Get
                ' IsChecked is a nullable Boolean; an unset state counts as the Press slot being
                ' active.
                Return ReleaseSlot.IsChecked.GetValueOrDefault()
            End Get
        End Property

        ''' <summary>
        ''' Rebuilt after every slot change so each radio button label shows its slot's current
        ''' command, or the localized none text when the slot is empty.
        ''' </summary>
        Private Sub RefreshSlots()
            PressSlot.Content = Lang.L("▼ onPress (appui) : ", "▼ onPress (press): ") &
                                If(_binding.OnPress?.ToString(), NoneText)
            ReleaseSlot.Content = Lang.L("▲ onRelease (relâchement) : ", "▲ onRelease (release): ") &
                                  If(_binding.OnRelease?.ToString(), NoneText)
        End Sub

        ''' <summary>
        ''' Nothing clears the active slot; a value overwrites it. Either way the labels are
        ''' refreshed at once.
        ''' </summary>
        Private Sub SetActiveSlot(cmd As Cmd?)

            If ActiveIsRelease Then
                _binding.OnRelease = cmd
            Else
                _binding.OnPress = cmd
            End If
            RefreshSlots()
        End Sub

        ''' <summary>
        ''' List items are plain enum names, so parsing the selected string back gives the Cmd;
        ''' returns Nothing when nothing is selected.
        ''' </summary>
        Private Function SelectedCmd() As Cmd?
            Dim s = TryCast(List.SelectedItem, String)
            Dim v As Cmd
            If s IsNot Nothing AndAlso [Enum].TryParse(s, v) Then Return v
            Return Nothing
        End Function

        Private Sub RefreshList()
            ' Text may be Nothing for an empty box; trimming means a search of only spaces shows
            ' every command.
            Dim q = If(SearchBox.Text, "").Trim()
            ' Case-insensitive substring match on the enum name, so typing "hdg" keeps every
            ' command whose name contains HDG anywhere.
            Dim items = AllCmds.
                Select(Function(c) c.ToString()).
                Where(Function(n) q.Length = 0 OrElse n.IndexOf(q, StringComparison.OrdinalIgnoreCase) >= 0).
                ToArray()
            List.ItemsSource = items
            ' Each keystroke moves the selection to the first match, replacing any earlier
            ' selection; with no matches the list is empty and SelectedCmd returns Nothing.
            If items.Length > 0 Then List.SelectedIndex = 0
        End Sub

        ''' <summary>Sélectionne dans la liste la commande déjà assignée au slot actif (si présente).</summary>
        Private Sub SelectActiveSlotInList()
            ' Nothing to select when the active slot is empty; the current list selection is left
            ' as is.
            Dim current = If(ActiveIsRelease, _binding.OnRelease, _binding.OnPress)
            If Not current.HasValue Then Return
            Dim src = TryCast(List.ItemsSource, System.Collections.IEnumerable)
            If src Is Nothing Then Return
            ' Searches the list as currently filtered, so a command hidden by the search text is
            ' not found and the selection stays where it was.
            Dim arr = src.Cast(Of String)().ToArray()
            Dim idx = Array.IndexOf(arr, current.Value.ToString())
            If idx >= 0 Then List.SelectedIndex = idx
        End Sub

        ''' <summary>Entrée sur la liste = assigne. Échap = ignorer.</summary>
        Private Sub OnPickerKeyDown(sender As Object, e As Input.KeyEventArgs)
            ' Enter assigns the selected command to the active slot and closes, so typing a search
            ' and pressing Enter assigns its first match.
            If e.Key = Input.Key.Enter Then
                AcceptSelection()
                e.Handled = True
            ElseIf e.Key = Input.Key.Escape Then
                ' Escape acts like the Skip button: the caller gets Skip and no binding.
                Close(New PickResult(PickOutcome.Skip, Nothing))
                e.Handled = True
            End If
        End Sub

        ''' <summary>Double-clic sur un item de la liste → l'écrit dans le slot
        ''' actif (sans fermer la fenêtre, l'utilisateur peut continuer à éditer
        ''' l'autre slot).</summary>
        Private Sub AssignSelectionToActiveSlot()
            ' Does nothing when the list has no selection, so the slot keeps its previous command.
            Dim c = SelectedCmd()
            If c.HasValue Then SetActiveSlot(c)
        End Sub

        Private Sub AcceptSelection()
            ' Any selected command is written over the active slot first, then the binding is
            ' closed with; with an empty list this behaves like Save.
            AssignSelectionToActiveSlot()
            CloseWithBinding()
        End Sub

        ''' <summary>Ferme la modale avec le binding courant (retrait si aucun slot n'est rempli).</summary>
        Private Sub CloseWithBinding()
            ' Repeat settings are copied into the binding only here, when it is saved, so they are
            ' not applied on Skip or Remove all.
            _binding.AutoRepeat = RepeatCheck.IsChecked.GetValueOrDefault()
            ' A cleared box yields Nothing, so the delay falls back to 500 ms and the interval
            ' below to 100 ms; values are clamped again (delay 0–5000, interval 10–5000) before
            ' converting to Integer.
            _binding.RepeatDelayMs = Convert.ToInt32(Math.Clamp(If(RepeatDelayBox.Value, 500D), 0D, 5000D))
            _binding.RepeatIntervalMs = Convert.ToInt32(Math.Clamp(If(RepeatIntervalBox.Value, 100D), 10D, 5000D))
            ' A binding with both slots empty is reported as Unassign rather than Assign, so Save
            ' after clearing both slots removes the assignment.
            If _binding.IsEmpty Then
                Close(New PickResult(PickOutcome.Unassign, Nothing))
            Else
                Close(New PickResult(PickOutcome.Assign, _binding))
            End If
        End Sub

        ''' <summary>
        ''' Async Sub event handler, so every failure from the tester is caught below rather than
        ''' propagating.
        ''' </summary>
        Private Async Sub OnTestClick(sender As Object, e As Interactivity.RoutedEventArgs)
            If _tester Is Nothing Then Return
            Dim cmd = SelectedCmd()
            ' With no selection, nothing is sent and a gray hint is shown instead.
            If Not cmd.HasValue Then
                TestResult.Foreground = Brushes.Gray
                TestResult.Text = Lang.L("Sélectionne d'abord une commande dans la liste.", "Select a command in the list first.")
                Return
            End If
            ' The button stays disabled while the tester is awaited, so one test cannot start
            ' before the previous one finishes; Finally re-enables it even after an exception.
            TestBtn.IsEnabled = False
            TestResult.Foreground = Brushes.SlateBlue
            TestResult.Text = Lang.L($"Envoi de {cmd.Value}…", $"Sending {cmd.Value}…")
            Try
                Dim reply = Await _tester(cmd.Value)
                ' Une réponse commençant par « Envoyé » ou « Sent » est un succès.
                Dim success As Boolean = reply.StartsWith("Envoyé", StringComparison.OrdinalIgnoreCase) OrElse reply.StartsWith("Sent", StringComparison.OrdinalIgnoreCase)
                ' The reply text is always shown; only its color depends on the prefix check,
                ' green for a success prefix and red for anything else.
                TestResult.Foreground = If(success, Brushes.SeaGreen, Brushes.Firebrick)
                TestResult.Text = reply

            Catch ex As Exception
                ' An exception from the tester is shown as a red failure message with the
                ' exception's text.
                TestResult.Foreground = Brushes.Firebrick
                TestResult.Text = Lang.L("Échec du test : ", "Test failed: ") & ex.Message
            Finally
                TestBtn.IsEnabled = True
            End Try
        End Sub

    End Class
End Namespace
