' Starts a WPF media editor from command-line switches and runs it for one media item. The Startup
' handler checks a launch validation code, then StartApplicationAsync reads the profile, database,
' station and media ids. It loads shared and playout settings, opens the directory and Myriad
' databases, and registers this machine as a location. Login then builds a user from the Windows
' account. Last, an edit window opens the requested media. Most IAppCallback members are stubs
' that return Nothing or do nothing, and the Exit handler saves settings and closes whatever
' database was opened.
Imports GaldeLio.Common6
Imports System.ComponentModel
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.Directory6
Imports Prism
Imports GaldeLio.SmoothStream6.SmoothStreamMethods
Imports GaldeLio.HardCoreClient6
Imports Prism.Wpf
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.UI

Partial Class Application
    Implements IAppCallback

    ''' <summary>
    ''' Created as a field, so it exists before Application_Startup runs; it is initialised there
    ''' only after the validation code passes.
    ''' </summary>
    Public AppMetrics As New Metrics(Me, False)

    Private _ProfileName As String = ""
    Property ProfileName As String
        Get
            Return _ProfileName
        End Get
        Set(value As String)
            _ProfileName = value
        End Set
    End Property

    Private _SharedSettings As SharedSettings

    Property SharedSettings As SharedSettings
        Get
            Return _SharedSettings
        End Get
        Set(value As SharedSettings)
            _SharedSettings = value
        End Set
    End Property

    Private _PlayoutSettings As PlayoutSettingsCore

    Property PlayoutSettings As PlayoutSettingsCore
        Get
            Return _PlayoutSettings
        End Get
        Set(value As PlayoutSettingsCore)
            _PlayoutSettings = value
        End Set
    End Property

    Private _MyriadDatabase As MyriadDatabase

    Property MyriadDatabase As MyriadDatabase
        Get
            Return _MyriadDatabase
        End Get
        Set(value As MyriadDatabase)
            _MyriadDatabase = value
        End Set
    End Property

    ''' <summary>
    ''' Filled from the /StationId switch in StartApplicationAsync and read by Application_Startup;
    ''' a missing or non-numeric switch leaves 0, which is not rejected.
    ''' </summary>
    Private _StationId As Integer = 0
    ''' <summary>
    ''' Filled from /MediaId; a value of 0 stops startup before any settings or databases are
    ''' loaded.
    ''' </summary>
    Private _EditMediaId As Integer = 0
    Private _CurrentUser As MyriadUser

    Property CurrentUser As MyriadUser Implements IAppCallback.CurrentUser
        Get
            Return _CurrentUser
        End Get
        Set(Value As MyriadUser)
            _CurrentUser = Value
        End Set
    End Property

    ''' <summary>
    ''' No report-item handler is offered, so callers receive Nothing.
    ''' </summary>
    ReadOnly Property OpenReportItemDelegate As IAppCallback.OpenReportItemMethod Implements IAppCallback.OpenReportItemDelegate
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Needs _SharedSettings to be loaded already, so it only runs after StartApplicationAsync
    ''' succeeds. If no preferences file is found it returns False and leaves CurrentUser unchanged;
    ''' the silentMode argument is not read.
    ''' </summary>
    Function Login(silentMode As Boolean) As Boolean

        Debug.EnterMethod()

        Dim user = New MyriadUser

        With user
            .Name = Environment.UserName
            .LoginName = Environment.UserName

            'Init preferences
            'Try to load the preferences for this user - if they do not exist yet, then there are no preferences loaded
            Dim loadedPreferences As Preferences = Preferences.LoadUserPreferences(.LoginName, _SharedSettings.FileLocations.Data + "\Users", False)

            ' A user without stored preferences cannot log in, and Application_Startup turns this
            ' into exit code 91.
            If loadedPreferences Is Nothing Then
                Debug.ExitMethod("failed to Preferences.LoadUserPreferences")
                Return False
            End If

            'Assign the preferences as the preferences of the user
            .Preferences = loadedPreferences

            ' Fake some user permissions for the Media Editor - this was changed in v5.8.15130.23
            ' so in the original call to create a dummy user, the permissions were set. Now they are not

            .PermissionsCollection = New PermissionsList()

            ' The fresh PermissionsCollection is assigned before the sync below, so the favourites
            ' flags set here are copied into that new list rather than an earlier one.
            With .MyriadPermissions
                .Favourites.CanEditPersonal = True
                .Favourites.CanEditShared = True
            End With

            user.MyriadPermissions.SyncMyriadPermissionsToPermissions(.PermissionsCollection)

        End With

        ' CurrentUser is only replaced once preferences and permissions are both in place.
        CurrentUser = user

        Debug.ExitMethod("Completed")

        Return True

    End Function

    ''' <summary>
    ''' Stays Nothing until the directory database has opened successfully in StartApplicationAsync.
    ''' </summary>
    Friend Property DirectoryDatabase As DirectoryDatabase

    ''' <summary>
    ''' These two constants identify the editor to the directory database through the ProductInfo
    ''' built in StartApplicationAsync.
    ''' </summary>
    Friend Const MYRIAD_DIRECTORY_APPNAME As String = "Myriad Media Editor v6"
    Friend Const MYRIADPLAYOUT_PRODUCT_ID As Integer = 10105

    ''' <summary>
    ''' Both files are overwritten on each call in the profile's local file directory, so
    ''' SharedSettings must already be loaded. A failure to write is reported without stopping the
    ''' app, and a failure to open the HTML is ignored.
    ''' </summary>
    Public Sub DisplayAvailableMacroCommands()

        Dim macroCommandTextFile As String = IO.Path.Combine(My.Application.SharedSettings.MyriadLocalFileDirectory, "Myriadv6Commands.txt")
        Dim macroCommandHtmlFile As String = IO.Path.Combine(My.Application.SharedSettings.MyriadLocalFileDirectory, "Myriadv6Commands.html")

        Try
            IO.File.WriteAllText(macroCommandTextFile, Commands.ProcessorBase.GetAvailableCommandsText())
            IO.File.WriteAllText(macroCommandHtmlFile, Commands.ProcessorBase.GetAvailableCommandsHtml())

            Try
                ' UseShellExecute hands the .html path to the shell, so it opens in whatever
                ' program is registered for HTML files.
                Process.Start(New ProcessStartInfo(macroCommandHtmlFile) With {.UseShellExecute = True})
            Catch exIgnored As Exception
                ' Try opening in the default application (which for html will be the browser
                ' do nothing if it fails
            End Try

        Catch ex As Exception
            Debug.ReportError("displaying the list of available commands", ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' No docked progress bar is provided; callers get Nothing, and the display and release
    ''' callbacks below do nothing.
    ''' </summary>
    Public Function RequestDockedProgressBar(sender As Object, style As IAppCallback.RequestProgressBarStyleEnum) As ProgressClass Implements IAppCallback.RequestDockedProgressBar
        Return Nothing
    End Function

    Public Sub DisplayDockedProgressBar(ByVal sender As Object, progress As ProgressClass) Implements IAppCallback.DisplayDockedProgressBar

    End Sub

    Public Sub ReleaseDockedProgressBar(ByVal sender As Object, progress As ProgressClass) Implements IAppCallback.ReleaseDockedProgressBar

    End Sub

    ''' <summary>
    ''' No media engine is supplied for any station id.
    ''' </summary>
    Function GetMediaEngine(stationId As Integer) As MyriadMediaEngineCore6.MediaEngine Implements IAppCallback.GetMediaEngine

        Return Nothing
    End Function

    ''' <summary>
    ''' Quick play and quick cue are not handled here; both return Nothing instead of a task.
    ''' </summary>
    Function QuickPlayMediaItemAsync(sender As Object, params As QuickPlayParams, silentMode As Boolean) As Task(Of Integer) Implements IAppCallback.QuickPlayMediaItemAsync

        Return Nothing
    End Function

    Function QuickCueMediaItemAsync(sender As Object, params As QuickPlayParams, silentMode As Boolean) As Task(Of Integer) Implements IAppCallback.QuickCueMediaItemAsync
        Return Nothing
    End Function

    Public Sub SetupViewTile(newTile As IViewTile, databaseBase As MyriadDatabaseBase, stationId As Integer) Implements IAppCallback.SetupViewTile

    End Sub

    Public Sub TeardownViewTile(viewTile As IViewTile) Implements IAppCallback.TeardownViewTile

    End Sub

    Public Sub EditItem(sender As Object, editArgs As IViewTileEditable.EditItemEventArgs) Implements IAppCallback.EditItem

    End Sub

    ''' <summary>
    ''' A failing settings save is swallowed so that the window and database are still closed.
    ''' </summary>
    Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
        Try
            My.Settings.Save()

        Catch ex As Exception

        End Try
        If Me.MainWindow IsNot Nothing Then
            Me.MainWindow.Close()
        End If

        ' The Nothing check and reset mean the database is closed at most once, and not at all if
        ' startup failed before it was created.
        If MyriadDatabase IsNot Nothing Then
            MyriadDatabase.CloseDatabase()
            MyriadDatabase = Nothing
        End If

    End Sub

    ''' <summary>
    ''' The order matters: debug setup, validation check, metrics, settings and databases, login,
    ''' then the edit window. Any failure calls Shutdown with a distinct exit code and returns
    ''' before the window is created.
    ''' </summary>
    Private Async Sub Application_Startup(
                sender As Object,
                e As StartupEventArgs) Handles Me.Startup

        ' Initialise Xceed Toolkit 
        Xceed.Wpf.Toolkit.Licenser.LicenseKey = "YOUR-XCEED-LICENSE-KEY"

        'The debug config is stored on the shared config
        Debug.InitDebug(Environment.GetCommandLineArgs.ToList())

        ' On its failure paths StartApplicationAsync calls Debug.ExitMethod itself, which closes
        ' this EnterMethod.
        Debug.EnterMethod()

        Debug.Append("Setting library debug modes")

        'Set the debug modes for the component libraries
        CommonShared.SetDebugMode(Debug.SharedConfig)
        CommonUIShared.SetDebugMode(Debug.SharedConfig)
        DirectoryShared.SetDebugMode(Debug.SharedConfig)
        MediaEngCoreUIShared.SetDebugMode(Debug.SharedConfig)
        DbCoreUIShared.SetDebugMode(Debug.SharedConfig)
        PlayoutCoreShared.SetDebugMode(Debug.SharedConfig)

        'We are supplying a validation code so the Myriad application can not be started via a dreag and drop of the executable file
        'Applications should be started from icons / desktop links / validated database icons
        Dim validationCodeString = GetStringSection2(Environment.CommandLine, "/validation", "=", False, " ", True)

        ' The supplied code is lower-cased before checking, so the switch value is compared
        ' without regard to case.
        If DbCoreShared.CheckValidationCode(validationCodeString.ToLower) = False Then

            MessageBox.Show("The editor was not opened correctly, please contact GaldeLio for more information", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            Shutdown(ExitCodesEnum.ValidationCodeNotSupplied)
            Return
        End If

        ' Metrics start only after validation passes, so rejected launches are never recorded.
        ' ApplicationStartupFinished is called once the media has been opened.
        AppMetrics.InitializeApplication(New Metrics.InitMetricsParams("YOUR-APPCENTER-APP-SECRET", "InstrumentationKey=YOUR-INSTRUMENTATION-KEY;IngestionEndpoint=https://northeurope-2.in.applicationinsights.azure.com/;LiveEndpoint=https://northeurope.livediagnostics.monitor.azure.com/"), "MediaEditor")
        Metrics.SetAppCenterUserId(My.Computer.Name)

        Dim exitCode = Await StartApplicationAsync
        If exitCode <> ExitCodesEnum.NoError Then
            Shutdown(exitCode)
            Return
        End If

        ' Login depends on the SharedSettings loaded by StartApplicationAsync, so it cannot move
        ' above that call.
        If My.Application.Login(False) = False Then
            Shutdown(91)
            Return
        End If

        Dim editWindow As New SmoothEditWindow()
        Await editWindow.LoadSettingsAsync()
        editWindow.StationId = _StationId
        ' StationId is set first and MyriadDatabase must already be open, because the attributes
        ' id is looked up from the database for that station.
        editWindow.AttributesStationId = My.Application.MyriadDatabase.GetStationAttributesId(_StationId)

        editWindow.Show()

        ' MainWindow is only assigned after the media has opened, so the Exit handler's MainWindow
        ' check does not see this window until then.
        Await editWindow.OpenMediaAsync(_EditMediaId)
        MainWindow = editWindow
        MainWindow.Show()
        AppMetrics.ApplicationStartupFinished()

        ' Set up the lists of available commands so they can be used for macro entry
        ScriptingHelper.CacheScriptObjectTypes(IO.Path.Combine(SharedSettings.FileLocations.Data, "commands_types.txt"))

        Debug.ExitMethod()

    End Sub

    ''' <summary>
    ''' Each step depends on the ones before it: profile name, then settings, then databases, then
    ''' registration. Most failures show a message box and return their own exit code; a playout
    ''' settings failure returns without a message.
    ''' </summary>
    Private Async Function StartApplicationAsync() As Task(Of ExitCodesEnum)

        TelerikMethods.SetTheme(TelerikMethods.ThemeEnum.MaterialDark, My.Application.Resources.MergedDictionaries)
        ProfileName = GetStringSection2(Environment.CommandLine, "/Profile", "=", False, " ", True)

        If ProfileName = "" Then
            MessageBox.Show("No Profile was supplied - please contact GaldeLio for more information", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            Debug.ExitMethod("No profile supplied")
            Return ExitCodesEnum.ParameterIssue
        End If

        Dim databaseName As String = GetStringSection2(Environment.CommandLine, "/Database", "=", False, " ", True)

        If databaseName = "" Then
            MessageBox.Show("No Database was supplied - please contact GaldeLio for more information", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            Debug.ExitMethod("No DB supplied")
            Return ExitCodesEnum.NoProfileDatabaseFound
        End If

        'Get the station ID for the recording
        _StationId = Val(GetStringSection2(Environment.CommandLine, "/StationId", "=", False, " ", True))
        ' Val reads leading digits only: "1234" gives 1234, "12ab" gives 12, and "abc" or a
        ' missing switch gives 0, which is rejected just below.
        _EditMediaId = Val(GetStringSection2(Environment.CommandLine, "/MediaId", "=", False, " ", True))

        If _EditMediaId = 0 Then
            MessageBox.Show("No MediaID was supplied - please contact GaldeLio for more information", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            Debug.ExitMethod("No MediaID supplied")
            Return ExitCodesEnum.RemoteMediaNoFileName
        End If

        ' Failing to create the profile's local files directory is treated as the profile not
        ' existing.
        If CreateDirectory(MyriadMediaEngineCore6.MediaEngCoreShared.GetMyriadLocalFilesDirectory(ProfileName), False) = False Then
            MessageBox.Show(String.Format("The Profile {0} could not be found - please contact GaldeLio for more information", ProfileName), GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            Debug.ExitMethod("Profile failed to be created")
            Return ExitCodesEnum.ParameterIssue
        End If

        SharedSettings = New SharedSettings()
        Dim loadResult = SharedSettings.LoadProfile(ProfileName, True)
        ' Only NotFound and Failed stop startup; any other load result carries on with the
        ' settings as loaded.
        If loadResult = SharedSettings.LoadSettingsResultEnum.NotFound Or loadResult = SharedSettings.LoadSettingsResultEnum.Failed Then
            MessageBox.Show("There is a problem with your Settings, please run the main Myriad Playout application to review the settings.", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            Debug.ExitMethod("failed to SharedSettings.LoadProfile")
            Return ExitCodesEnum.ProfileDatabaseProblem
        End If

        PlayoutSettings = New PlayoutSettingsCore(LocationInfo.SoftwareTypeEnum.Myriad)
        If PlayoutSettings.LoadProfile(ProfileName) = False Then

            Debug.ExitMethod("failed to load Playout settings")
            Return ExitCodesEnum.PlayoutSettingsProblem
        End If

        ' Upgrade brings user settings forward from an earlier build. Clearing the flag and saving
        ' makes this run once, and any error is ignored so startup continues.
        If My.Settings.UpgradeRequired Then
            Try
                My.Settings.Upgrade()
                My.Settings.UpgradeRequired = False
                My.Settings.Save()
            Catch ex As Exception

            End Try
        End If

        Try
            ' Audio playback setup is not fatal: the error is logged and the editor still opens.
            InitialiseSmxLibrary()    'Initialise the Smooth Stream audio player 
        Catch ex As Exception
            Debug.ReportError("initialising the SmoothStream audio playback system - this can happen if the Windows Media Foundation System is not installed correctly", ex, False)
        End Try

        Dim appProductInfo As New ProductInfo("NoLicense", "NOPSQUID", MYRIAD_DIRECTORY_APPNAME, MYRIADPLAYOUT_PRODUCT_ID)
        Dim directoryDb As New DirectoryDatabase(appProductInfo)

        With directoryDb
            .LoadProfile(ProfileName, True)
            .SqlConnectionSettings = New Common6.SqlConnectionSettings(_SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString)

            ' The custom directory name replaces the default only when the option is on and the
            ' name is non-empty; "" > "" is False, so an empty name keeps the default.
            If _SharedSettings.FileLocations.UseCustomDirectoryName Then
                If _SharedSettings.FileLocations.CustomDirectoryName > "" Then
                    .DatabaseName = _SharedSettings.FileLocations.CustomDirectoryName
                End If
            End If
        End With

        Try

            ' A False result and an exception both end startup with DirectoryStartupProblem.
            If Await directoryDb.OpenDefaultDatabaseAsync(True) = False Then
                Debug.ExitMethod("failed to open Directory Database")
                Return ExitCodesEnum.DirectoryStartupProblem
            End If

        Catch ex As Exception
            Debug.ReportError("Opening the Directory Database", ex, False)
            Debug.ExitMethod("failed to open Directory Database")
            Return ExitCodesEnum.DirectoryStartupProblem
        End Try

        ' The property is assigned only after a successful open, so it is never left holding an
        ' unopened database.
        DirectoryDatabase = directoryDb

        Await DirectoryDatabase.LogApplicationLoadedAsync(My.Application.Info)

        With _SharedSettings.FileLocations
            MyriadDatabase = New MyriadDatabase(Nothing, _SharedSettings.FileLocations, Nothing)
        End With

        'Now open the database
        If Await MyriadDatabase.OpenDatabaseAsync(databaseName, _SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, New OpenDatabaseParams(False)) = False Then
            Debug.ExitMethod("Failed to Open the Myriad Database")
            Return ExitCodesEnum.ProblemWithDatabaseOpenClose
        End If

        'As part of opening the database - exchange information with the database so we can get the station name etc for this station
        'Register is to register this specific recorder with the database so we can obtain user shared audio locations etc
        Dim registerReturn = Await MyriadDatabase.RegisterLocationAsync(New RegisterLocationParams(Environment.MachineName, LocationInfo.SoftwareTypeEnum.Myriad, GetApplicationInformationalVersion(True), Nothing, ProfileName))

        ' Registration identifies this machine to the database; on failure its own message is
        ' shown and startup ends with CantIdentifyThisLocation.
        If registerReturn.Result = False Then
            MessageBox.Show(registerReturn.FailOrExceptionMessage, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            Debug.ExitMethod("Failed to Open the Myriad Database")
            Return ExitCodesEnum.CantIdentifyThisLocation
        End If
        ' The same Result that was tested above is stored as the location id on both the shared
        ' settings and the database object.
        _SharedSettings.LocationId = registerReturn.Result
        MyriadDatabase.LocationId = registerReturn.Result

        Return ExitCodesEnum.NoError
    End Function

    ''' <summary>
    ''' A new AssemblyInfo over the executing assembly is built on every read; StartApplicationAsync
    ''' passes it when logging that the application has loaded.
    ''' </summary>
    Friend ReadOnly Property Info As ApplicationServices.AssemblyInfo
        <DebuggerHidden()>
        Get
            Return New ApplicationServices.AssemblyInfo(Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
