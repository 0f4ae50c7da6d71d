Imports System.Collections.ObjectModel
Imports System.Threading
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Data
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Platform.Storage
Imports Avalonia.Threading
Imports FlightInterface.Config
Imports FlightInterface.Hardware
Imports FlightInterface.SimAdapters

Namespace ConfigAvalonia
    ''' <summary>
    ''' Fenêtre principale, point de départ du programme : charge la configuration, ouvre les
    ''' panneaux, démarre la télémétrie et la liaison simulateur. Trois onglets : Mappings (les
    ''' bindings, import / ajout / export), Journal (chaque appui et relâchement) et Simulateur
    ''' (réglages, "Tester le câblage", SDK PMDG).
    ''' </summary>
    Public NotInheritable Class MainWindow
        Inherits Window

        ''' <summary>
        ''' The one configuration object for the window. Every edit changes it in place, calls Save,
        ''' and then RefreshMappings rebuilds the grid from it.
        ''' </summary>
        Private ReadOnly _config As FlightConfig
        ''' <summary>
        ''' Cancelled when the window closes; its token is the one handed to Telemetry.Start.
        ''' </summary>
        Private ReadOnly _cts As New CancellationTokenSource()
        ''' <summary>
        ''' Shared with each LiveLink that RestartLinkAsync builds, and disposed only in the Closed
        ''' handler, after the link is stopped.
        ''' </summary>
        Private ReadOnly _devices As New GenericDeviceManager()
        ''' <summary>Un seul SimTester sert l'onglet Simulateur et les fenêtres de choix.</summary>
        Private ReadOnly _tester As New SimTester()
        ''' <summary>
        ''' Set only after StartAsync succeeds, so Nothing means no link is running.
        ''' </summary>
        Private _link As LiveLink

        ''' <summary>
        ''' Both collections are bound straight to grids, so they are changed only on the UI thread;
        ''' events from other threads go through Dispatcher.UIThread.Post before AddLog runs.
        ''' </summary>
        Private ReadOnly _mappings As New ObservableCollection(Of MappingRow)()
        Private ReadOnly _log As New ObservableCollection(Of LogRow)()

        Private ReadOnly StatusText As New TextBlock() With {.Name = "Status", .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(12, 4)}
        ''' <summary>
        ''' Only these two strings can be chosen; ShowSimulatorSettings shows any configured
        ''' simulator other than "msfs" as "xplane".
        ''' </summary>
        Private ReadOnly SimBox As New ComboBox() With {.ItemsSource = {"xplane", "msfs"}, .Width = 160}
        Private ReadOnly HostBox As New TextBox() With {.Width = 200}
        ''' <summary>
        ''' Value is nullable; both readers fall back to HardwareDefaults.Port when the box is
        ''' empty.
        ''' </summary>
        Private ReadOnly PortBox As New NumericUpDown() With {.Minimum = 1, .Maximum = 65535, .FormatString = "0", .Width = 160}
        Private ReadOnly ProfileText As New TextBlock() With {.VerticalAlignment = VerticalAlignment.Center}
        Private ReadOnly CmdBox As New ComboBox() With {.ItemsSource = [Enum].GetValues(Of Cmd)(), .SelectedIndex = 0, .Width = 220}
        Private ReadOnly TestResult As New TextBlock() With {.TextWrapping = TextWrapping.Wrap}

        Public Sub New()
            Title = "FlightInterface"
            Icon = GuiEntry.AppIcon()
            Width = 1000
            Height = 700

            ' Loaded first, because telemetry, the simulator detection, the tabs and the device
            ' handlers all read it.
            _config = FlightConfig.Load()
            Telemetry.Start(_config, New LicenseManager(), _cts.Token)
            ' Un simulateur qui tourne sur ce poste devient le simulateur choisi.
            If SimDetector.IsLocalHost(_config.Host) Then
                Dim running = SimDetector.DetectLocal()
                ' This override is not saved here, but any later Save, such as after a mapping
                ' edit, writes it to the file.
                If running IsNot Nothing Then _config.Simulator = running
            End If

            Dim tabs As New TabControl()
            tabs.Items.Add(New TabItem() With {.Header = "Mappings", .Content = BuildMappingsTab()})
            tabs.Items.Add(New TabItem() With {.Header = Lang.L("Journal", "Log"), .Content = BuildLogTab()})
            tabs.Items.Add(New TabItem() With {.Header = Lang.L("Simulateur", "Simulator"), .Content = BuildSimulatorTab()})
            Dim root As New DockPanel()
            ' StatusText must be added before the tabs, because a DockPanel gives the remaining
            ' space to its last child.
            DockPanel.SetDock(StatusText, Dock.Bottom)
            root.Children.Add(StatusText)
            root.Children.Add(tabs)
            Content = root
            ' The Mappings grid is already bound to _mappings, so filling the collection here
            ' populates it.
            RefreshMappings()

            ' Les événements des panneaux arrivent sur le fil de lecture HID.
            AddHandler _devices.DeviceOpened, Sub(name, pid) Dispatcher.UIThread.Post(
                Sub() AddLog(New LogRow With {.Device = name, .Pid = pid, .State = Lang.L("ouvert", "opened")}))
            ' Failure rows carry no PID or index; the error message goes in the Cmd column.
            AddHandler _devices.DeviceFailed, Sub(name, message) Dispatcher.UIThread.Post(
                Sub() AddLog(New LogRow With {.Device = name, .State = Lang.L("échec", "failed"), .Cmd = message}))
            ' The Cmd text is looked up when the UI thread runs the post, not when the button
            ' changed. It is empty when the button has no binding or no action for this edge.
            AddHandler _devices.ButtonChanged, Sub(panel, index, pressed) Dispatcher.UIThread.Post(
                Sub() AddLog(New LogRow With {
                    .Device = panel.DisplayName, .Pid = panel.DeviceKey, .Index = index.ToString(),
                    .State = If(pressed, Lang.L("appui", "press"), Lang.L("relâchement", "release")),
                    .Cmd = If(_config.BindingFor(panel.DeviceKey, index)?.ActionFor(pressed)?.ToString(), "")}))
            ' The handlers are attached before OpenAll, so open and failure events raised while
            ' opening reach the log.
            _devices.OpenAll()
            ' The task is not awaited, so the constructor returns while the link starts. Start
            ' errors are caught inside RestartLinkAsync and shown in the status bar.
            Dim unused = RestartLinkAsync()

            ' The link is stopped before the devices it was built on are disposed. Task.Run starts
            ' each async dispose without the UI context, so its continuations do not need the UI
            ' thread that Wait is blocking, and each wait gives up after two seconds.
            AddHandler Closed, Sub()
                                   _cts.Cancel()
                                   Task.Run(Function() StopLinkAsync()).Wait(TimeSpan.FromSeconds(2))
                                   _devices.Dispose()
                                   Task.Run(Function() _tester.DisposeAsync().AsTask()).Wait(TimeSpan.FromSeconds(2))
                               End Sub
        End Sub

        ''' <summary>
        ''' Each tuple gives a header and a binding path. The path resolves against the row's
        ''' property names, so it must match a MappingRow or LogRow property exactly.
        ''' </summary>
        Private Shared Function Grid(Of T)(rows As ObservableCollection(Of T), ParamArray columns As (Header As String, Path As String)()) As DataGrid
            Dim g As New DataGrid() With {.ItemsSource = rows, .IsReadOnly = True, .AutoGenerateColumns = False}
            For Each c In columns
                g.Columns.Add(New DataGridTextColumn() With {.Header = c.Header, .Binding = New Binding(c.Path)})
            Next
            Return g
        End Function

        Private Function BuildMappingsTab() As Control
            Dim g = Grid(_mappings, (Lang.L("Périphérique", "Device"), "Device"), ("PID", "Pid"), ("Index", "Index"),
                         ("OnPress", "OnPress"), ("OnRelease", "OnRelease"), (Lang.L("Répétition", "Repeat"), "Repeat"))
            ' A double-tap with no selected row does nothing.
            AddHandler g.DoubleTapped, Sub()
                                           Dim row = TryCast(g.SelectedItem, MappingRow)
                                           If row IsNot Nothing Then OpenPicker(row.Device, row.Pid, row.Index)
                                       End Sub
            Dim importBtn As New Button() With {.Content = Lang.L("Importer…", "Import…")}
            Dim addBtn As New Button() With {.Content = Lang.L("Ajouter…", "Add…")}
            Dim exportBtn As New Button() With {.Content = Lang.L("Exporter…", "Export…")}
            ' Import and Add share one picker; the flag selects replace (False) or merge (True) in
            ' ImportFrom.
            AddHandler importBtn.Click, Sub() PickImport(False)
            AddHandler addBtn.Click, Sub() PickImport(True)
            AddHandler exportBtn.Click, AddressOf OnExport
            Dim bar As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 8, .Margin = New Thickness(0, 0, 0, 8)}
            bar.Children.Add(importBtn)
            bar.Children.Add(addBtn)
            bar.Children.Add(exportBtn)
            Dim panel As New DockPanel() With {.Margin = New Thickness(8)}
            DockPanel.SetDock(bar, Dock.Top)
            panel.Children.Add(bar)
            panel.Children.Add(g)
            Return panel
        End Function

        Private Function BuildLogTab() As Control
            Dim g = Grid(_log, (Lang.L("Heure", "Time"), "Time"), (Lang.L("Périphérique", "Device"), "Device"), ("PID", "Pid"),
                         ("Index", "Index"), (Lang.L("État", "State"), "State"), ("Cmd", "Cmd"))
            ' Double-clic sur un bouton du journal : la fenêtre de choix, sur son binding actuel.
            AddHandler g.DoubleTapped, Sub()
                                           Dim row = TryCast(g.SelectedItem, LogRow)
                                           Dim index As Integer
                                           ' Index is text and is empty on open and failure rows,
                                           ' so TryParse lets only button rows open the picker.
                                           If row IsNot Nothing AndAlso Integer.TryParse(row.Index, index) Then OpenPicker(row.Device, row.Pid, index)
                                       End Sub
            g.Margin = New Thickness(8)
            Return g
        End Function

        Private Function BuildSimulatorTab() As Control
            ' The handler is attached before ShowSimulatorSettings, so the selection made there
            ' fills the profile label too.
            AddHandler SimBox.SelectionChanged, Sub() ProfileText.Text = Lang.L("Profil : ", "Profile: ") & SimDetector.ProfileName(SimBox.SelectedItem)
            ShowSimulatorSettings()

            Dim saveBtn As New Button() With {.Content = Lang.L("Enregistrer", "Save")}
            AddHandler saveBtn.Click, AddressOf OnSaveSimulator
            Dim testBtn As New Button() With {.Content = Lang.L("🔊 Tester", "🔊 Test")}
            AddHandler testBtn.Click, AddressOf OnTestClick
            Dim pmdgBtn As New Button() With {.Content = "PMDG SDK…"}
            ' The PMDG window is modal; its result is not used.
            AddHandler pmdgBtn.Click, Async Sub() Await New PmdgOptionsWindow().ShowDialog(Me)

            Dim root As New StackPanel() With {.Margin = New Thickness(12), .Spacing = 10}
            root.Children.Add(Row(New TextBlock() With {.Text = Lang.L("Simulateur", "Simulator"), .Width = 120}, SimBox, ProfileText))
            root.Children.Add(Row(New TextBlock() With {.Text = Lang.L("Hôte", "Host"), .Width = 120}, HostBox))
            root.Children.Add(Row(New TextBlock() With {.Text = "Port", .Width = 120}, PortBox))
            root.Children.Add(Row(saveBtn, pmdgBtn))
            root.Children.Add(New TextBlock() With {.Text = Lang.L("Tester le câblage", "Test the wiring"), .FontWeight = FontWeight.SemiBold, .Margin = New Thickness(0, 12, 0, 0)})
            root.Children.Add(Row(CmdBox, testBtn))
            root.Children.Add(TestResult)
            Return root
        End Function

        ''' <summary>Affiche le simulateur, l'hôte et le port de la configuration.</summary>
        Private Sub ShowSimulatorSettings()
            SimBox.SelectedItem = If(String.Equals(_config.Simulator, "msfs", StringComparison.OrdinalIgnoreCase), "msfs", "xplane")
            HostBox.Text = _config.Host
            PortBox.Value = _config.Port
        End Sub

        Private Shared Function Row(ParamArray controls As Control()) As StackPanel
            Dim p As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 8}
            For Each c In controls
                ' The passed controls are changed in place: each is centred vertically in the row.
                c.VerticalAlignment = VerticalAlignment.Center
                p.Children.Add(c)
            Next
            Return p
        End Function

        Private Sub AddLog(row As LogRow)
            row.Time = DateTime.Now.ToString("HH:mm:ss.fff")
            ' Inserting at 0 keeps the newest row on top. The time is taken when the UI thread
            ' runs the post, not when the HID event fired.
            _log.Insert(0, row)
        End Sub

        Private Sub ShowStatus(text As String, ok As Boolean)
            StatusText.Foreground = If(ok, Brushes.SeaGreen, Brushes.Firebrick)
            StatusText.Text = text
        End Sub

        Private Sub RefreshMappings()
            _mappings.Clear()
            ' Rows are sorted by device key, then by button index. The display name falls back to
            ' the key when DeviceNames has no entry.
            For Each device In _config.DeviceMappings.OrderBy(Function(d) d.Key)
                Dim name As String = Nothing
                If Not _config.DeviceNames.TryGetValue(device.Key, name) Then name = device.Key
                For Each kv In device.Value.OrderBy(Function(b) b.Key)
                    Dim b = kv.Value
                    ' Repeat example: a repeating binding with delay 300 and interval 50 shows
                    ' "300/50 ms"; a binding without repeat shows an empty cell.
                    _mappings.Add(New MappingRow With {
                        .Device = name, .Pid = device.Key, .Index = kv.Key,
                        .OnPress = If(b.OnPress?.ToString(), ""), .OnRelease = If(b.OnRelease?.ToString(), ""),
                        .Repeat = If(b.AutoRepeat, $"{b.RepeatDelayMs}/{b.RepeatIntervalMs} ms", ""),
                        .Binding = b})
                Next
            Next
        End Sub

        ''' <summary>Relance la liaison simulateur sur les réglages de la configuration.</summary>
        Private Async Function RestartLinkAsync() As Task
            ' The old link is disposed before the new one is built, so two links never run over
            ' _devices at the same time.
            Await StopLinkAsync()
            Dim link As New LiveLink(_config, _devices)
            ' Send failures are posted to the UI thread like the device events, with the command
            ' and the error in the Cmd column.
            AddHandler link.SendFailed, Sub(panel, index, cmd, message) Dispatcher.UIThread.Post(
                Sub() AddLog(New LogRow With {.Device = panel.DisplayName, .Pid = panel.DeviceKey, .Index = index.ToString(),
                                              .State = Lang.L("échec d'envoi", "send failed"), .Cmd = $"{cmd} : {message}"}))
            Dim failure As String = Nothing
            Try
                Await link.StartAsync()
            Catch ex As Exception
                ' A failed start is only recorded here. The new link is disposed below and _link
                ' stays Nothing, so no half-started link is kept.
                failure = ex.Message
            End Try
            If failure Is Nothing Then
                _link = link
                ShowStatus(Lang.L($"Liaison {_config.Simulator} {_config.Host}:{_config.Port} active.",
                                  $"Link {_config.Simulator} {_config.Host}:{_config.Port} active."), True)
            Else
                Await link.DisposeAsync()
                ShowStatus(Lang.L("Liaison simulateur impossible : ", "Simulator link failed: ") & failure, False)
            End If
        End Function

        Private Async Function StopLinkAsync() As Task
            Dim link = _link
            ' _link is cleared before the await, so other code never reaches a link that is being
            ' disposed. With no link, nothing happens.
            _link = Nothing
            If link IsNot Nothing Then Await link.DisposeAsync()
        End Function

        Private Async Sub OnSaveSimulator(sender As Object, e As Interactivity.RoutedEventArgs)
            ' The box values are saved first, and then the link restarts with them. The host is
            ' trimmed, and a Nothing host becomes an empty string.
            _config.Simulator = CStr(SimBox.SelectedItem)
            _config.Host = If(HostBox.Text, "").Trim()
            _config.Port = CInt(If(PortBox.Value, HardwareDefaults.Port))
            _config.Save()
            Await RestartLinkAsync()
        End Sub

        Private Async Sub OnTestClick(sender As Object, e As Interactivity.RoutedEventArgs)
            TestResult.Foreground = Brushes.SlateBlue
            TestResult.Text = Lang.L("Envoi…", "Sending…")
            ' The test uses the unsaved values in the boxes, so the wiring can be checked before
            ' pressing Save.
            Dim r = Await _tester.TestAsync(CStr(SimBox.SelectedItem), If(HostBox.Text, "").Trim(), CInt(If(PortBox.Value, HardwareDefaults.Port)), CType(CmdBox.SelectedItem, Cmd))
            TestResult.Foreground = If(r.Ok, Brushes.SeaGreen, Brushes.Firebrick)
            TestResult.Text = r.Message
        End Sub

        Private Async Function TestCommandAsync(cmd As Cmd) As Task(Of String)
            ' The picker's test uses the saved configuration instead, so edits still in the boxes
            ' do not affect it. Only the message is passed back.
            Return (Await _tester.TestAsync(_config.Simulator, _config.Host, _config.Port, cmd)).Message
        End Function

        Private Async Sub OpenPicker(deviceName As String, deviceKey As String, index As Integer)
            ' The picker is seeded with the current binding of this button, and its result is
            ' applied once the modal closes.
            Dim picker As New CommandPickerWindow(deviceName, deviceKey, index, _config.BindingFor(deviceKey, index), AddressOf TestCommandAsync)
            ApplyPick(deviceName, deviceKey, index, Await picker.ShowDialog(Of CommandPickerWindow.PickResult)(Me))
        End Sub

        ''' <summary>Applique le résultat de la fenêtre de choix, enregistre et reconstruit les Mappings.</summary>
        Public Sub ApplyPick(deviceName As String, deviceKey As String, index As Integer, result As CommandPickerWindow.PickResult)
            Select Case result.Outcome
                Case CommandPickerWindow.PickOutcome.Assign
                    _config.SetDeviceMapping(deviceKey, index, result.Binding, deviceName)
                Case CommandPickerWindow.PickOutcome.Unassign
                    _config.RemoveDeviceMapping(deviceKey, index)
                ' Any other outcome returns before Save, so the file and the grid are left as they
                ' were.
                Case Else
                    Return
            End Select
            _config.Save()
            RefreshMappings()
        End Sub

        Private Async Sub PickImport(merge As Boolean)
            Dim files = Await StorageProvider.OpenFilePickerAsync(New FilePickerOpenOptions() With {
                .Title = If(merge, Lang.L("Ajouter des bindings", "Add bindings"), Lang.L("Importer une configuration", "Import a configuration")),
                .FileTypeFilter = {New FilePickerFileType("JSON") With {.Patterns = {"*.json"}}}})
            ' Only the first chosen file is used. A cancelled picker, or a file with no local
            ' path, gives Nothing and imports nothing.
            Dim path = files.FirstOrDefault()?.TryGetLocalPath()
            If path IsNot Nothing Then ImportFrom(path, merge)
        End Sub

        ''' <summary>
        ''' Importer (remplace la configuration) ou Ajouter (fusionne ses bindings) ; un fichier qui
        ''' n'est pas une configuration est signalé et ne change rien.
        ''' </summary>
        Public Sub ImportFrom(path As String, merge As Boolean)
            Try
                ' If LoadFrom throws, _config has not been touched yet; the message goes to the
                ' status bar and nothing is saved.
                Dim other = FlightConfig.LoadFrom(path)
                If merge Then
                    Dim count = _config.MergeFrom(other)
                    ShowStatus(Lang.L($"{count} binding(s) ajouté(s).", $"{count} binding(s) added."), True)
                Else
                    _config.ReplaceWith(other)
                    ' Replacing also brings in the imported simulator settings, so the boxes are
                    ' refreshed. The running link is not restarted here; it changes only on the
                    ' next Save in the Simulator tab.
                    ShowSimulatorSettings()
                    ShowStatus(Lang.L($"Configuration importée : {path}", $"Configuration imported: {path}"), True)
                End If
                ' Save is inside the Try block, so a write error is reported in the status bar as
                ' well.
                _config.Save()
                RefreshMappings()
            Catch ex As Exception
                ShowStatus(ex.Message, False)
            End Try
        End Sub

        Private Async Sub OnExport(sender As Object, e As Interactivity.RoutedEventArgs)
            ' The picker suggests the configuration's own file name and adds a .json extension
            ' when none is typed.
            Dim picked = Await StorageProvider.SaveFilePickerAsync(New FilePickerSaveOptions() With {
                .Title = Lang.L("Exporter la configuration", "Export the configuration"),
                .SuggestedFileName = FlightConfig.FileName, .DefaultExtension = "json"})
            Dim path = picked?.TryGetLocalPath()
            If path Is Nothing Then Return
            Try
                ' The in-memory configuration is written to the chosen path.
                _config.Save(path)
                ShowStatus(Lang.L($"Exporté : {path}", $"Exported: {path}"), True)
            Catch ex As Exception
                ShowStatus(ex.Message, False)
            End Try
        End Sub
    End Class
End Namespace
