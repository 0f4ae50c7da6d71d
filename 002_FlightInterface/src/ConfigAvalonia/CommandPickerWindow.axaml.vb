Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports FlightInterface.SimAdapters

Namespace ConfigAvalonia
    ''' <summary>
    ''' Selection d'une commande Cmd pour les slots appui / relachement d'un bouton.
    ''' - Recherche texte live (filtre sur le nom de commande)
    ''' - Test au sim via le callback tester
    ''' - Resultat : Skip / Unassign / Assign(cmd)
    ''' </summary>
    Public NotInheritable Class CommandPickerWindow
        Inherits Window

        Private Const NoneText As String = "(aucune)"

        Public Enum PickOutcome
            Skip = 0
            Assign = 1
            Unassign = 2
        End Enum

        ''' <summary>
        ''' Binding is only set for Assign, and is Nothing for Skip and Unassign.
        ''' </summary>
        Public Structure PickResult
            Public ReadOnly Outcome As PickOutcome
            Public ReadOnly Binding As ButtonBinding
            Public Sub New(outcome As PickOutcome, binding As ButtonBinding)
                Me.Outcome = outcome
                Me.Binding = binding
            End Sub
        End Structure

        Private ReadOnly _tester As Func(Of Cmd, Task(Of String))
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

        Private ReadOnly Property ActiveIsRelease As Boolean
            Get
                ' IsChecked is nullable, and an unset value counts as the press slot.
                Return ReleaseSlot.IsChecked.GetValueOrDefault()
            End Get
        End Property

        ''' <summary>
        ''' Computed once for all windows. The list follows GetValues order, not alphabetical order.
        ''' </summary>
        Private Shared ReadOnly AllCmds As Cmd() = [Enum].GetValues(Of Cmd)()

        Public Sub New(deviceName As String, deviceKey As String, index As Integer,
                       current As ButtonBinding,
                       tester As Func(Of Cmd, Task(Of String)))
            _tester = tester
            ' Edits go to this working binding, and the caller sees it only through PickResult on
            ' Assign. When current is Nothing, editing starts from an empty ButtonBinding.
            _binding = If(current?.Clone(), New ButtonBinding())
            Title = "Attribuer une commande"
            Icon = GuiEntry.AppIcon()
            Width = 780
            Height = 700
            CanResize = True
            MinWidth = 700
            MinHeight = 600
            WindowStartupLocation = WindowStartupLocation.CenterOwner

            Dim rootGrid As New Grid() With {
                .Margin = New Thickness(12),
                .RowSpacing = 8
            }
            rootGrid.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
            rootGrid.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
            rootGrid.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
            rootGrid.RowDefinitions.Add(New RowDefinition(GridLength.Star))
            rootGrid.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
            rootGrid.RowDefinitions.Add(New RowDefinition(GridLength.Auto))

            Header = New TextBlock() With {.TextWrapping = Media.TextWrapping.Wrap}
            Grid.SetRow(Header, 0)
            rootGrid.Children.Add(Header)

            PressSlot = New RadioButton() With {.GroupName = "slot", .IsChecked = True}
            ReleaseSlot = New RadioButton() With {.GroupName = "slot"}
            ClearSlotBtn = New Button() With {.Content = "Vider le slot", .HorizontalAlignment = HorizontalAlignment.Left}

            RepeatCheck = New CheckBox() With {
                .Content = "Répéter la commande (appui maintenu)",
                .IsChecked = _binding.AutoRepeat
            }
            RepeatDelayBox = New NumericUpDown() With {
                .Minimum = 0, .Maximum = 5000,
                .Increment = 50, .FormatString = "0",
                .Width = 130
            }
            ' Stored values outside the box ranges are pulled in, e.g. a stored interval of 5
            ' shows as 10.
            RepeatDelayBox.Value = Math.Clamp(_binding.RepeatDelayMs, 0, 5000)
            RepeatIntervalBox = New NumericUpDown() With {
                .Minimum = 10, .Maximum = 5000,
                .Increment = 10, .FormatString = "0",
                .Width = 130
            }
            RepeatIntervalBox.Value = Math.Clamp(_binding.RepeatIntervalMs, 10, 5000)

            Dim repeatGrid As New StackPanel() With {
                .Orientation = Orientation.Horizontal,
                .Spacing = 8
            }
            repeatGrid.Children.Add(New TextBlock() With {.Text = "ms avant répétition :", .VerticalAlignment = VerticalAlignment.Center})
            repeatGrid.Children.Add(RepeatDelayBox)
            repeatGrid.Children.Add(New TextBlock() With {.Text = "ms entre répétitions :", .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(8, 0, 0, 0)})
            repeatGrid.Children.Add(RepeatIntervalBox)

            Dim repeatToggle = Sub()
                                   RepeatDelayBox.IsEnabled = RepeatCheck.IsChecked.GetValueOrDefault()
                                   RepeatIntervalBox.IsEnabled = RepeatCheck.IsChecked.GetValueOrDefault()
                               End Sub
            AddHandler RepeatCheck.IsCheckedChanged, Sub(s, e) repeatToggle()
            ' The handler only runs on changes, so this call sets the initial enabled state.
            repeatToggle()

            Dim slotPanel As New StackPanel() With {.Spacing = 4}
            slotPanel.Children.Add(PressSlot)
            slotPanel.Children.Add(ReleaseSlot)
            slotPanel.Children.Add(ClearSlotBtn)
            slotPanel.Children.Add(RepeatCheck)
            slotPanel.Children.Add(repeatGrid)
            Dim slotBorder As New Border() With {
                .BorderBrush = New SolidColorBrush(Color.FromArgb(64, 128, 128, 128), 1),
                .BorderThickness = New Thickness(1),
                .CornerRadius = New CornerRadius(6),
                .Padding = New Thickness(8),
                .Child = slotPanel
            }
            Grid.SetRow(slotBorder, 1)
            rootGrid.Children.Add(slotBorder)

            SearchBox = New TextBox() With {.Watermark = "Rechercher (ex. LNAV, HDG, EXEC, ALT...)"}
            Grid.SetRow(SearchBox, 2)
            rootGrid.Children.Add(SearchBox)

            List = New ListBox()
            Grid.SetRow(List, 3)
            rootGrid.Children.Add(List)

            TestResult = New TextBlock() With {
                .TextWrapping = Media.TextWrapping.Wrap,
                .Foreground = Brushes.Gray,
                .MinHeight = 48
            }
            Grid.SetRow(TestResult, 4)
            rootGrid.Children.Add(TestResult)

            Dim buttons As New StackPanel() With {
                .Orientation = Orientation.Horizontal,
                .HorizontalAlignment = HorizontalAlignment.Right,
                .Spacing = 8
            }
            TestBtn = New Button() With {.Content = "🔊 Tester"}
            UnassignBtn = New Button() With {.Content = "Tout retirer"}
            SkipBtn = New Button() With {.Content = "Ignorer"}
            SaveBtn = New Button() With {.Content = "Enregistrer"}
            OkBtn = New Button() With {.Content = "Attribuer", .IsDefault = True}
            buttons.Children.Add(TestBtn)
            buttons.Children.Add(UnassignBtn)
            buttons.Children.Add(SkipBtn)
            buttons.Children.Add(SaveBtn)
            buttons.Children.Add(OkBtn)
            Grid.SetRow(buttons, 5)
            rootGrid.Children.Add(buttons)

            Content = rootGrid

            Header.Text = $"🎯 {deviceName}  (PID {deviceKey})" & vbLf &
                          $"Bouton / rotary / switch : index {index}" & vbLf &
                          "Choisis le slot (appui / relâchement) puis la commande. Les deux sont facultatifs." & vbLf &
                          "Double-clic = affecter au slot actif · Attribuer = affecter et fermer."

            TestBtn.IsVisible = _tester IsNot Nothing
            TestResult.IsVisible = _tester IsNot Nothing
            TestResult.Text = If(_tester IsNot Nothing, "Astuce : sélectionne une commande puis « Tester » pour l'envoyer au sim.", "")
            ' This is based on the incoming binding, not on edits made in this window.
            UnassignBtn.IsEnabled = current IsNot Nothing AndAlso Not current.IsEmpty

            ' Wire events
            AddHandler TestBtn.Click, AddressOf OnTestClick
            AddHandler UnassignBtn.Click, Sub(s, e) Close(New PickResult(PickOutcome.Unassign, Nothing))
            AddHandler SkipBtn.Click, Sub(s, e) Close(New PickResult(PickOutcome.Skip, Nothing))
            AddHandler SaveBtn.Click, Sub(s, e) CloseWithBinding()
            AddHandler OkBtn.Click, Sub(s, e) AcceptSelection()
            AddHandler ClearSlotBtn.Click, Sub(s, e) SetActiveSlot(Nothing)
            ' Only PressSlot is wired. Both radios share the "slot" group, so switching either one
            ' changes PressSlot.IsChecked, and this single handler covers both directions.
            AddHandler PressSlot.IsCheckedChanged, Sub(s, e) SelectActiveSlotInList()
            AddHandler SearchBox.TextChanged, Sub(s, e) RefreshList()
            AddHandler List.DoubleTapped, Sub(s, e) AssignSelectionToActiveSlot()

            AddHandler KeyDown, AddressOf OnPickerKeyDown

            ' Order matters here. RefreshList selects the first item, then SelectActiveSlotInList
            ' replaces that with the active slot's command when it is listed.
            RefreshSlots()
            RefreshList()
            SelectActiveSlotInList()

            ' Focus is set once the window is open so typing filters the list immediately.
            AddHandler Opened, Sub(s, e) SearchBox.Focus()
        End Sub

        Private Sub RefreshSlots()
            PressSlot.Content = "▼ onPress (appui) : " & If(_binding.OnPress?.ToString(), NoneText)
            ReleaseSlot.Content = "▲ onRelease (relâchement) : " & If(_binding.OnRelease?.ToString(), NoneText)
        End Sub

        Private Sub SetActiveSlot(command As Cmd?)
            If ActiveIsRelease Then
                _binding.OnRelease = command
            Else
                _binding.OnPress = command
            End If

            RefreshSlots()
        End Sub

        Private Function SelectedCmd() As Cmd?
            Dim cmdName As String = TryCast(List.SelectedItem, String)
            Dim parsed As Cmd
            ' List items are enum names from AllCmds, so the parse round-trips. No selection gives
            ' Nothing.
            If cmdName IsNot Nothing AndAlso [Enum].TryParse(cmdName, parsed) Then Return parsed
            Return Nothing
        End Function

        Private Sub RefreshList()
            ' Matching is a trimmed, case-insensitive substring test, and an empty search shows
            ' every command.
            Dim t As String = (If(SearchBox.Text, "")).Trim()
            Dim items = AllCmds.Select(Function(c) c.ToString()).
                            Where(Function(n) t.Length = 0 OrElse
                                  n.IndexOf(t, StringComparison.OrdinalIgnoreCase) >= 0).ToArray()

            List.ItemsSource = items

            ' Every search change resets the selection to the top match, so Enter or Attribuer
            ' assigns that match. An empty result leaves no selection, and then nothing is
            ' assigned.
            If items.Length > 0 Then List.SelectedIndex = 0
        End Sub

        Private Sub SelectActiveSlotInList()
            Dim activeCmd As Cmd? = If(ActiveIsRelease, _binding.OnRelease, _binding.OnPress)
            ' With an empty active slot, the current list selection is kept.
            If activeCmd Is Nothing Then Return

            Dim items = TryCast(List.ItemsSource, System.Collections.IEnumerable)
            If items Is Nothing Then Return

            Dim n = items.Cast(Of String).ToArray()
            Dim idx = Array.IndexOf(n, activeCmd.Value.ToString())

            ' If the search filter hides the active command, the selection stays where it is.
            If idx >= 0 Then List.SelectedIndex = idx

        End Sub

        Private Sub OnPickerKeyDown(sender As Object, e As KeyEventArgs)
            If e.Key = Key.Enter Then
                AcceptSelection()
                e.Handled = True
                Exit Sub
            End If

            ' Escape discards all edits and reports Skip.
            If e.Key = Key.Escape Then
                Close(New PickResult(PickOutcome.Skip, Nothing))
                e.Handled = True
            End If

        End Sub

        Private Sub AssignSelectionToActiveSlot()
            Dim sel = SelectedCmd()
            If sel Is Nothing Then Return
            SetActiveSlot(sel)
        End Sub

        ''' <summary>
        ''' If nothing is selected, the active slot keeps its value and the window still closes with
        ''' the current binding.
        ''' </summary>
        Private Sub AcceptSelection()
            AssignSelectionToActiveSlot()
            CloseWithBinding()
        End Sub

        Private Sub CloseWithBinding()
            _binding.AutoRepeat = RepeatCheck.IsChecked.GetValueOrDefault()
            ' An empty box has a Nothing Value and falls back to 500 ms delay or 100 ms interval.
            ' The result is clamped to the same ranges as the boxes, so an empty interval box
            ' gives 100.
            _binding.RepeatDelayMs = Convert.ToInt32(Math.Clamp(If(RepeatDelayBox.Value, 500D), 0D, 5000D))
            _binding.RepeatIntervalMs = Convert.ToInt32(Math.Clamp(If(RepeatIntervalBox.Value, 100D), 10D, 5000D))

            ' A binding with both slots cleared is reported as Unassign rather than as an Assign
            ' of an empty binding.
            If _binding.IsEmpty Then
                Close(New PickResult(PickOutcome.Unassign, Nothing))
            Else
                Close(New PickResult(PickOutcome.Assign, _binding))
            End If

        End Sub

        ''' <summary>
        ''' Async Sub event handler, so all exceptions from the tester are caught here and shown
        ''' instead of propagating.
        ''' </summary>
        Private Async Sub OnTestClick(sender As Object, e As RoutedEventArgs)
            If _tester Is Nothing Then Return

            Dim selected As Cmd? = SelectedCmd()
            If selected Is Nothing Then
                TestResult.Foreground = Brushes.Gray
                TestResult.Text = "Sélectionne d'abord une commande dans la liste."
                Return
            End If

            Dim c = selected.Value

            ' Disabled while awaiting so one test finishes before another can start. Finally
            ' always re-enables it.
            TestBtn.IsEnabled = False

            TestResult.Foreground = Brushes.SlateBlue
            TestResult.Text = $"Envoi de {c}…"
            Try
                Dim msg = Await _tester(c)
                ' Success is judged only by the message prefix "Envoyé". Any other text is shown
                ' in red.
                Dim ok = msg.StartsWith("Envoyé", StringComparison.OrdinalIgnoreCase)
                TestResult.Foreground = If(ok, Brushes.SeaGreen, Brushes.Firebrick)
                TestResult.Text = msg
            Catch ex As Exception
                TestResult.Foreground = Brushes.Firebrick
                TestResult.Text = "Échec du test : " & ex.Message
            Finally
                TestBtn.IsEnabled = True
            End Try
        End Sub
    End Class
End Namespace
