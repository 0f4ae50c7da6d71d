Imports FlightInterface.Hardware


Public Module HardwareDefaults
    ''' <summary>
    ''' Keys are four-digit hex product ids, matched case-insensitively; each value is the first
    ''' button index not reported for that product.
    ''' </summary>
    Public ReadOnly Property MaxIndexExclusiveByPid As IReadOnlyDictionary(Of String, Integer) = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {
        {"BF0F", 48},
        {"BB61", 60},
        {"BB52", 60}
    }

    ''' <summary>
    ''' This lookup is case-sensitive, unlike MaxIndexExclusiveByPid.
    ''' </summary>
    Public ReadOnly Property DeviceNames As IReadOnlyDictionary(Of String, String) = New Dictionary(Of String, String) From {
        {"BF0F", "PAP3 MCP"},
        {"BB61", "PDC L"},
        {"BB52", "PDC R"}
    }

    Public Const PdcMaxIndexExclusive As Integer = 60
    Public Const Simulator As String = "xplane"

    Public Const Host As String = "127.0.0.1"

    Public Const Port As Integer = 49000
End Module
