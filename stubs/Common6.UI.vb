' Stand-in for the GaldeLio.Common6.UI library, which can't be had here: the progress window and
' the theme call. TelerikMethods.SetTheme stands for a commercial theme that isn't here.
Namespace GaldeLio.Common6.UI

    Public Module CommonUIShared
        Public Sub SetDebugMode(config As DebugSharedConfig)
            CommonShared.SetDebugMode(config)
        End Sub
    End Module

    Partial Public Class ProgressBarWindow
        Public ReadOnly Property Progress As New ProgressClass

        Public Sub New()
            InitializeComponent()
            DataContext = Progress
        End Sub

        ''' <summary>Centres the window over the element, or over the screen when there is none.</summary>
        Public Sub SetCenteredOverElement(element As FrameworkElement)
            If element Is Nothing OrElse Not element.IsLoaded Then
                WindowStartupLocation = WindowStartupLocation.CenterScreen
                Return
            End If
            Dim topLeft = element.PointToScreen(New Point(0, 0))
            WindowStartupLocation = WindowStartupLocation.Manual
            Left = topLeft.X + (element.ActualWidth - Width) / 2
            Top = topLeft.Y + (element.ActualHeight - Height) / 2
        End Sub
    End Class

    Public Module TelerikMethods
        Public Enum ThemeEnum
            MaterialDark
        End Enum

        ''' <summary>The commercial theme isn't here: the theme's name is recorded as a resource and in the debug log.</summary>
        Public Sub SetTheme(theme As ThemeEnum, dictionaries As ObjectModel.Collection(Of ResourceDictionary))
            dictionaries.Add(New ResourceDictionary From {{"ThemeName", theme.ToString()}})
            Append("Theme: " & theme.ToString())
        End Sub
    End Module

End Namespace
