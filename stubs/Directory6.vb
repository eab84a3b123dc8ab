' Stand-in for the GaldeLio.Directory6 library, which can't be had here: the directory database
' appends its events, one JSON line each, to a file under the profile's Data folder.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.Directory6

    Public Module DirectoryShared
        Public Sub SetDebugMode(config As DebugSharedConfig)
            CommonShared.SetDebugMode(config)
        End Sub
    End Module

    Public Enum DirectoryEventStatusEnum
        Success
        Failed
    End Enum

    Public Class SecurityLogging
        Public Enum ScheduledLogEventIdsEnum
            ImportedAtsLogged = 1
        End Enum
    End Class

    Public Class EventItem
        Public Sub New(description As String, Optional status As DirectoryEventStatusEnum = DirectoryEventStatusEnum.Success)
            Me.Description = description
            Me.Status = status
        End Sub
        Public Property DateTimeUtc As DateTime = DateTime.UtcNow
        Public Property Description As String
        Public Property Status As DirectoryEventStatusEnum
        Public Property Application As String
        Public Property Machine As String = Environment.MachineName
    End Class

    Public Class ProductInfo
        Public Sub New(licence As String, code As String, applicationName As String, productId As Integer)
            Me.Licence = licence
            Me.Code = code
            Me.ApplicationName = applicationName
            Me.ProductId = productId
        End Sub
        Public ReadOnly Property Licence As String
        Public ReadOnly Property Code As String
        Public ReadOnly Property ApplicationName As String
        Public ReadOnly Property ProductId As Integer
    End Class

    Public Class DirectoryDatabase

        Private ReadOnly _ProductInfo As ProductInfo
        Private _DataFolder As String
        Private _EventsFile As String
        Private ReadOnly _EventsLock As New Object

        Public Sub New(productInfo As ProductInfo)
            _ProductInfo = productInfo
        End Sub

        Public Property DatabaseName As String = "MyriadDirectory"
        Public Property SqlConnectionSettings As SqlConnectionSettings

        ''' <summary>Takes the Data folder from the profile's shared settings.</summary>
        Public Sub LoadProfile(profileName As String, silent As Boolean)
            Dim settings As New SharedSettings()
            If settings.LoadProfile(profileName, silent) = SharedSettings.LoadSettingsResultEnum.Success Then
                _DataFolder = settings.FileLocations.Data
            End If
        End Sub

        Public Async Function OpenDefaultDatabaseAsync(createIfMissing As Boolean, Optional silent As Boolean = False) As Task(Of Boolean)
            If String.IsNullOrWhiteSpace(_DataFolder) Then
                ReportError("opening the directory database", "the profile names no Data folder", silent)
                Return False
            End If
            Dim file = IO.Path.Combine(_DataFolder, DatabaseName & ".events.log")
            If Not IO.File.Exists(file) Then
                If Not createIfMissing Then Return False
                Directory.CreateDirectory(_DataFolder)
            End If
            _EventsFile = file
            Await AddEventAsync(New EventItem($"{_ProductInfo.ApplicationName} opened the directory"))
            Return True
        End Function

        ''' <summary>Appends the event whole before the next one starts, as events can be raised back to back.</summary>
        Public Function AddEventAsync(eventItem As EventItem) As Task
            If _EventsFile Is Nothing Then Return Task.CompletedTask
            If eventItem.Application Is Nothing Then eventItem.Application = _ProductInfo.ApplicationName
            SyncLock _EventsLock
                IO.File.AppendAllText(_EventsFile, JsonConvert.SerializeObject(eventItem) & Environment.NewLine)
            End SyncLock
            Return Task.CompletedTask
        End Function

        Public Function LogApplicationLoadedAsync(info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo,
                                                  Optional localOnly As Boolean = False) As Task
            Return AddEventAsync(New EventItem($"{info.Title} {info.Version} loaded" & If(localOnly, " (not connected to cloud storage)", "")))
        End Function

        Public Async Function CloseDatabaseAsync(silent As Boolean) As Task
            Await AddEventAsync(New EventItem($"{_ProductInfo.ApplicationName} closed the directory"))
            _EventsFile = Nothing
        End Function

    End Class

End Namespace
