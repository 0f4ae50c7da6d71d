Imports Avalonia
Imports Avalonia.Controls.ApplicationLifetimes
Imports Avalonia.Markup.Xaml.Styling
Imports Avalonia.Themes.Fluent

Namespace ConfigAvalonia
    ''' <summary>Application Avalonia : thème Fluent (et celui du DataGrid), puis la fenêtre principale.</summary>
    Public Class App
        Inherits Application

        ''' <summary>
        ''' The core Fluent theme goes in first and the DataGrid theme second. The include's base
        ''' URI only anchors the Source, which points at the Fluent styles inside the DataGrid
        ''' assembly that the grids of MainWindow use.
        ''' </summary>
        Public Overrides Sub Initialize()
            Styles.Add(New FluentTheme())
            Styles.Add(New StyleInclude(New Uri("avares://FlightInterface/")) With {
                .Source = New Uri("avares://Avalonia.Controls.DataGrid/Themes/Fluent.xaml")})
        End Sub

        Public Overrides Sub OnFrameworkInitializationCompleted()
            ' A window is assigned only under a classic desktop lifetime; under any other lifetime
            ' this method creates no window, and the base call still runs.
            Dim desktop = TryCast(ApplicationLifetime, IClassicDesktopStyleApplicationLifetime)
            If desktop IsNot Nothing Then desktop.MainWindow = New MainWindow()
            MyBase.OnFrameworkInitializationCompleted()
        End Sub
    End Class
End Namespace
