' Stand-in for the GaldeLio.MyriadMediaEngineCore6 library, which can't be had here: exit codes,
' local profile folders, device settings, the preview creator (it stands for an encoder and writes
' the source's audio unchanged) and the editor's application callback.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI

Namespace GaldeLio.MyriadMediaEngineCore6

    ''' <summary>Process exit codes. Success and NoError are two names of 0.</summary>
    Public Enum ExitCodesEnum
        Success = 0
        NoError = 0
        Failed = 1
        Application_invalid_validation_code
        Application_invalid_action_parameter
        Application_failed_to_load_shared_settings
        Application_failed_to_open_directory_database
        Application_No_database_specified
        Application_Station_database_not_found
        Application_failed_to_open_station_database
        ExportMediaFile_No_Media_File
        ExportMediaFile_No_Media_ID
        ExportMediaFile_Invalid_Media_ID
        ExportMediaFile_Failed
        CreateMediaPreviewFile_No_Media_ID
        CreateMediaPreviewFile_Invalid_Media_ID
        CreateMediaPreviewFile_Failed
        ImportMediaFile_No_Media_File
        ImportMediaFile_Media_File_Not_Found
        ImportMediaFile_No_Media_ID
        ImportMediaFile_Invalid_Media_ID
        ImportMediaFile_Failed
        SyncLog_No_stationId
        SyncLog_Invalid_stationId
        SyncLog_No_startDate
        SyncLog_No_endDate
        SyncLog_start_after_end_date
        SyncLog_Station_database_not_found
        SyncLog_Failed
        MergeAdvertsIntoLog_No_startDate
        MergeAdvertsIntoLog_No_endDate
        MergeAdvertsIntoLog_start_after_end_date
        MergeAdvertsIntoLog_Failed
        RemoveAdvertsFromLog_No_startDate
        RemoveAdvertsFromLog_No_endDate
        RemoveAdvertsFromLog_Failed
        DeleteMedia_No_Media_ID
        DeleteMedia_Invalid_Media_ID
        DeleteMedia_Failed
        MoveMedia_Failed
        CopyMedia_Failed
        ValidationCodeNotSupplied = 101
        ParameterIssue
        NoProfileDatabaseFound
        RemoteMediaNoFileName
        ProfileDatabaseProblem
        PlayoutSettingsProblem
        DirectoryStartupProblem
        ProblemWithDatabaseOpenClose
        CantIdentifyThisLocation
    End Enum

    Public Module MediaEngCoreShared

        ''' <summary>The profile's folder of local files under the user's local application data.</summary>
        Public Function GetMyriadLocalFilesDirectory(profileName As String) As String
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "GaldeLio", "Myriad6", profileName)
        End Function

        ''' <summary>The item type override kept in the media record; Nothing when there is none.</summary>
        Public Function GetMyriadItemTypeOverrideFromMediaItem(item As MediaItem) As MyriadItemTypes?
            Return item?.ItemTypeOverride
        End Function

    End Module

    ''' <summary>The audio devices that the editor edits and records with, by device uid.</summary>
    Public Class MediaDevicesSettings
        Public Property EditAudioUid As String = ""
        Public Property RecordAudioUid As String = ""
    End Class

    ''' <summary>The playout engine isn't part of this stand-in; the editor asks for none.</summary>
    Public Class MediaEngine
    End Class

    Public Class QuickPlayParams
        Public Property MediaId As Integer
    End Class

End Namespace

Namespace GaldeLio.MyriadMediaEngineCore6.Media.Previews

    Public Class PreviewAudioFileCreator

        Public Class CreatePreviewFileParams
            Public Property SourceFile As String
            Public Property DestFile As String
            Public Property FilePart As MediaFilePartFlags
            Public Property BitRate As Integer
        End Class

        Public Property Progress As ProgressClass

        ''' <summary>Writes the preview file from the source and returns its name. It stands for an encoder: the audio is written unchanged.</summary>
        Public Function CreatePreview(params As CreatePreviewFileParams) As String
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(params.DestFile))
            IO.File.Copy(params.SourceFile, params.DestFile, True)
            If Progress IsNot Nothing Then Progress.CurrentActionProgress = 100
            Append($"Preview {params.DestFile} written at {params.BitRate} kbit/s from {params.SourceFile}")
            Return params.DestFile
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadMediaEngineCore6.UI

    Public Module MediaEngCoreUIShared
        Public Sub SetDebugMode(config As DebugSharedConfig)
            CommonShared.SetDebugMode(config)
        End Sub
    End Module

    ''' <summary>What a hosting application offers the library's views.</summary>
    Public Interface IAppCallback
        Enum RequestProgressBarStyleEnum
            Docked
        End Enum
        Delegate Sub OpenReportItemMethod(sender As Object, item As Object)
        Property CurrentUser As MyriadUser
        ReadOnly Property OpenReportItemDelegate As OpenReportItemMethod
        Function RequestDockedProgressBar(sender As Object, style As RequestProgressBarStyleEnum) As ProgressClass
        Sub DisplayDockedProgressBar(sender As Object, progress As ProgressClass)
        Sub ReleaseDockedProgressBar(sender As Object, progress As ProgressClass)
        Function GetMediaEngine(stationId As Integer) As MediaEngine
        Function QuickPlayMediaItemAsync(sender As Object, params As QuickPlayParams, silentMode As Boolean) As Task(Of Integer)
        Function QuickCueMediaItemAsync(sender As Object, params As QuickPlayParams, silentMode As Boolean) As Task(Of Integer)
        Sub SetupViewTile(newTile As IViewTile, databaseBase As MyriadDatabaseBase, stationId As Integer)
        Sub TeardownViewTile(viewTile As IViewTile)
        Sub EditItem(sender As Object, editArgs As IViewTileEditable.EditItemEventArgs)
    End Interface

End Namespace

Namespace GaldeLio.Multimedia6

    Public Class AudioFormat
        Public Enum FormatTypeEnum
            Unknown
            Wav
            Opus
        End Enum
        Public Property FormatType As FormatTypeEnum
        Public Property BitRate As Integer
    End Class

    Public Module MultimediaMethods
        Public Function GetAudioFormatTypeFromFileExtension(fileName As String) As AudioFormat.FormatTypeEnum
            Dim formatType As AudioFormat.FormatTypeEnum
            Dim extension = IO.Path.GetExtension(If(fileName, "")).TrimStart("."c)
            Return If(extension <> "" AndAlso [Enum].TryParse(extension, True, formatType), formatType, AudioFormat.FormatTypeEnum.Unknown)
        End Function
    End Module

End Namespace
