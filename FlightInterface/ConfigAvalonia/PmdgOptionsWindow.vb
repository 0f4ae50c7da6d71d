Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Platform.Storage
Imports System.IO
Imports FlightInterface.SimAdapters

Namespace ConfigAvalonia
    ''' <summary>
    ''' Fenêtre "PMDG SDK" : liste les installations PMDG 737 détectées, indique en clair les clés
    ''' manquantes de la section [SDK] du "737_Options.ini", et sait activer la section ou créer le fichier.
    ''' </summary>
    Public NotInheritable Class PmdgOptionsWindow
        Inherits Window

        ''' <summary>
        ''' Refresh rebuilds this panel from scratch, so it shows the installs found on disk at the
        ''' last refresh: either one bordered row per install or a single warning text.
        ''' </summary>
        Private ReadOnly ListPanel As New StackPanel() With {.Spacing = 8}
        ''' <summary>
        ''' Enable and OnSaveAs share this status line: green text on success, firebrick text with
        ''' the exception message on failure. Refresh never touches it, so the last outcome stays
        ''' visible after the list is rebuilt.
        ''' </summary>
        Private ReadOnly ResultLabel As New TextBlock() With {.TextWrapping = TextWrapping.Wrap}

        Public Sub New()
            Title = "FlightInterface — PMDG SDK"
            Icon = GuiEntry.AppIcon()
            Width = 640
            ' The width stays fixed at 640 while the height follows the content, so the window
            ' grows or shrinks as Refresh adds or removes install rows.
            Me.SizeToContent = Avalonia.Controls.SizeToContent.Height
            CanResize = False
            Me.WindowStartupLocation = Avalonia.Controls.WindowStartupLocation.CenterOwner

            Dim saveAsBtn As New Button() With {.Content = Lang.L("Enregistrer le fichier sous…", "Save the file as…")}
            Dim refreshBtn As New Button() With {.Content = Lang.L("Actualiser", "Refresh")}
            Dim closeBtn As New Button() With {.Content = Lang.L("Fermer", "Close"), .IsCancel = True}
            Dim buttonRow As New StackPanel() With {
                .Orientation = Orientation.Horizontal,
                .Spacing = 8,
                .HorizontalAlignment = HorizontalAlignment.Right
            }
            buttonRow.Children.Add(saveAsBtn)
            buttonRow.Children.Add(refreshBtn)
            buttonRow.Children.Add(closeBtn)

            Dim root As New StackPanel() With {.Margin = New Thickness(16), .Spacing = 12}
            root.Children.Add(New TextBlock() With {
                .TextWrapping = TextWrapping.Wrap,
                .Foreground = Brushes.Gray,
                .Text = Lang.L("Les afficheurs du MCP, la position des sélecteurs et les écrans des FMS ont besoin de la section [SDK] ",
                               "The MCP displays, the selector positions and the FMS screens need the [SDK] section ") &
                        Lang.L("du fichier ", "of the aircraft's ") & "737_Options.ini" &
                        Lang.L(" de l'avion. Fermez MSFS (ou rechargez l'avion) après l'activation.",
                               " file. Close MSFS (or reload the aircraft) after enabling it.")
            })
            root.Children.Add(ListPanel)
            root.Children.Add(ResultLabel)
            root.Children.Add(buttonRow)
            Content = root

            ' Fills the list once before the window is shown; the Refresh button and every Enable
            ' call rebuild it later.
            Refresh()

            AddHandler refreshBtn.Click, Sub() Refresh()
            AddHandler closeBtn.Click, Sub() Close()

            ' Save As works even when no install is detected, which is the route the empty-list
            ' message points the user to.
            AddHandler saveAsBtn.Click, AddressOf OnSaveAs
        End Sub

        Private Sub Refresh()
            ' Clearing first keeps rows from piling up on each Refresh.
            ListPanel.Children.Clear()
            Dim installs = PmdgOptionsFile.FindInstalls()
            ' When no install is found, only the warning text is shown, and the method returns
            ' before any row or Enable button exists.
            If installs.Count = 0 Then
                ListPanel.Children.Add(New TextBlock() With {
                    .TextWrapping = TextWrapping.Wrap,
                    .Foreground = Brushes.DarkOrange,
                    .Text = Lang.L(
                        "Aucun PMDG 737 trouvé dans les dossiers habituels de MSFS. Lancez une fois l'avion dans MSFS, puis Actualiser, ",
                        "No PMDG 737 found in the usual MSFS folders. Load the aircraft once in MSFS, then Refresh, ") &
                        Lang.L("ou enregistrez le fichier et copiez-le dans le dossier work du package PMDG.",
                               "or save the file and copy it into the work folder of the PMDG package.")
                })
                Return
            End If
            For Each install In installs
                ' This local copy is captured by the Enable lambda below, so each row's button
                ' acts on its own install.
                Dim inst = install
                Dim missing = inst.MissingKeys
                Dim state As String
                Dim stateColor As IBrush
                ' Exists is checked before MissingKeys, so a missing file is reported as missing
                ' whatever MissingKeys holds. Only an existing file with an empty list counts as
                ' enabled.
                If Not inst.Exists Then
                    state = Lang.L("fichier absent", "file missing")
                    stateColor = Brushes.DarkOrange
                ElseIf missing.Length = 0 Then
                    state = Lang.L("SDK activé", "SDK enabled")
                    stateColor = Brushes.SeaGreen
                Else
                    ' Example: if keys A and B are missing, the text reads "to enable: A, B".
                    state = Lang.L("à activer : ", "to enable: ") & String.Join(", ", missing)
                    stateColor = Brushes.DarkOrange
                End If

                Dim text As New StackPanel() With {.Spacing = 2}
                text.Children.Add(New TextBlock() With {.Text = inst.Label, .FontWeight = FontWeight.SemiBold})
                text.Children.Add(New TextBlock() With {.Text = state, .Foreground = stateColor})
                text.Children.Add(New TextBlock() With {
                    .Text = inst.OptionsPath,
                    .Foreground = Brushes.Gray,
                    .FontSize = 11.0,
                    .TextTrimming = TextTrimming.CharacterEllipsis
                })
                ' The label switches to Create when the file does not exist, but the button is
                ' enabled only while MissingKeys is non-empty, whatever Exists says.
                Dim enableBtn As New Button() With {
                    .Content = If(inst.Exists, Lang.L("Activer", "Enable"), Lang.L("Créer", "Create")),
                    .IsEnabled = missing.Length > 0,
                    .VerticalAlignment = VerticalAlignment.Center,
                    .MinWidth = 80
                }
                AddHandler enableBtn.Click, Sub() Enable(inst)

                Dim row As New DockPanel()
                ' A DockPanel's last child fills the remaining space. The button is therefore
                ' docked right and added first, and the text added after it takes the rest of the
                ' width.
                DockPanel.SetDock(enableBtn, Dock.Right)
                row.Children.Add(enableBtn)
                row.Children.Add(text)
                ListPanel.Children.Add(New Border() With {
                    .BorderBrush = New SolidColorBrush(Color.FromArgb(&H40, &H80, &H80, &H80), 1.0),
                    .BorderThickness = New Thickness(1),
                    .CornerRadius = New CornerRadius(6),
                    .Padding = New Thickness(10),
                    .Child = row
                })
            Next
        End Sub

        Private Sub Enable(install As PmdgOptionsFile.Install)
            Try
                ' EnableSdk returns a backup path. An empty string is read as "no previous file",
                ' so the message reports a creation rather than a backup.
                Dim backup = PmdgOptionsFile.EnableSdk(install.OptionsPath)
                ResultLabel.Foreground = Brushes.SeaGreen
                ResultLabel.Text = If(backup = "",
                                      Lang.L($"Fichier créé : {install.OptionsPath}", $"File created: {install.OptionsPath}"),
                                      Lang.L($"Section [SDK] activée. Sauvegarde de l'ancien fichier : {backup}",
                                             $"[SDK] section enabled. Backup of the old file: {backup}")) & vbLf &
                                     Lang.L("Rechargez l'avion dans MSFS pour que le réglage soit pris en compte.",
                                            "Reload the aircraft in MSFS for the setting to take effect.")
            Catch ex As Exception
                ' Any exception from EnableSdk is shown here instead of escaping the click
                ' handler.
                ResultLabel.Foreground = Brushes.Firebrick
                ResultLabel.Text = Lang.L("Échec : ", "Failed: ") & ex.Message
            End Try
            ' Runs after success and failure alike, so the row states and button availability
            ' match what is now on disk.
            Refresh()
        End Sub

        ''' <summary>
        ''' Enregistre un "737_Options.ini" chez l'utilisateur (Bureau, disque…) : s'il en a déjà
        ''' un, la section [SDK] est simplement activée dedans ; sinon on en crée un avec la
        ''' section [SDK], à copier dans le dossier work du package PMDG.
        ''' </summary>
        Private Async Sub OnSaveAs(sender As Object, e As RoutedEventArgs)
            ' The handler is an Async Sub so it can await the picker; the path is read only after
            ' the dialog closes.
            Dim picked = Await StorageProvider.SaveFilePickerAsync(New FilePickerSaveOptions() With {
                .Title = Lang.L("Enregistrer ", "Save ") & "737_Options.ini",
                .SuggestedFileName = "737_Options.ini",
                .DefaultExtension = "ini"
            })
            ' picked is Nothing when the dialog is cancelled, and TryGetLocalPath gives Nothing
            ' for a location with no local file path. In both cases the handler ends without a
            ' message.
            Dim path = If(picked Is Nothing, Nothing, picked.TryGetLocalPath())
            If path Is Nothing Then Return ' annulé
            Try
                ' An existing file is edited in place by EnableSdk, and the backup path it returns
                ' is not shown here. A new file gets only the SdkSection text.
                If File.Exists(path) Then
                    PmdgOptionsFile.EnableSdk(path)
                Else
                    File.WriteAllText(path, PmdgOptionsFile.SdkSection)
                End If
                ResultLabel.Foreground = Brushes.SeaGreen
                ResultLabel.Text = Lang.L($"Enregistré : {path}", $"Saved: {path}") & vbLf &
                                   Lang.L("Copiez-le dans le dossier work du package PMDG (ex. …\LocalState\packages\pmdg-aircraft-738\work).",
                                          "Copy it into the work folder of the PMDG package (e.g. …\LocalState\packages\pmdg-aircraft-738\work).")
            Catch ex As Exception
                ' Failures appear in the same status line as Enable. OnSaveAs never calls Refresh,
                ' so the install rows stay as they were.
                ResultLabel.Foreground = Brushes.Firebrick
                ResultLabel.Text = Lang.L("Échec : ", "Failed: ") & ex.Message
            End Try
        End Sub
    End Class
End Namespace
