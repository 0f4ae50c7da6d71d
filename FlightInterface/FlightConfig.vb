Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports FlightInterface.SimAdapters

''' <summary>
''' Configuration utilisateur persistante (fichier JSON), réutilisée aux
''' prochains démarrages. Contient le simulateur cible, la source de
''' télémétrie (adresse + port), quelques réglages spécifiques et la table des
''' surcharges de commandes par bouton matériel.
''' </summary>
Public Class FlightConfig
    Public Const FileName As String = "flightconfig.json"

    Public Property Simulator As String = "msfs"
    Public Property Host As String = HardwareDefaults.Host
    Public Property Port As Integer = HardwareDefaults.Port
    Public Property PmdgMcpOffset As String = ""
    Public Property XPlaneBacklightDataref As String = "sim/cockpit2/switches/panel_brightness_ratio[0]"

    Public Property XPlaneBacklightDatarefFo As String = "sim/cockpit2/switches/panel_brightness_ratio[1]"

    ''' <summary>Télémétrie simulateur, activée par défaut.</summary>
    Public Property Telemetry As Boolean = True

    ''' <summary>Offset mémoire du MCP PMDG saisi par l'utilisateur. Stocké en chaîne hexadécimale, avec ou sans préfixe « 0x » ; vide ou invalide = 26048 par défaut.</summary>
    Function PmdgMcpOffsetValue() As Integer
        ' Examples: "0x1A" and "1a" both give 26. "", "zz", "0" and "FFFFFFFF" all give 26048,
        ' because the last one parses as -1.
        Dim s = If(PmdgMcpOffset, "").Trim()
        If s.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then s = s.Substring(2)
        Dim n As Integer
        If Integer.TryParse(s, Globalization.NumberStyles.HexNumber, Nothing, n) AndAlso n > 0 Then Return n
        Return 26048
    End Function

    ' Table brute « Mappings » du fichier JSON, conservée telle quelle.
    <JsonPropertyName("Mappings")>
    Public Property MappingsRaw As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))()

    <JsonPropertyName("DeviceMappings")>
    Public Property DeviceMappingsRaw As Dictionary(Of String, Dictionary(Of String, Object)) = New Dictionary(Of String, Dictionary(Of String, Object))()

    ' Overrides par instance de bouton 
    <JsonIgnore>
    Public Property DeviceMappings As Dictionary(Of String, Dictionary(Of Integer, ButtonBinding)) = New Dictionary(Of String, Dictionary(Of Integer, ButtonBinding))()

    ' Libellé affiché par clé de device
    Public Property DeviceNames As Dictionary(Of String, String) = New Dictionary(Of String, String)()

    ' Options JSON partagées par Load, LoadFrom et Save.
    Private Shared ReadOnly JsonOpts As JsonSerializerOptions = BuildJsonOpts()

    Private Shared Function BuildJsonOpts() As JsonSerializerOptions
        ' Les enums sont sérialisées en texte lisible.
        Dim opts As New JsonSerializerOptions With {
            .WriteIndented = True
        }
        opts.Converters.Add(New JsonStringEnumConverter())
        Return opts
    End Function

    ''' <summary>Répertoire dédié dans le profil utilisateur (AppData) :
    ''' flightconfig.json y est lu/écrit.</summary>
    Public Shared ReadOnly Property ConfigDir As String
        Get
            Dim app = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            ' Falls back to the executable's folder when no AppData folder is available.
            If String.IsNullOrEmpty(app) Then app = AppContext.BaseDirectory
            Return Path.Combine(app, "FlightInterface")
        End Get
    End Property

    Public Shared ReadOnly Property DefaultPath As String
        Get
            Return Path.Combine(ConfigDir, FileName)
        End Get
    End Property

    ''' <summary>Fichier installeur des bindings par défaut
    ''' (default-flightconfig.json à côté de l'exe). Amorce le profil
    ''' utilisateur au premier lancement.</summary>
    Public Shared ReadOnly Property DefaultsPath As String
        Get
            Return Path.Combine(AppContext.BaseDirectory, "default-flightconfig.json")
        End Get
    End Property

    ''' <summary>Emplacement legacy (à côté de l'exe) des anciennes installations.
    ''' Copié dans le profil utilisateur au premier Load si celui-ci est absent ;
    ''' l'ancien fichier est laissé en place.</summary>
    Public Shared ReadOnly Property LegacyPath As String
        Get
            Return Path.Combine(AppContext.BaseDirectory, FileName)
        End Get
    End Property

    ''' <summary>
    ''' Charge la configuration depuis le profil utilisateur. Si
    ''' flightconfig.json est absent, il est amorcé par copie du fichier legacy,
    ''' à défaut du fichier installeur ; si la copie échoue, le fichier source
    ''' est lu directement. Sans fichier lisible : CreateDefault.
    ''' </summary>
    Public Shared Function Load(Optional path As String = Nothing) As FlightConfig
        If path Is Nothing Then path = DefaultPath

        ' Premier lancement : migrer la configuration legacy dans le profil.
        If path = DefaultPath AndAlso Not File.Exists(path) AndAlso File.Exists(LegacyPath) Then
            Try
                Directory.CreateDirectory(ConfigDir)
                File.Copy(LegacyPath, path)
            Catch
                ' Once path points at the legacy file, the installer step below is skipped and the
                ' legacy file is read in place.
                path = LegacyPath ' migration impossible : repli legacy
            End Try
        End If
        ' À défaut, amorcer le profil par la copie du fichier installeur.
        If path = DefaultPath AndAlso Not File.Exists(path) AndAlso File.Exists(DefaultsPath) Then
            Try
                Directory.CreateDirectory(ConfigDir)
                File.Copy(DefaultsPath, path)
            Catch
                path = DefaultsPath
            End Try
        End If

        ' An unreadable or malformed file falls through to CreateDefault, and nothing is written
        ' back here.
        If File.Exists(path) Then
            Try
                Dim cfg = JsonSerializer.Deserialize(Of FlightConfig)(File.ReadAllText(path), JsonOpts)
                If cfg IsNot Nothing Then
                    ' Filets côté consommateur : un fichier édité à la main peut
                    ' omettre la section Mappings.
                    If cfg.MappingsRaw Is Nothing Then cfg.MappingsRaw = New Dictionary(Of String, Dictionary(Of String, String))()
                    If cfg.DeviceNames Is Nothing Then cfg.DeviceNames = New Dictionary(Of String, String)()
                    ' The JSON fills only DeviceMappingsRaw, because DeviceMappings is ignored by
                    ' the serializer, so the typed table must be rebuilt after every
                    ' deserialization.
                    cfg.DeviceMappings = ConvertRaw(cfg.DeviceMappingsRaw)
                    Return cfg
                End If
            Catch
                ' lecture non aboutie : revenir à la config par défaut
            End Try
        End If
        Return CreateDefault()
    End Function

    ''' <summary>
    ''' Lit la configuration au chemin donné, sans toucher à la config active ni
    ''' au profil utilisateur (flux d'import/merge de bindings pour le partage).
    ''' Exige une configuration FlightInterface : la présence de la clé
    ''' DeviceMappings distingue une configuration valide d'un fichier .json
    ''' quelconque. Lève sinon InvalidDataException.
    ''' </summary>
    Public Shared Function LoadFrom(path As String) As FlightConfig
        Dim json = File.ReadAllText(path)
        Using doc = JsonDocument.Parse(json)
            Dim dm As JsonElement
            ' Checked on the raw document because a file without the key still deserializes, with
            ' DeviceMappingsRaw left at its empty initializer, so the null test below could not
            ' tell an arbitrary JSON object from a configuration.
            If doc.RootElement.ValueKind <> JsonValueKind.Object OrElse Not doc.RootElement.TryGetProperty("DeviceMappings", dm) Then
                Throw New InvalidDataException("Ce fichier n'est pas une configuration FlightInterface.")
            End If
        End Using
        Dim cfg = JsonSerializer.Deserialize(Of FlightConfig)(json, JsonOpts)
        ' This catches an explicit "DeviceMappings": null, or a file whose root is the literal
        ' null.
        If cfg Is Nothing OrElse cfg.DeviceMappingsRaw Is Nothing Then
            Throw New InvalidDataException("Ce fichier n'est pas une configuration FlightInterface.")
        End If
        If cfg.MappingsRaw Is Nothing Then cfg.MappingsRaw = New Dictionary(Of String, Dictionary(Of String, String))()
        If cfg.DeviceNames Is Nothing Then cfg.DeviceNames = New Dictionary(Of String, String)()
        cfg.DeviceMappings = ConvertRaw(cfg.DeviceMappingsRaw)
        Return cfg
    End Function

    ''' <summary>
    ''' Intègre de façon additive les bindings/libellés d'une autre config dans
    ''' celle-ci (« Ajouter »). Les paramètres généraux sont laissés en place.
    ''' Retourne le nombre de bindings intégrés.
    ''' </summary>
    Public Function MergeFrom(other As FlightConfig) As Integer
        Dim count = 0
        For Each device In other.DeviceMappings
            For Each kv In device.Value
                ' Cloned so that this config never shares binding objects with the imported one.
                ' An existing binding at the same index is overwritten and still counted.
                SetDeviceMapping(device.Key, kv.Key, kv.Value.Clone())
                count += 1
            Next
        Next
        For Each name In other.DeviceNames
            ' An imported label replaces the local label for the same device key.
            DeviceNames(name.Key) = name.Value
        Next
        Return count
    End Function

    ''' <summary>
    ''' Remplace les réglages et bindings de cette instance par ceux de
    ''' « other » ; les libellés et les bindings sont copiés.
    ''' </summary>
    Public Sub ReplaceWith(other As FlightConfig)
        Simulator = other.Simulator
        Host = other.Host
        Port = other.Port
        PmdgMcpOffset = other.PmdgMcpOffset
        XPlaneBacklightDataref = other.XPlaneBacklightDataref
        XPlaneBacklightDatarefFo = other.XPlaneBacklightDatarefFo
        Telemetry = other.Telemetry
        MappingsRaw = other.MappingsRaw
        DeviceNames = New Dictionary(Of String, String)(other.DeviceNames)
        ' Each binding is cloned, so later edits here do not reach "other". Labels are copied into
        ' a new dictionary.
        DeviceMappings = other.DeviceMappings.ToDictionary(Function(d) d.Key, Function(d) d.Value.ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value.Clone()))
    End Sub

    ''' <summary>
    ''' Persiste dans le profil utilisateur (ou au chemin donné) : les bindings
    ''' typés sont d'abord aplatis dans DeviceMappingsRaw avant la sérialisation.
    ''' </summary>
    Public Sub Save(Optional path As String = Nothing)
        If path Is Nothing Then path = DefaultPath
        Dim dir = System.IO.Path.GetDirectoryName(path)
        ' A bare file name has no directory part, and nothing is created for it.
        If Not String.IsNullOrEmpty(dir) Then IO.Directory.CreateDirectory(dir)
        ' DeviceMappings is not serialized, so the typed table is flattened first. Otherwise edits
        ' made since loading would be lost.
        DeviceMappingsRaw = FlattenTyped(DeviceMappings)
        IO.File.WriteAllText(path, JsonSerializer.Serialize(Me, JsonOpts))
    End Sub

    Private Shared Function ConvertRaw(raw As Dictionary(Of String, Dictionary(Of String, Object))) As Dictionary(Of String, Dictionary(Of Integer, ButtonBinding))
        Dim typed As New Dictionary(Of String, Dictionary(Of Integer, ButtonBinding))()
        If raw Is Nothing Then Return typed
        For Each device In raw
            Dim inner As New Dictionary(Of Integer, ButtonBinding)()
            If device.Value IsNot Nothing Then
                For Each kv In device.Value
                    Dim idx As Integer
                    ' Keys that are not integers are dropped silently. A device whose entries are
                    ' all invalid is still kept, with an empty table.
                    If Integer.TryParse(kv.Key, idx) Then
                        Dim b = ParseBinding(kv.Value)
                        ' Entries with no recognized command are not loaded, matching the rule
                        ' that an empty binding is never stored.
                        If b IsNot Nothing AndAlso Not b.IsEmpty Then inner(idx) = b
                    End If
                Next
            End If
            typed(device.Key) = inner
        Next
        Return typed
    End Function

    Private Shared Function ParseBinding(value As Object) As ButtonBinding
        ' Object-typed dictionary values arrive from System.Text.Json as JsonElement. Any other
        ' runtime type is ignored.
        If Not (TypeOf value Is JsonElement) Then Return Nothing
        Dim el = CType(value, JsonElement)
        Select Case el.ValueKind
            Case JsonValueKind.String
                ' The plain string form is shorthand for a press-only binding. An unknown command
                ' name leaves it empty, so it is dropped.
                Return New ButtonBinding With {.OnPress = ParseCmd(el.GetString())}
            Case JsonValueKind.Object
                Dim b As New ButtonBinding()
                For Each prop As JsonProperty In el.EnumerateObject()
                    Dim isStr = prop.Value.ValueKind = JsonValueKind.String
                    If isStr AndAlso prop.Name.Equals("onPress", StringComparison.OrdinalIgnoreCase) Then
                        b.OnPress = ParseCmd(prop.Value.GetString())
                    ElseIf isStr AndAlso prop.Name.Equals("onRelease", StringComparison.OrdinalIgnoreCase) Then
                        b.OnRelease = ParseCmd(prop.Value.GetString())
                    ElseIf prop.Name.Equals("autoRepeat", StringComparison.OrdinalIgnoreCase) Then
                        ' Any value other than JSON true, including the string "true", turns
                        ' repetition off.
                        b.AutoRepeat = (prop.Value.ValueKind = JsonValueKind.True)
                    ElseIf prop.Name.Equals("repeatDelayMs", StringComparison.OrdinalIgnoreCase) Then
                        If prop.Value.ValueKind = JsonValueKind.Number Then
                            Dim n As Integer
                            ' A non-integer such as 1.5 keeps the default of 500. 9000 is clamped
                            ' to 5000.
                            If prop.Value.TryGetInt32(n) Then b.RepeatDelayMs = Math.Clamp(n, 0, 5000)
                        End If
                    ElseIf prop.Name.Equals("repeatIntervalMs", StringComparison.OrdinalIgnoreCase) Then
                        If prop.Value.ValueKind = JsonValueKind.Number Then
                            Dim n As Integer
                            ' The floor of 10 ms bounds the repeat rate. For example, 2 becomes 10
                            ' and 6000 becomes 5000.
                            If prop.Value.TryGetInt32(n) Then b.RepeatIntervalMs = Math.Clamp(n, 10, 5000)
                        End If
                    End If
                Next
                Return b
            Case Else
                Return Nothing ' Null / Nombre / Tableau : ignorés
        End Select
    End Function

    Private Shared Function ParseCmd(text As String) As Cmd?
        Dim c As Cmd
        ' The match ignores case, so "onPress": "xyz" or a blank value leaves that action unset.
        If Not String.IsNullOrWhiteSpace(text) AndAlso [Enum].TryParse(Of Cmd)(text, True, c) Then Return c
        Return Nothing
    End Function

    Private Shared Function FlattenTyped(typed As Dictionary(Of String, Dictionary(Of Integer, ButtonBinding))) As Dictionary(Of String, Dictionary(Of String, Object))
        Dim raw As New Dictionary(Of String, Dictionary(Of String, Object))()
        If typed Is Nothing Then Return raw
        For Each device In typed
            Dim inner As New Dictionary(Of String, Object)()
            If device.Value IsNot Nothing Then
                ' Sorted by index so that saved files keep a stable order from one save to the
                ' next.
                For Each kv In device.Value.OrderBy(Function(e) e.Key)
                    If kv.Value Is Nothing OrElse kv.Value.IsEmpty Then Continue For
                    ' Invariant culture makes the key a plain digit string that ConvertRaw can
                    ' parse back.
                    inner(kv.Key.ToString(Globalization.CultureInfo.InvariantCulture)) = New BindingJson With {
                        .OnPress = kv.Value.OnPress?.ToString(),
                        .OnRelease = kv.Value.OnRelease?.ToString(),
                        .AutoRepeat = If(kv.Value.AutoRepeat, CType(True, Boolean?), Nothing),
                        .RepeatDelayMs = If(kv.Value.AutoRepeat, CType(kv.Value.RepeatDelayMs, Integer?), Nothing),
                        .RepeatIntervalMs = If(kv.Value.AutoRepeat, CType(kv.Value.RepeatIntervalMs, Integer?), Nothing)
                    }
                Next
            End If
            raw(device.Key) = inner
        Next
        Return raw
    End Function

    ''' <summary>
    ''' A missing file gives "xplane" here, while a file that omits Simulator keeps the property
    ''' default "msfs".
    ''' </summary>
    Public Shared Function CreateDefault() As FlightConfig
        ' Premier usage : X-Plane en local, avec les libellés des devices connus.
        Dim cfg As New FlightConfig With {
            .Simulator = HardwareDefaults.Simulator,
            .Host = HardwareDefaults.Host,
            .Port = HardwareDefaults.Port
        }
        For Each kv In HardwareDefaults.DeviceNames
            cfg.DeviceNames(kv.Key) = kv.Value
        Next
        Return cfg
    End Function


    ''' <summary>Bindings typés d'un device, indexés par l'indice hardware.</summary>
    Public Function MapForDevice(deviceKey As String) As IReadOnlyDictionary(Of Integer, ButtonBinding)
        Dim inner As Dictionary(Of Integer, ButtonBinding) = Nothing
        ' For a known device this returns the stored dictionary itself, so later changes show
        ' through. For an unknown device it returns a fresh empty one that is not kept.
        If Not DeviceMappings.TryGetValue(deviceKey, inner) Then Return New Dictionary(Of Integer, ButtonBinding)()
        Return inner
    End Function

    ''' <summary>Le binding effectif d'un bouton, ou Nothing s'il n'y a pas de surcharge.</summary>
    Public Function BindingFor(deviceKey As String, index As Integer) As ButtonBinding
        Dim b As ButtonBinding = Nothing
        If Not MapForDevice(deviceKey).TryGetValue(index, b) Then Return Nothing
        Return b
    End Function

    Public Sub SetDeviceMapping(deviceKey As String, index As Integer, binding As ButtonBinding, Optional displayName As String = Nothing)
        ' Assigning an empty binding means removal, so the table never holds entries without a
        ' command.
        If binding Is Nothing OrElse binding.IsEmpty Then
            RemoveDeviceMapping(deviceKey, index)
            Return
        End If
        Dim inner As Dictionary(Of Integer, ButtonBinding) = Nothing
        If Not DeviceMappings.TryGetValue(deviceKey, inner) Then
            inner = New Dictionary(Of Integer, ButtonBinding)()
            DeviceMappings(deviceKey) = inner
        End If
        ' The binding is stored by reference, not copied.
        inner(index) = binding
        ' A blank name leaves any existing label unchanged.
        If Not String.IsNullOrWhiteSpace(displayName) Then DeviceNames(deviceKey) = displayName
    End Sub

    Public Sub RemoveDeviceMapping(deviceKey As String, index As Integer)
        Dim inner As Dictionary(Of Integer, ButtonBinding) = Nothing
        If Not DeviceMappings.TryGetValue(deviceKey, inner) Then Return
        ' The device key is kept even after its last binding is removed. An unknown device or
        ' index does nothing.
        inner.Remove(index)
    End Sub

End Class
