' Stand-in for the GaldeLio.MyriadDatabaseCore6 library, which can't be had here. The station
' database is one JSON document per database name under the profile's Data folder, with each media
' item's audio in a folder of the same name beside it; every change is saved at once.
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.Multimedia6

Namespace GaldeLio.MyriadDatabaseCore6

    Public Module DbCoreShared

        Public Enum QaeModeEnum
            Rotation
        End Enum

        ''' <summary>
        ''' The launch check against a start without the caller's switches (as by drag and drop):
        ''' the maker's codes are not known to this stand-in, so it holds none, refuses an empty
        ''' code and lets any other through.
        ''' </summary>
        Public Function CheckValidationCode(code As String) As Boolean
            Return Not String.IsNullOrWhiteSpace(code)
        End Function

    End Module

    Public Class FileLocationSettings
        Public Property Data As String
        Public Property SqlConnectionString As String = ""
        Public Property UseCustomDirectoryName As Boolean
        Public Property CustomDirectoryName As String = ""
        <JsonIgnore>
        Public ReadOnly Property SqlConnectionSettings As SqlConnectionSettings
            Get
                Return New SqlConnectionSettings(SqlConnectionString)
            End Get
        End Property
    End Class

    ''' <summary>A profile's shared settings: SharedSettings.json in the profile's folder.</summary>
    Public Class SharedSettings

        <Flags>
        Public Enum LoadProfileReportingLevelFlags
            None = 0
            All = 1
        End Enum

        Public Enum LoadSettingsResultEnum
            Success
            Restart
            NotFound
            Failed
        End Enum

        Public Property FileLocations As New FileLocationSettings
        <JsonIgnore>
        Public Property LocationId As Integer
        <JsonIgnore>
        Public Property MyriadLocalFileDirectory As String

        Public Function LoadProfile(profileName As String, silent As Boolean,
                                    Optional reporting As LoadProfileReportingLevelFlags = LoadProfileReportingLevelFlags.None) As LoadSettingsResultEnum
            Dim folder = MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName)
            Dim file = IO.Path.Combine(folder, "SharedSettings.json")
            If reporting.HasFlag(LoadProfileReportingLevelFlags.All) Then Append("Loading shared settings from " & file)
            If Not IO.File.Exists(file) Then Return LoadSettingsResultEnum.NotFound
            Try
                JsonConvert.PopulateObject(IO.File.ReadAllText(file), Me)
            Catch ex As Exception
                ReportError($"reading the shared settings '{file}'", ex, silent)
                Return LoadSettingsResultEnum.Failed
            End Try
            MyriadLocalFileDirectory = folder
            Return LoadSettingsResultEnum.Success
        End Function

    End Class

    Public Class OpenDatabaseParams
        Public Sub New(reportActions As Boolean, Optional silent As Boolean = False)
            Me.ReportActions = reportActions
            Me.Silent = silent
        End Sub
        ''' <summary>True to raise LogActionEvent for each change.</summary>
        Public ReadOnly Property ReportActions As Boolean
        Public ReadOnly Property Silent As Boolean
    End Class

    Public Class MediaSettingsInfo
        Public Property UsePreviewAudioFormat As Boolean
        ''' <summary>The format's type from the start of its name, its bit rate from the number in it.</summary>
        Public Function GetAudioFormat(format As MediaTransferFormatEnum) As AudioFormat
            Dim name = format.ToString()
            Dim digits = New String(name.Where(Function(c) Char.IsDigit(c)).ToArray())
            Dim formatType As AudioFormat.FormatTypeEnum
            [Enum].TryParse(name.Substring(0, 3), True, formatType)
            Return New AudioFormat With {.BitRate = If(digits = "", 0, CInt(digits)), .FormatType = formatType}
        End Function
    End Class

    Public Class DatabaseSettingsInfo
        Public Property Media As New MediaSettingsInfo
        Public Property MediaIdFirst As Integer = 1
        Public Property MediaIdLast As Integer = 999999
    End Class

    Public Class SchedulingSettingsInfo
        Public Property AutoWarningsReportAfterMainLogImport As Boolean
        Public Property AutoWarningsReportAfterAdvertLogImport As Boolean
        Public Property RemoveLogEntriesAfterDays As Integer
    End Class

    Public Class StationSettingsInfo
        Public Property Scheduling As New SchedulingSettingsInfo
    End Class

    Public Class StationInfo
        Public Property StationId As Integer
        Public Property Name As String = ""
        Public Property ParentStationId As Integer
        Public Property IsEnabled As Boolean = True
        Public Property AttributesStationId As Integer
        Public Property Settings As New StationSettingsInfo
        Public Overrides Function ToString() As String
            Return $"{StationId}: {Name}"
        End Function
    End Class

    ''' <summary>One hour of a station's log: its items, first of them the HourStart.</summary>
    Public Class LogHour
        Public Property IsEdited As Boolean
        Public Property Items As New LogItems
    End Class

    Public Class LocationRecord
        Public Property MachineName As String
        Public Property SoftwareType As LocationInfo.SoftwareTypeEnum
        Public Property ProfileName As String
        Public Property Version As String
    End Class

    ''' <summary>The station database document.</summary>
    Public Class StationDatabaseDocument
        Public Property Settings As New DatabaseSettingsInfo
        Public Property Stations As New Dictionary(Of Integer, StationInfo)
        Public Property MediaItems As New Dictionary(Of Integer, MediaItem)
        Public Property Artists As New Dictionary(Of Integer, String)
        Public Property Locations As New Dictionary(Of Integer, LocationRecord)
        ''' <summary>Per station, its log hours by sequence base.</summary>
        Public Property Logs As New Dictionary(Of Integer, SortedDictionary(Of Integer, LogHour))
        ''' <summary>Per station, its advert logs by the sequence base of their hour.</summary>
        Public Property AdvertLogs As New Dictionary(Of Integer, SortedDictionary(Of Integer, LogItems))
        Public Property History As New List(Of String)
    End Class

    Public Class MyriadDatabaseBase
    End Class

    Public Class MyriadDatabase
        Inherits MyriadDatabaseBase

        Public Event LogActionEvent(sender As MyriadDatabase, logItem As EventItem)

        Private ReadOnly _FileLocations As FileLocationSettings
        Private ReadOnly _DirectoryDatabase As DirectoryDatabase
        Private _File As String
        Private _ReportActions As Boolean
        Friend Document As StationDatabaseDocument

        Public Sub New(owner As Object, fileLocations As FileLocationSettings, directoryDatabase As DirectoryDatabase)
            _FileLocations = fileLocations
            _DirectoryDatabase = directoryDatabase
            Media = New MyriadMedia(Me)
        End Sub

        Public ReadOnly Property DatabaseName As String
        Public ReadOnly Property Media As MyriadMedia
        Public Property LocationId As Integer
        ''' <summary>The folder beside the document that holds the media items' audio.</summary>
        Friend ReadOnly Property MediaFolder As String
            Get
                Return IO.Path.Combine(_FileLocations.Data, DatabaseName)
            End Get
        End Property

        Public ReadOnly Property DatabaseSettings As DatabaseSettingsInfo
            Get
                Return Document.Settings
            End Get
        End Property

        Public ReadOnly Property Stations As Dictionary(Of Integer, StationInfo)
            Get
                Return Document.Stations
            End Get
        End Property

        ''' <summary>Reads the document named by the database; False when it is missing or unreadable.</summary>
        Public Async Function OpenDatabaseAsync(databaseName As String, connectionString As String, params As OpenDatabaseParams) As Task(Of Boolean)
            Dim file = IO.Path.Combine(_FileLocations.Data, databaseName & ".json")
            If Not IO.File.Exists(file) Then
                ReportError($"opening the station database '{databaseName}'", $"'{file}' does not exist", params.Silent)
                Return False
            End If
            Try
                Document = JsonConvert.DeserializeObject(Of StationDatabaseDocument)(Await IO.File.ReadAllTextAsync(file))
            Catch ex As Exception
                ReportError($"opening the station database '{databaseName}'", ex, params.Silent)
                Return False
            End Try
            _DatabaseName = databaseName
            _File = file
            _ReportActions = params.ReportActions
            Return True
        End Function

        Public Sub CloseDatabase()
            Document = Nothing
            _File = Nothing
        End Sub

        Friend Sub Save()
            IO.File.WriteAllText(_File, JsonConvert.SerializeObject(Document, Formatting.Indented))
        End Sub

        ''' <summary>Writes the action into the history, saves, and raises LogActionEvent.</summary>
        Friend Sub LogAction(description As String, Optional status As DirectoryEventStatusEnum = DirectoryEventStatusEnum.Success)
            Document.History.Add($"{DateTime.UtcNow:o} {status}: {description}")
            Save()
            If _ReportActions Then RaiseEvent LogActionEvent(Me, New EventItem($"{DatabaseName}: {description}", status))
        End Sub

        Public Function GetStationAttributesId(stationId As Integer) As Integer
            Dim station As StationInfo = Nothing
            Return If(Stations.TryGetValue(stationId, station), station.AttributesStationId, 0)
        End Function

        ''' <summary>The station's log; Nothing for a station that the database doesn't hold.</summary>
        Public Function GetSharedPlayoutLog(stationId As Integer, silent As Boolean) As MyriadLog
            If Not Stations.ContainsKey(stationId) Then
                ReportError("opening the log", $"station {stationId} does not exist", silent)
                Return Nothing
            End If
            Return New MyriadLog(Me, stationId)
        End Function

        ''' <summary>The location's id, added to the document when it is new.</summary>
        Public Function RegisterLocationAsync(params As RegisterLocationParams) As Task(Of MethodResult(Of Integer))
            Dim result As New MethodResult(Of Integer)
            Try
                Dim existing = Document.Locations.FirstOrDefault(Function(l) l.Value.MachineName = params.MachineName AndAlso
                    l.Value.SoftwareType = params.SoftwareType AndAlso l.Value.ProfileName = params.ProfileName)
                If existing.Value Is Nothing Then
                    Dim id = If(Document.Locations.Count = 0, 1, Document.Locations.Keys.Max() + 1)
                    Document.Locations(id) = New LocationRecord With {.MachineName = params.MachineName,
                        .SoftwareType = params.SoftwareType, .ProfileName = params.ProfileName, .Version = params.Version}
                    LogAction($"Location {id} registered: {params.MachineName} ({params.ProfileName})")
                    result.Result = id
                Else
                    existing.Value.Version = params.Version
                    Save()
                    result.Result = existing.Key
                End If
            Catch ex As Exception
                result.Exception = ex
            End Try
            Return Task.FromResult(result)
        End Function

    End Class

    Public Class LocationInfo
        Public Enum SoftwareTypeEnum
            Myriad
        End Enum
    End Class

    Public Class RegisterLocationParams
        Public Sub New(machineName As String, softwareType As LocationInfo.SoftwareTypeEnum, version As String, owner As Object, profileName As String)
            Me.MachineName = machineName
            Me.SoftwareType = softwareType
            Me.Version = version
            Me.ProfileName = profileName
        End Sub
        Public ReadOnly Property MachineName As String
        Public ReadOnly Property SoftwareType As LocationInfo.SoftwareTypeEnum
        Public ReadOnly Property Version As String
        Public ReadOnly Property ProfileName As String
    End Class

    Public Class FavouritesPermissionsInfo
        Public Property CanEditPersonal As Boolean
        Public Property CanEditShared As Boolean
    End Class

    Public Class PermissionsList
        Inherits List(Of String)
    End Class

    Public Class MyriadPermissionsInfo
        Public ReadOnly Property Favourites As New FavouritesPermissionsInfo
        ''' <summary>Puts the name of each permission that is set into the list.</summary>
        Public Sub SyncMyriadPermissionsToPermissions(permissions As PermissionsList)
            For Each flag In GetType(FavouritesPermissionsInfo).GetProperties()
                Dim name = "Favourites." & flag.Name
                permissions.Remove(name)
                If CBool(flag.GetValue(Favourites)) Then permissions.Add(name)
            Next
        End Sub
    End Class

    Public Class Preferences
        Public Property Values As New Dictionary(Of String, String)
        ''' <summary>The preferences in folder\loginName.json; Nothing when there are none.</summary>
        Public Shared Function LoadUserPreferences(loginName As String, folder As String, silent As Boolean) As Preferences
            Dim file = IO.Path.Combine(folder, loginName & ".json")
            If Not IO.File.Exists(file) Then Return Nothing
            Try
                Return JsonConvert.DeserializeObject(Of Preferences)(IO.File.ReadAllText(file))
            Catch ex As Exception
                ReportError($"reading the preferences '{file}'", ex, silent)
                Return Nothing
            End Try
        End Function
    End Class

    Public Class MyriadUser
        Public Property Name As String
        Public Property LoginName As String
        Public Property Preferences As Preferences
        Public Property PermissionsCollection As PermissionsList
        Public ReadOnly Property MyriadPermissions As New MyriadPermissionsInfo
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.UI

    Public Module DbCoreUIShared
        Public Sub SetDebugMode(config As DebugSharedConfig)
            CommonShared.SetDebugMode(config)
        End Sub

        ''' <summary>A dialog with the station database's and the directory's settings; True when closed with OK.</summary>
        Public Function DisplayDatabaseSettingsAsync(database As MyriadDatabase, directory As DirectoryDatabase, silent As Boolean) As Task(Of Boolean)
            Dim text = $"Station database: {database.DatabaseName}{Environment.NewLine}" &
                       JsonConvert.SerializeObject(New With {database.DatabaseSettings, database.Stations}, Formatting.Indented) &
                       $"{Environment.NewLine}{Environment.NewLine}Directory database: {directory.DatabaseName}{Environment.NewLine}" &
                       $"Connection: {DatabaseMethods.SanitiseConnectionString(directory.SqlConnectionSettings?.ConnectionString)}"
            Dim ok As New Button With {.Content = "OK", .IsDefault = True, .Width = 80, .Margin = New Thickness(0, 0, 8, 0)}
            Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
            buttons.Children.Add(ok)
            buttons.Children.Add(New Button With {.Content = "Cancel", .IsCancel = True, .Width = 80})
            Dim panel As New DockPanel With {.Margin = New Thickness(8)}
            DockPanel.SetDock(buttons, Dock.Bottom)
            panel.Children.Add(buttons)
            panel.Children.Add(New TextBox With {.Text = text, .IsReadOnly = True, .FontFamily = New System.Windows.Media.FontFamily("Consolas"),
                                                 .VerticalScrollBarVisibility = ScrollBarVisibility.Auto})
            Dim window As New Window With {.Title = "Database Settings", .Width = 640, .Height = 480, .Content = panel,
                                           .WindowStartupLocation = WindowStartupLocation.CenterScreen}
            AddHandler ok.Click, Sub() window.DialogResult = True
            Return Task.FromResult(window.ShowDialog().GetValueOrDefault())
        End Function
    End Module

    Public Interface IViewTile
    End Interface

    Public Interface IViewTileEditable
        Class EditItemEventArgs
            Inherits EventArgs
        End Class
    End Interface

End Namespace
