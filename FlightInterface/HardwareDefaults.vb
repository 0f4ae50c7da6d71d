Public Module HardwareDefaults

    Public Const Simulator As String = "xplane"

    Public Const Host As String = "127.0.0.1"

    Public Const Port As Integer = 49000

    ''' <summary>
    ''' Both PDC entries in MaxIndexExclusiveByPid use this value, so one change updates both.
    ''' </summary>
    Public Const PdcMaxIndexExclusive As Integer = 60

    ''' <summary>
    ''' Keys are matched case-insensitively, so "bf0f" also finds 48. DeviceNames below uses the
    ''' default comparer, so its lookups are case-sensitive.
    ''' </summary>
    Public ReadOnly Property MaxIndexExclusiveByPid As IReadOnlyDictionary(Of String, Integer) = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {
        {"BF0F", 48},
        {"BB61", PdcMaxIndexExclusive},
        {"BB52", PdcMaxIndexExclusive}
    }

    Public ReadOnly Property DeviceNames As IReadOnlyDictionary(Of String, String) = New Dictionary(Of String, String) From {
        {"BF0F", "PAP3 MCP"},
        {"BB61", "PDC L"},
        {"BB52", "PDC R"}
    }

End Module
