Imports System.Text

Namespace SimAdapters

    ' One job: find the PMDG 737 SDK options file on this machine and turn the SDK on.
    '
    ' The options file lives per aircraft package, in the "work" folder of that package.
    ' [SDK] EnableDataBroadcast=1 turns on the data the program reads; the CDU keys turn on
    ' the FMC screens.
    '
    ' Pure: no UI, no MessageBox. This module does the finding and the writing; path knowledge
    ' (work-folder layout) lives here and only here.
    Public Module PmdgOptionsFile

        ''' <summary>
        ''' Joined onto each install's work folder by Install.OptionsPath, so every edition and
        ''' package uses the same file name.
        ''' </summary>
        Public Const FileName As String = "737_Options.ini"

        ' The keys we need, each set to 1.
        Public ReadOnly SdkKeys As String() = {"EnableDataBroadcast", "EnableCDUBroadcast.0", "EnableCDUBroadcast.1"}

        ' A fresh [SDK] section, written verbatim when there is no options file at all.
        ' Exported for anyone who would rather add the lines by hand.
        Public ReadOnly Property SdkSection As String =
            "[SDK]" & vbCrLf & String.Join(vbCrLf, SdkKeys.Select(Function(k) k & "=1")) & vbCrLf

        ' Where the 737 package might be, per sim edition and store.
        Public Function SearchRoots() As (Label As String, Root As String)()
            ' Microsoft Store roots are built under the local application-data folder and Steam
            ' roots under the roaming one; a root that does not exist on this machine is skipped
            ' later by FindInstalls.
            Dim local As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Dim roaming As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            Return New (String, String)() {
                ("MSFS 2020 (Microsoft Store)", IO.Path.Combine(local, "Packages", "Microsoft.FlightSimulator_8wekyb3d8bbwe", "LocalState", "packages")),
                ("MSFS 2020 (Steam)", IO.Path.Combine(roaming, "Microsoft Flight Simulator", "Packages")),
                ("MSFS 2024 (Microsoft Store)", IO.Path.Combine(local, "Packages", "Microsoft.Limitless_8wekyb3d8bbwe", "LocalState", "WASM", "MSFS2024")),
                ("MSFS 2024 (Steam)", IO.Path.Combine(roaming, "Microsoft Flight Simulator 2024", "WASM", "MSFS2024"))}
        End Function

        ' One PMDG package on this machine — the 737's options file lives in its work folder.
        Public NotInheritable Class Install
            Public Property Label As String = ""      ' shown to the user, e.g. "MSFS 2020 (Steam) · pmdg-aircraft-737"
            Public Property WorkFolder As String = "" ' ...\pmdg-aircraft-737\work
            ' The options file for this install (the file may not exist yet).
            Public ReadOnly Property OptionsPath As String
                Get
                    ' Recomputed on every read, so changing WorkFolder moves OptionsPath, Exists
                    ' and MissingKeys with it.
                    Return IO.Path.Combine(WorkFolder, FileName)
                End Get
            End Property
            ''' <summary>
            ''' Checks the disk on each read; the result is not cached.
            ''' </summary>
            Public ReadOnly Property Exists As Boolean
                Get
                    Return IO.File.Exists(OptionsPath)
                End Get
            End Property
            ' SDK keys that are not yet "1".
            Public ReadOnly Property MissingKeys As String()
                Get
                    ' Qualified with the module name because this property's own name would
                    ' otherwise hide the module function; the file is reread on every access.
                    Return PmdgOptionsFile.MissingKeys(OptionsPath)
                End Get
            End Property
        End Class

        ' Every 737 package we can find, in name order per root (several aircraft may live on
        ' the same machine). Empty list = PMDG not installed here at all.
        Public Function FindInstalls() As List(Of Install)
            Dim found As New List(Of Install)
            For Each root As (Label As String, Root As String) In SearchRoots()
                Try
                    ' A missing root is skipped here rather than left to throw in GetDirectories.
                    If Not IO.Directory.Exists(root.Root) Then Continue For
                    ' The wildcard matches any package folder whose name begins
                    ' "pmdg-aircraft-73", so several variants under one root each become a
                    ' separate Install, sorted by full path.
                    For Each dir As String In IO.Directory.GetDirectories(root.Root, "pmdg-aircraft-73*").OrderBy(Function(d) d)
                        found.Add(New Install() With {
                            .Label = $"{root.Label} · {IO.Path.GetFileName(dir)}",
                            .WorkFolder = IO.Path.Combine(dir, "work")})
                    Next
                Catch
                    ' A machine that cannot enumerate a store folder (no permission, odd reparse
                    ' point) is not a reason to die — that root is skipped.
                End Try
            Next
            Return found
        End Function

        ' Returns which SDK keys are not yet set to 1 (no file, no [SDK] section, key missing,
        ' or value not 1).
        Public Function MissingKeys(optionsPath As String) As String()
            Dim sdk As Dictionary(Of String, String) = ReadSdkSection(optionsPath)
            ' A key counts as set only when its trimmed value is exactly "1". For example, a
            ' section holding EnableDataBroadcast=1 and EnableCDUBroadcast.0=0 yields
            ' EnableCDUBroadcast.0 and EnableCDUBroadcast.1.
            Return SdkKeys.Where(Function(k) Not sdk.TryGetValue(k, Nothing) OrElse sdk(k) <> "1").ToArray()
        End Function

        ' Key→value map of the [SDK] section; empty map when there is no file/section yet.
        ' Caseless key names; the section match is caseless too.
        Private Function ReadSdkSection(optionsPath As String) As Dictionary(Of String, String)
            Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            If Not IO.File.Exists(optionsPath) Then Return values

            ' Every header line resets this flag, so a second [SDK] section is read as well, and a
            ' key repeated later overwrites the earlier value.
            Dim inSdk As Boolean = False
            For Each raw As String In IO.File.ReadAllLines(optionsPath)
                ' Stripping the comment first means "[SDK] ; note" still counts as the header, but
                ' a ';' inside a value also cuts the value short.
                Dim line As String = StripComment(raw)
                If line.StartsWith("["c) Then
                    inSdk = line.Equals("[SDK]", StringComparison.OrdinalIgnoreCase)
                ElseIf inSdk AndAlso line.Contains("="c) Then
                    Dim eq As Integer = line.IndexOf("="c)
                    ' Splits at the first '='. For example, "a = b=c" gives the key "a" and the
                    ' value "b=c".
                    values(line.Substring(0, eq).Trim()) = line.Substring(eq + 1).Trim()
                End If
            Next
            Return values
        End Function

        Private Function StripComment(line As String) As String
            ' For example, "  EnableDataBroadcast=1 ; on" becomes "EnableDataBroadcast=1".
            Dim semicolon As Integer = line.IndexOf(";"c)
            Return If(semicolon >= 0, line.Substring(0, semicolon), line).Trim()
        End Function

        ' Makes sure the keys are there, creating the file or the section if necessary.
        ' The file is written as UTF-8 without BOM. Edits are keyed and line-targeted (values
        ' rewritten in place, inserted before the next section header), so the rest of the file
        ' is carried over. A .bak-flightinterface copy precedes any change to an existing file.
        ' Returns the backup path ("" when nothing was changed or no backup was taken).
        Public Function EnableSdk(optionsPath As String) As String
            If Not IO.File.Exists(optionsPath) Then
                ' Nothing to back up, nothing to preserve — create the file outright.
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(optionsPath))
                ' A new file gets only the three keys under [SDK]. The empty return tells the
                ' caller that no backup was taken.
                IO.File.WriteAllText(optionsPath, SdkSection, New UTF8Encoding(False))
                Return ""
            End If
            ' When every key is already 1, the method returns before any backup or write, so
            ' repeated calls leave the file untouched.
            If MissingKeys(optionsPath).Length = 0 Then Return ""

            Dim backup As String = optionsPath & ".bak-flightinterface"
            ' A byte-for-byte copy made before the edit; a backup left by an earlier run is
            ' overwritten.
            IO.File.WriteAllBytes(backup, IO.File.ReadAllBytes(optionsPath))

            Dim lines As List(Of String) = IO.File.ReadAllLines(optionsPath).ToList()
            ' Only the first [SDK] header is edited here, even though ReadSdkSection also reads
            ' any later [SDK] sections.
            Dim sdkHeader As Integer = lines.FindIndex(Function(l) StripComment(l).Equals("[SDK]", StringComparison.OrdinalIgnoreCase))
            If sdkHeader < 0 Then
                ' No [SDK] section at all — add it at the end, with a blank line before it
                ' unless the file already ends with one.
                If lines.Count > 0 AndAlso lines(lines.Count - 1).Trim() <> "" Then lines.Add("")
                ' TrimEnd drops the trailing CRLF so the split yields the header and three key
                ' lines with no empty last entry.
                lines.AddRange(SdkSection.TrimEnd().Split({vbCrLf}, StringSplitOptions.None))
            Else
                ' Existing [SDK] section: rewrite the keys in place, insert the missing ones just
                ' before the next section header (or at the very end if [SDK] runs to the end).
                Dim insertAt As Integer = lines.FindIndex(sdkHeader + 1, Function(l) StripComment(l).StartsWith("["c))
                If insertAt < 0 Then insertAt = lines.Count
                For Each key As String In SdkKeys
                    Dim written As Boolean = False
                    ' Every matching line in the section is rewritten, so duplicates all become
                    ' "key=1". Any trailing comment on those lines is lost, and the key takes the
                    ' spelling used in SdkKeys.
                    For i As Integer = sdkHeader + 1 To insertAt - 1
                        Dim line As String = StripComment(lines(i))
                        Dim eq As Integer = line.IndexOf("="c)
                        ' eq > 0 skips lines that start with '=' and lines with no '='.
                        If eq > 0 AndAlso line.Substring(0, eq).Trim().Equals(key, StringComparison.OrdinalIgnoreCase) Then
                            lines(i) = key & "=1"
                            written = True
                        End If
                    Next
                    If Not written Then
                        lines.Insert(insertAt, key & "=1")
                        insertAt += 1
                    End If
                Next
            End If

            ' The whole file is rewritten from the edited line list, without a byte-order mark.
            IO.File.WriteAllLines(optionsPath, lines, New UTF8Encoding(False))
            ' Reached only after a change to an existing file, so the backup path is returned just
            ' when a backup was taken.
            Return backup
        End Function

    End Module

End Namespace
