Imports System.Text.Json.Serialization

''' <summary>
''' Forme JSON d'un binding dans DeviceMappings, sous les noms que FlightConfig.ParseBinding lit.
''' Les valeurs Nothing ne sont pas écrites.
''' </summary>
Public NotInheritable Class BindingJson
    <JsonPropertyName("onPress"), JsonIgnore(Condition:=JsonIgnoreCondition.WhenWritingNull)>
    Public Property OnPress As String

    <JsonPropertyName("onRelease"), JsonIgnore(Condition:=JsonIgnoreCondition.WhenWritingNull)>
    Public Property OnRelease As String

    <JsonPropertyName("autoRepeat"), JsonIgnore(Condition:=JsonIgnoreCondition.WhenWritingNull)>
    Public Property AutoRepeat As Boolean?

    <JsonPropertyName("repeatDelayMs"), JsonIgnore(Condition:=JsonIgnoreCondition.WhenWritingNull)>
    Public Property RepeatDelayMs As Integer?

    <JsonPropertyName("repeatIntervalMs"), JsonIgnore(Condition:=JsonIgnoreCondition.WhenWritingNull)>
    Public Property RepeatIntervalMs As Integer?
End Class
