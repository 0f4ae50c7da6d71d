' Holds one log entry's columns as strings, each starting empty rather than Nothing.
Option Strict On
Option Explicit On
Namespace ConfigAvalonia
Public NotInheritable Class LogRow
    Public Property Time As String = ""
    Public Property Device As String = ""
    Public Property Pid As String = ""
    Public Property Index As String = ""
    Public Property State As String = ""
    Public Property Cmd As String = ""
End Class
End Namespace
