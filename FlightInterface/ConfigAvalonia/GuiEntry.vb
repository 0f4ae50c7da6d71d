' Builds the Avalonia app around App and runs it with the classic desktop lifetime, while AppIcon
' lazily loads an icon embedded as a resource.
Option Strict On
Option Explicit On
Imports Avalonia

Namespace ConfigAvalonia
Public Module GuiEntry
    Private _icon As Global.Avalonia.Controls.WindowIcon

    Public Sub Run(args As String())
        Global.Avalonia.ClassicDesktopStyleApplicationLifetimeExtensions.
            StartWithClassicDesktopLifetime(BuildAvaloniaApp(), args)
    End Sub

    Public Function AppIcon() As Global.Avalonia.Controls.WindowIcon
        ' If the resource is missing, _icon stays Nothing, so every later call repeats the lookup
        ' and returns Nothing.
        If _icon Is Nothing Then
            Dim s = GetType(GuiEntry).Assembly.GetManifestResourceStream("FlightInterface.GUI.ico")
            If s IsNot Nothing Then _icon = New Global.Avalonia.Controls.WindowIcon(s)
        End If
        Return _icon
    End Function

    Public Function BuildAvaloniaApp() As Global.Avalonia.AppBuilder
        Return Global.Avalonia.AppBuilder.Configure(Of App).
            UsePlatformDetect().
            WithInterFont().
            LogToTrace()
    End Function
End Module
End Namespace
