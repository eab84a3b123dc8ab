' Runs one maintenance action against a station database, chosen from the command line, and ends
' the process with an exit code that describes the outcome. Application_Startup checks the
' validation code and /action, then may start metrics and a progress window, loads the shared
' settings profile, opens the directory database and then the station database named by /Database,
' and calls one action method. Each action method reads its own switches from
' Environment.CommandLine. On bad input it shows a warning and returns a specific ExitCodesEnum
' value; otherwise it calls into _MyriadDatabase or a station's shared playout log. Startup sets
' _CMDLineSilent, _ProgressWindow, _StationId, _SharedSettings and AppMetrics before the action
' runs, and the action methods read them. After the action both databases are closed, the run
' duration is recorded, and Shutdown passes the result on as the process exit code.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6

#Disable Warning PC001
''' <summary>
''' Application class whose Startup handler drives the whole run; each action method below returns
''' an ExitCodesEnum value that Startup later hands to Shutdown.
''' </summary>
Friend Class Application
#Enable Warning PC001

  ''' <summary>
  ''' Exports one media item to a file. It requires /filename and a non-zero /mediaId that
  ''' IsMediaIdValid accepts, then passes both to Media.ExportMediaFile with the window's progress
  ''' tracker when a window exists. Each failed check returns its own exit code, so a caller can
  ''' tell a missing file name from a missing ID or an unknown one.
  ''' </summary>
  Private Function ExportMediaFile() As ExitCodesEnum

    'Exports a Media file from the Myriad Media library
    '======================================================

    EnterMethod()
    ' The /filename value is read from the raw command line; an empty result stops the export
    ' before any ID is looked at.
    Dim strFileName = GetStringSection2(Environment.CommandLine, "/filename", "=", False, " ", True)
    If strFileName = "" Then

      ' The progress window is taken out of topmost first so the warning box is not hidden behind
      ' it; the action methods use the same step before their warnings.
      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      MessageBox.Show("No Media file was specified to Export to, " &
                      "please contact GaldeLio for more information",
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod("No Media file specified")
      Return ExitCodesEnum.ExportMediaFile_No_Media_File

    End If

    ' Val reads only the leading number of the text, so '/mediaId=12x' gives 12 and text with no
    ' leading number gives 0; CInt then turns it into an Integer, and 0 is treated as no ID given.
    Dim mediaId = CInt(Val(GetStringSection2(Environment.CommandLine, "/mediaId", "=", False, " ", True)))
    If mediaId = 0 Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      MessageBox.Show("No Media ID was specified to Export, " &
                      "please contact GaldeLio for more information",
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod("No media item specified")
      Return ExitCodesEnum.ExportMediaFile_No_Media_ID

    End If

    ' A non-zero ID can still be rejected here, and in that case ExportMediaFile is never called
    ' for it.
    If Not _MyriadDatabase.Media.IsMediaIdValid(mediaId) Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      MessageBox.Show(String.Format("The Media ID ({0}) was not valid, " &
                                    "please contact GaldeLio for more information", mediaId.ToString()),
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod("invalid media id specified " & mediaId.ToString())
      Return ExitCodesEnum.ExportMediaFile_Invalid_Media_ID

    End If

    ' The ?. operator makes Progress Nothing when the run has no /showProgress window; silent
    ' passes on the state of the /silent switch.
    Dim result = _MyriadDatabase.Media.ExportMediaFile(mediaId, strFileName,
                                                       exportFileParams:=New MyriadMedia.ExportFileParams() With
                                                       {
                                                         .Progress = _ProgressWindow?.Progress
                                                       }, silent:=_CMDLineSilent)

    ' A True result maps to Success; False gives ExportMediaFile_Failed, and this method shows no
    ' message of its own for it.
    If result Then

      ExitMethod("Success")
      Return ExitCodesEnum.Success

    End If

    ExitMethod("Failed")
    Return ExitCodesEnum.ExportMediaFile_Failed

  End Function

  ''' <summary>
  ''' Builds a preview audio file for one media item. The ID arrives as a parameter because two
  ''' paths reach this method: Startup's dispatch and the step after a successful media import. It
  ''' validates the ID and picks a preview format. It skips the work when an up-to-date preview
  ''' already exists (unless /force is given) or when an Opus source has preview formats turned off.
  ''' Otherwise it runs PreviewAudioFileCreator and maps the string it returns to an exit code.
  ''' </summary>
  Private Function CreateMediaPreviewFile(mediaId As Integer) As ExitCodesEnum

    'Creates a Preview Media file
    '====================================

    EnterMethod()
    ' Zero here means /mediaId was missing or unreadable when Startup parsed it for the preview
    ' action.
    If mediaId = 0 Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      MessageBox.Show("No Media ID was specified to create the preview file for, " &
                      "please contact GaldeLio for more information",
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod("No media item specified")
      Return ExitCodesEnum.CreateMediaPreviewFile_No_Media_ID

    End If

    If Not _MyriadDatabase.Media.IsMediaIdValid(mediaId) Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      MessageBox.Show(String.Format("The Media ID ({0}) was not valid, " &
                                    "please contact GaldeLio for more information", mediaId.ToString()),
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod("invalid media id specified " & mediaId.ToString())
      Return ExitCodesEnum.CreateMediaPreviewFile_Invalid_Media_ID

    End If

    ' A new progress line is added so the preview step gets its own success or failure mark, which
    ' is set once CreatePreview returns.
    If _ProgressWindow IsNot Nothing Then _ProgressWindow.Progress.AddAction("Creating preview file")

    With _MyriadDatabase

      ' The creator reports into the same progress tracker as the window, or into none when no
      ' window exists.
      Dim previewCreator = New Media.Previews.PreviewAudioFileCreator() _
            With {.Progress = _ProgressWindow?.Progress}
      ' WAVM_192 is the format used when /PreviewFormat is absent or does not parse.
      Dim previewFormat = MediaTransferFormatEnum.WAVM_192
      ' Enum.TryParse writes the enum's zero value into previewFormat when parsing fails, so the
      ' default has to be assigned again afterwards; it also accepts a numeric string and takes it
      ' as the underlying value.
      If Not System.Enum.TryParse(GetStringSection2(Environment.CommandLine, "/PreviewFormat", "=", False, " ", True), previewFormat) Then

        previewFormat = MediaTransferFormatEnum.WAVM_192

      End If

      ' Any case-insensitive occurrence of '/force' in the command line skips the freshness check.
      ' Because of AndAlso, the database is asked about the existing preview only when /force is
      ' absent. An existing, up-to-date preview returns Success without creating anything.
      If Environment.CommandLine.IndexOf("/force", StringComparison.InvariantCultureIgnoreCase) < 0 AndAlso
         .Media.CheckPreviewFileExistsAndIsUpToDate(mediaId, MediaFilePartFlags.PreviewFile, previewFormat) Then

        ExitMethod("Already exists and is up to date")
        Return ExitCodesEnum.Success

      End If

      ' The source is the item's full location and the destination is the preview file name for
      ' the chosen format, so a different /PreviewFormat writes to a different file. The bit rate
      ' comes from the database's audio format settings for that same format.
      Dim params = New Media.Previews.PreviewAudioFileCreator.CreatePreviewFileParams() With
      {
             .SourceFile = _MyriadDatabase.Media.ReadItemLocation(mediaId, DataLocations.LocationTypeEnum.Full, _CMDLineSilent),
             .DestFile = _MyriadDatabase.Media.GetPreviewFullFilename(mediaId, MediaFilePartFlags.PreviewFile, previewFormat),
             .FilePart = MediaFilePartFlags.PreviewFile,
             .BitRate = MyriadDatabase.DatabaseSettings.Media.GetAudioFormat(previewFormat).BitRate
           }
      ' When the source file's extension marks it as Opus and the database does not use a separate
      ' preview audio format, the method returns Success without creating anything.
      If Multimedia6.MultimediaMethods.GetAudioFormatTypeFromFileExtension(params.SourceFile) = Multimedia6.AudioFormat.FormatTypeEnum.Opus AndAlso
        Not _MyriadDatabase.DatabaseSettings.Media.UsePreviewAudioFormat Then

        ExitMethod("Source file is opus and Preview Format is turned off, so no work to do ")
        Return ExitCodesEnum.Success

      End If

      ' Exceptions from CreatePreview are reported through ReportError, which respects /silent,
      ' and become the failure exit code, so a throwing creator still yields an ExitCodesEnum
      ' value.
      Try

        Dim result = previewCreator.CreatePreview(params)
        ' CreatePreview returns a string. VB's > comparison treats Nothing as an empty string, so
        ' only a non-empty result counts as success, both for the progress mark and for the exit
        ' code.
        If _ProgressWindow IsNot Nothing Then _ProgressWindow.Progress.CurrentActionSuccess =
          If(result > "", ProgressItem.SuccessEnum.Success, ProgressItem.SuccessEnum.Failed)
        If result > "" Then

          ExitMethod("Success")
          Return ExitCodesEnum.Success

        Else

          ExitMethod("Failed")
          Return ExitCodesEnum.CreateMediaPreviewFile_Failed

        End If

      Catch ex As Exception

        ReportError($"creating the preview file '{params.DestFile}'", ex, _CMDLineSilent)
        Return ExitCodesEnum.CreateMediaPreviewFile_Failed

      End Try

    End With

  End Function

  ''' <summary>
  ''' Set in Startup only after the directory database has opened, and cleared after it closes;
  ''' AddEventToDirectoryAsync checks it for Nothing before each use.
  ''' </summary>
  Friend Property DirectoryDatabase As DirectoryDatabase

  ''' <summary>
  ''' WithEvents attaches the LogActionEvent handler below automatically when Startup assigns this
  ''' field.
  ''' </summary>
  Private WithEvents _MyriadDatabase As MyriadDatabase

  ''' <summary>
  ''' Forwards each log event raised by the station database to the directory database; a Nothing
  ''' item is ignored.
  ''' </summary>
  Private Sub _MyriadDatabase_LogActionEvent(sender As MyriadDatabase, logItem As EventItem) _
         Handles _MyriadDatabase.LogActionEvent

    If logItem IsNot Nothing Then

      ' AddEventToDirectoryAsync is an Async Sub, so this call returns at its first await and the
      ' event write is not awaited by the handler.
      AddEventToDirectoryAsync(logItem)

    End If

  End Sub

  ''' <summary>
  ''' Exposes the station database outside this class; the DisplayDatabaseSettings action reads it
  ''' through My.Application.
  ''' </summary>
  Public ReadOnly Property MyriadDatabase As MyriadDatabase
    Get

      Return _MyriadDatabase

    End Get
  End Property

  ''' <summary>
  ''' Metrics client, created in Startup only for actions that turn metrics on and Nothing
  ''' otherwise, which is why the exit path uses ?. on it.
  ''' </summary>
  Friend AppMetrics As Metrics
  ''' <summary>
  ''' Shared settings loaded from the /Profile profile. Their FileLocations supply the SQL
  ''' connection string used for the directory, station and source databases.
  ''' </summary>
  Private _SharedSettings As SharedSettings
  ''' <summary>
  ''' True when '/silent' appears anywhere in the command line, ignoring case. It is passed to the
  ''' database calls and suppresses some message boxes and reporting.
  ''' </summary>
  Private _CMDLineSilent As Boolean
  ''' <summary>
  ''' Created only with /showProgress, so it is Nothing in other runs; uses throughout the class are
  ''' guarded by a Nothing check or ?.
  ''' </summary>
  Private _ProgressWindow As ProgressBarWindow

  ''' <summary>
  ''' Passed into ProductInfo, together with the product ID below, when Startup builds the directory
  ''' database.
  ''' </summary>
  Friend Const MYRIAD_DIRECTORY_APPNAME As String = "Myriad SE Utility v6"

  Friend Const MYRIADPLAYOUT_PRODUCT_ID As Integer = 10105

  ''' <summary>
  ''' Station for the log actions; -1 means /stationId was not given, which those actions reject.
  ''' Text that Val cannot read gives 0, not -1, so it gets past that check and is tested against
  ''' the station list instead.
  ''' </summary>
  Private _StationId As Integer = -1

  ''' <summary>
  ''' Set from /action in Startup before any other work; it stays Unknown only when Startup exits on
  ''' an unrecognised action.
  ''' </summary>
  Friend Property ActionMode As ActionModeEnum = ActionModeEnum.Unknown

  ''' <summary>
  ''' A new AssemblyInfo for the executing assembly is built on each read.
  ''' </summary>
  Friend ReadOnly Property Info As ApplicationServices.AssemblyInfo
    <DebuggerHidden>
    Get

      Return New ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())

    End Get
  End Property

  ''' <summary>
  ''' Imports a media file into a given media ID. It checks /filename, that the file exists, and the
  ''' ID. It then builds import parameters from optional override switches and deletes the existing
  ''' item if one is present and not already flagged deleted. Next it imports the file and, if
  ''' asked, creates its preview. Only the import result decides the exit code.
  ''' </summary>
  Private Async Function ImportMediaFileAsync() As Task(Of ExitCodesEnum)

    'Import a Media file to the Myriad Media library
    '=====================================================

    EnterMethod()
    ' Holds the import outcome; every path that reaches the final check assigns it from the import
    ' result first.
    Dim blnSuccess = True
    Dim strFileName = GetStringSection2(Environment.CommandLine, "/filename", "=", False, " ", True)
    ' An empty file name stops the run before the file system is checked.
    If strFileName = "" Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      MessageBox.Show("No Media file was specified to import, " &
                      "please contact GaldeLio for more information",
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod("No media file specified")
      Return ExitCodesEnum.ImportMediaFile_No_Media_File

    End If

    'Check the file exists
    '-----------------------

    If Not CheckFileExists(strFileName) Then

      ' A missing file stops the run before the media ID is read, and returns
      ' ImportMediaFile_Media_File_Not_Found.
      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      MessageBox.Show(String.Format("The file '{0}' does not exist, " &
                                    "please contact GaldeLio for more information", strFileName),
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod("file not found")
      Return ExitCodesEnum.ImportMediaFile_Media_File_Not_Found

    End If

    ' Same Val/CInt parsing as the export: a missing or non-numeric /mediaId becomes 0 and is
    ' rejected below.
    Dim mediaId = CInt(Val(GetStringSection2(Environment.CommandLine, "/mediaId", "=", False, " ", True)))
    If mediaId = 0 Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      MessageBox.Show("No Media ID was specified to import into, " &
                      "please contact GaldeLio for more information",
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod("No media item specified")
      Return ExitCodesEnum.ImportMediaFile_No_Media_ID

    End If

    If Not _MyriadDatabase.Media.IsMediaIdValid(mediaId) Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      MessageBox.Show(String.Format("The Media ID ({0}) was not valid, " &
                                    "please contact GaldeLio for more information", mediaId.ToString()),
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod("invalid media id specified " & mediaId.ToString())
      Return ExitCodesEnum.ImportMediaFile_Invalid_Media_ID

    End If

    With _MyriadDatabase

      ' Progress is attached only when a window exists; the Settings object then receives only the
      ' overrides whose switches are present.
      Dim importParams As New MyriadMedia.ImportMediaFileParams With
            {
            .Progress = _ProgressWindow?.Progress
            }

      ' Each override is applied only when its switch text occurs in the command line, so leaving
      ' a switch out keeps whatever value the import would otherwise use. The test is a
      ' case-insensitive substring search, so the switch text inside a longer word also counts.
      If Environment.CommandLine.IndexOf("/ItemTitle", StringComparison.InvariantCultureIgnoreCase) >= 0 Then importParams.Settings.ForceItemTitle = GetStringSection2(Environment.CommandLine, "/ItemTitle", "=", False, " ", True)
      If Environment.CommandLine.IndexOf("/artist", StringComparison.InvariantCultureIgnoreCase) >= 0 Then importParams.Settings.ForceFirstArtistName = GetStringSection2(Environment.CommandLine, "/artist", "=", False, " ", True)
      If Environment.CommandLine.IndexOf("/itemDescription", StringComparison.InvariantCultureIgnoreCase) >= 0 Then importParams.Settings.ForceItemDescription = GetStringSection2(Environment.CommandLine, "/itemDescription", "=", False, " ", True)
      If Environment.CommandLine.IndexOf("/DisplayAs", StringComparison.InvariantCultureIgnoreCase) >= 0 Then importParams.Settings.ForceDisplayAs = GetStringSection2(Environment.CommandLine, "/DisplayAs", "=", False, " ", True)
      If Environment.CommandLine.IndexOf("/DisplayBy", StringComparison.InvariantCultureIgnoreCase) >= 0 Then importParams.Settings.ForceDisplayBy = GetStringSection2(Environment.CommandLine, "/DisplayBy", "=", False, " ", True)
      ' The item type is cast from a number, e.g. '/ItemType=3' becomes MediaItemTypes value 3. A
      ' category override is considered only when an item type is also given.
      If Environment.CommandLine.IndexOf("/ItemType", StringComparison.InvariantCultureIgnoreCase) >= 0 Then

        importParams.Settings.ForceItemType = CType(CInt(Val(GetStringSection2(Environment.CommandLine, "/ItemType", "=", False, " ", True))), MediaItemTypes)
        If Environment.CommandLine.IndexOf("/Category", StringComparison.InvariantCultureIgnoreCase) >= 0 Then

          ' The /Category number becomes the value of a forced attribute of type Category; the 0
          ' and 1 arguments are passed as they stand.
          importParams.Settings.AddForceAttribute(New ItemAttribute(0,
            AttributeTypeInfo.AttributesTypeEnum.Category,
            1, CInt(Val(GetStringSection2(Environment.CommandLine, "/Category", "=", False, " ", True)))))

        End If

      End If

      'Check to see if the Media record already exists, if it does then it will just be updated
      '================================================================================

      Dim readItemStatusResult = Await .Media.ReadItemStatusAsync(mediaId, _CMDLineSilent)
      ' A status of Nothing, or one that already carries the Deleted flag, skips the delete;
      ' otherwise the live item is removed before the file is imported into the same ID. The And
      ' masks out the flag, so any status with the Deleted bit set gives a non-zero result.
      If readItemStatusResult IsNot Nothing AndAlso (readItemStatusResult.ItemStatus And MediaStatusFlags.Deleted) = 0 Then

        Dim deleteResult = Await .Media.DeleteItemAsync(mediaId, silent:=_CMDLineSilent)
        ' If the existing item cannot be removed, the import is not attempted and the run ends
        ' with ImportMediaFile_Failed.
        If Not deleteResult Then

          ExitMethod("Failed to delete existing item")
          Return ExitCodesEnum.ImportMediaFile_Failed

        End If

      End If

      ' The import uses the same media ID, so a re-import replaces the item that was just deleted.
      Dim importResult = Await .Media.ImportMediaFileAsync(mediaId, strFileName, importParams,
                                                           _CMDLineSilent)
      blnSuccess = importResult.Success
      ' The preview is built only after a successful import and only when /CreateMediaPreview
      ' appears. Its exit code is discarded, so a preview failure does not change this method's
      ' result, although the preview step can still show its own warnings.
      If importResult.Success AndAlso
         Environment.CommandLine.IndexOf("/CreateMediaPreview", StringComparison.InvariantCultureIgnoreCase) >= 0 Then

        CreateMediaPreviewFile(mediaId)

      End If

    End With

    ' The result comes from the import alone.
    If blnSuccess Then

      ExitMethod("Success")
      Return ExitCodesEnum.Success

    Else

      ExitMethod("Failed")
      Return ExitCodesEnum.ImportMediaFile_Failed

    End If

  End Function

  ''' <summary>
  ''' Writes one event to the directory database when it is open; with no directory database the
  ''' event is dropped without notice. As an Async Sub it cannot be awaited by its callers.
  ''' </summary>
  Public Async Sub AddEventToDirectoryAsync(eventItem As EventItem)

    If DirectoryDatabase Is Nothing Then

    Else

      Await DirectoryDatabase.AddEventAsync(eventItem)

    End If

  End Sub

  ''' <summary>
  ''' Imports a transport file into a media ID with the same checks and delete-then-import order as
  ''' ImportMediaFileAsync, but with no override switches and no preview step; its failures reuse
  ''' the ImportMediaFile exit codes.
  ''' </summary>
  Private Async Function ImportTransportFileAsync() As Task(Of ExitCodesEnum)

    'Import a Transport file to the Myriad Media library
    '=====================================================

    EnterMethod()
    ' An empty /filename ends the run with the same code the media import uses for a missing file.
    Dim strFileName = GetStringSection2(Environment.CommandLine, "/filename", "=", False, " ", True)
    If strFileName = "" Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      MessageBox.Show("No transport file was specified to import, " &
                      "please contact GaldeLio for more information",
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod("No transport file specified")
      Return ExitCodesEnum.ImportMediaFile_No_Media_File

    End If

    'Check the file exists
    '-----------------------

    If Not CheckFileExists(strFileName) Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      MessageBox.Show(String.Format("The file '{0}' does not exist, " &
                                    "please contact GaldeLio for more information", strFileName),
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod("file not found")
      Return ExitCodesEnum.ImportMediaFile_Media_File_Not_Found

    End If

    ' Parsed with Val, so a missing or non-numeric value becomes 0 and is rejected.
    Dim mediaId = CInt(Val(GetStringSection2(Environment.CommandLine, "/mediaId", "=", False, " ", True)))
    If mediaId = 0 Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      MessageBox.Show("No Media ID was specified to import into, " &
                      "please contact GaldeLio for more information",
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod("No media item specified")
      Return ExitCodesEnum.ImportMediaFile_No_Media_ID

    End If

    If Not _MyriadDatabase.Media.IsMediaIdValid(mediaId) Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      MessageBox.Show(String.Format("The Media ID ({0}) was not valid, " &
                                    "please contact GaldeLio for more information", mediaId.ToString()),
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod("invalid media id specified " & mediaId.ToString())
      Return ExitCodesEnum.ImportMediaFile_Invalid_Media_ID

    End If

    With _MyriadDatabase

      ' Only progress is set on the parameters; nothing from the command line changes them.
      Dim importParams As New MyriadMedia.ImportTransportFileParams With
      {
      .Progress = _ProgressWindow?.Progress
      }

      'Check to see if the Media record already exists, if it does then it will just be updated
      '================================================================================

      Dim readItemStatusResult = Await .Media.ReadItemStatusAsync(mediaId, silent:=_CMDLineSilent)
      ' Same rule as the media import: only an item that is present and lacks the Deleted flag is
      ' removed first, and a failed removal ends the run before the import.
      If readItemStatusResult IsNot Nothing AndAlso (readItemStatusResult.ItemStatus And MediaStatusFlags.Deleted) = 0 Then

        Dim deleteResult = Await .Media.DeleteItemAsync(mediaId, silent:=_CMDLineSilent)
        If Not deleteResult Then

          ExitMethod("Failed to delete existing item")
          Return ExitCodesEnum.ImportMediaFile_Failed

        End If

      End If

      ' The import result alone decides between Success and ImportMediaFile_Failed.
      Dim importResult = Await .Media.ImportTransportFileAsync(mediaId, strFileName, importParams, _CMDLineSilent)

      If importResult.Success Then

        ExitMethod("Success")
        Return ExitCodesEnum.Success

      Else

        ExitMethod("Failed")
        Return ExitCodesEnum.ImportMediaFile_Failed

      End If

    End With

  End Function

  ''' <summary>
  ''' Drives the whole run; each handled path ends with Shutdown. The order matters. The validation
  ''' code and /action are checked before any database work. The shared settings must load before
  ''' the directory database, which needs their connection string. The directory database must be
  ''' open before the station database is built with it. As an Async Sub, the handler returns at its
  ''' first await while the rest continues later.
  ''' </summary>
  Private Async Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup

    Xceed.Wpf.Toolkit.Licenser.LicenseKey = "<XCEED-LICENSE-KEY>"
    ' Started first so the recorded run duration covers startup, the opening of both databases and
    ' the action itself.
    Dim stpwTime As Stopwatch = Stopwatch.StartNew()

    'Init the Debug.vb Functionality in the Common6.DLL (BRDebug Object)
    GaldeLio.Common6.Debug.InitDebug(Environment.GetCommandLineArgs.ToList())
    GaldeLio.Common6.Debug.EnterMethod()

    'Setup anything in the common libraries
    GaldeLio.Common6.Debug.Append("Setting library debug modes")
    'v5.12.17241.1410 Debug Refactor
    Common6.CommonShared.SetDebugMode(GaldeLio.Common6.Debug.SharedConfig)
    ' Each library gets the same shared debug configuration, so its tracing follows the settings
    ' InitDebug just read from the command-line arguments.
    Common6.UI.CommonUIShared.SetDebugMode(GaldeLio.Common6.Debug.SharedConfig)
    GaldeLio.Directory6.DirectoryShared.SetDebugMode(GaldeLio.Common6.Debug.SharedConfig)
    MyriadMediaEngineCore6.UI.MediaEngCoreUIShared.
      SetDebugMode(GaldeLio.Common6.Debug.SharedConfig)
    MyriadDatabaseCore6.UI.DbCoreUIShared.
      SetDebugMode(GaldeLio.Common6.Debug.SharedConfig)

    ' Any case-insensitive occurrence of '/silent' turns on silent mode for the whole run.
    _CMDLineSilent = Environment.CommandLine.IndexOf("/silent",
                                                     StringComparison.InvariantCultureIgnoreCase) >= 0

    'v3.22.17176.1140 Containerise system for different clients
    If Not DbCoreShared.CheckValidationCode(GetStringSection2(Environment.CommandLine, "/validation", "=", False, " ", True).ToLower()) Then

      ' The validation code is lowered before the check, so its case on the command line does not
      ' matter. A failed check shows this warning even in silent mode, and exits with its own code
      ' before any settings or databases are touched.
      MessageBox.Show("This Tool was not called correctly, " &
                      "please contact GaldeLio for more information",
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      Shutdown(ExitCodesEnum.Application_invalid_validation_code)
      Return

    End If
    'v4.9.18338.941 Open Metrics connection intelligently
    Dim blnSendMetricInformation As Boolean = False
    ' The /action value is lowered and matched against fixed names. Every action except
    ' createmediapreviewfile and displaydatabasesettings also turns on metrics. An unknown or
    ' missing action shows a warning and exits with Application_invalid_action_parameter.
    Select Case GetStringSection2(Environment.CommandLine, "/action", "=", False, " ", True).ToLower()

      Case "initialise"
        ActionMode = ActionModeEnum.Initialise
        blnSendMetricInformation = True
      Case "sendlog"
        ActionMode = ActionModeEnum.SendLog
        blnSendMetricInformation = True
      Case "removelog"
        ActionMode = ActionModeEnum.RemoveLog
        blnSendMetricInformation = True
      Case "mergeadvertlog"
        ActionMode = ActionModeEnum.MergeAdvertLog
        blnSendMetricInformation = True
      Case "removeadvertsfromlog"
        ActionMode = ActionModeEnum.RemoveAdvertsFromLog
        blnSendMetricInformation = True
      Case "deletemedia"
        ActionMode = ActionModeEnum.DeleteMedia
        blnSendMetricInformation = True
      Case "movemedia"
        ActionMode = ActionModeEnum.MoveMedia
        blnSendMetricInformation = True
      Case "copymedia"
        ActionMode = ActionModeEnum.CopyMedia
        blnSendMetricInformation = True
      Case "importmediafile"
        ActionMode = ActionModeEnum.ImportMediaFile
        blnSendMetricInformation = True
      Case "importtransportfile"
        ActionMode = ActionModeEnum.ImportTransportFile
        blnSendMetricInformation = True
      Case "exportmediafile"
        ActionMode = ActionModeEnum.ExportMediaFile
        blnSendMetricInformation = True
      Case "exporttransportfile"
        ActionMode = ActionModeEnum.ExportTransportFile
        blnSendMetricInformation = True
      Case "createmediapreviewfile"
        ActionMode = ActionModeEnum.CreateMediaPreviewFile
      Case "displaydatabasesettings"
        ActionMode = ActionModeEnum.DisplayDatabaseSettings
      Case Else

        MessageBox.Show("This Tool was not called correctly (no action instruction), " &
                        "please contact GaldeLio for more information",
                        GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
        Shutdown(ExitCodesEnum.Application_invalid_action_parameter)
        Return

    End Select
    ' The metrics client is created only for actions that set the flag, so AppMetrics stays
    ' Nothing for the preview and settings runs.
    If blnSendMetricInformation Then

      'v4.9.18338.941 Open Metrics connection intelligently
      AppMetrics = New Metrics(Me, False)

      AppMetrics.InitializeApplication(New Metrics.InitMetricsParams(
        "<APP-CENTER-SECRET>",
                                  "InstrumentationKey=<INSTRUMENTATION-KEY>;IngestionEndpoint=https://northeurope-2.in.applicationinsights.azure.com/;LiveEndpoint=https://northeurope.livediagnostics.monitor.azure.com/"),
                                       "SEUtility")
      ' The machine name is used as the metrics user id.
      Common6.Metrics.SetAppCenterUserId(My.Computer.Name)

    End If
    ' Starts as Success so an Initialise run, which jumps past all the work, still exits with
    ' Success.
    Dim eeResult As MyriadMediaEngineCore6.ExitCodesEnum = ExitCodesEnum.Success

    ' Initialise skips the progress window, settings and databases, and goes straight to recording
    ' the run duration and flushing metrics.
    If ActionMode = ActionModeEnum.Initialise Then
      GoTo LogExit
    End If

    'Initialise the progress window
    'v5.11.18050.529 Ability to show an initialisation splash screen
    If Environment.CommandLine.IndexOf("/showProgress", StringComparison.InvariantCultureIgnoreCase) >= 0 Then

      ' The window exists only with /showProgress; without it every later progress update is
      ' skipped.
      _ProgressWindow = New ProgressBarWindow
      With _ProgressWindow.Progress

        .MultiLine = True
        ' The caption comes from the action's Description attribute, e.g. MoveMedia shows 'Move
        ' Media item'.
        .MultiLineCaption = ActionMode.EnumDescription()
        .CurrentActionCaption = "Loading..."
        .ShowSuccess = True

      End With
      _ProgressWindow.SetCenteredOverElement(Window.GetWindow(Current.MainWindow))
      _ProgressWindow.Show()
      ' Setting Topmost to True and then False brings the window to the front once without keeping
      ' it above other windows.
      _ProgressWindow.Topmost = True
      _ProgressWindow.Topmost = False
      _ProgressWindow.Focus()

    End If

    'Load Shared Program Settings File
    '-----------------------------------
    Dim strProfileName = GetStringSection2(Environment.CommandLine, "/Profile", "=", False, " ", True)
    ' Without /Profile, the profile named Profile1 is used both for the shared settings and for
    ' the directory database.
    If strProfileName = "" Then strProfileName = "Profile1"

    Debug.Append(String.Format("selectedProfileName={0}", strProfileName))
    _SharedSettings = New SharedSettings()
    ' Reporting from LoadProfile is switched off entirely in silent mode and set to All otherwise.
    Dim loadResult = _SharedSettings.LoadProfile(strProfileName, True,
      If(_CMDLineSilent, SharedSettings.LoadProfileReportingLevelFlags.None,
         SharedSettings.LoadProfileReportingLevelFlags.All))
    'v6.0.19263.1634 Always check the logon status and ensure database load is correct
    'v6.1.19301.1205 Make sure the Sql Connection information is set correctly
    If loadResult <> SharedSettings.LoadSettingsResultEnum.Success AndAlso
       loadResult <> SharedSettings.LoadSettingsResultEnum.Restart Then

      ' Success and Restart both count as loaded. Any other result closes the progress window so
      ' the warning is visible, and exits with Application_failed_to_load_shared_settings.
      If _ProgressWindow IsNot Nothing Then

        _ProgressWindow.Close()
        _ProgressWindow = Nothing

      End If
      MessageBox.Show(String.Format("The Shared Settings could not be loaded for the profile '{0}'", strProfileName),
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      Debug.ExitMethod("failed to SharedSettings.LoadProfile")
      Shutdown(ExitCodesEnum.Application_failed_to_load_shared_settings)
      Return

    End If
    'v3.23.17182.1232 Setup Directory File Paths
    Dim productInfo = New ProductInfo("NoLicense", "NOPSQUID",
      MYRIAD_DIRECTORY_APPNAME, MYRIADPLAYOUT_PRODUCT_ID)

    ' The directory database takes its connection string from the shared settings just loaded, so
    ' it cannot be built before LoadProfile succeeds.
    Dim directoryDb = New DirectoryDatabase(productInfo)

    With directoryDb
      'v4.12.18198.934 Remember custom database name
      .LoadProfile(strProfileName, True)
      .SqlConnectionSettings = New SqlConnectionSettings(_SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString)

      'For Unit Testing, over-ride with a custom name (e.g. TestDirectory)
      'v4.15.18212.1224 Allow selection of Unit Testing Databases
      If _SharedSettings.FileLocations.UseCustomDirectoryName Then

        ' A custom directory name is used only when the setting is on and the name is non-empty;
        ' otherwise DatabaseName is not changed here.
        If _SharedSettings.FileLocations.CustomDirectoryName > "" Then

          directoryDb.DatabaseName = _SharedSettings.FileLocations.CustomDirectoryName

        End If

      End If

    End With
    ' A False result and an exception both end the run with
    ' Application_failed_to_open_directory_database; an exception is reported first, respecting
    ' /silent.
    Try

      'v2.14.16162.1421 Removed "silent" Parameter
      If Not Await directoryDb.OpenDefaultDatabaseAsync(True, _CMDLineSilent) Then

        Debug.ExitMethod("failed to open Directory Database")
        Shutdown(ExitCodesEnum.Application_failed_to_open_directory_database)
        Return

      End If

    Catch ex As Exception

      ReportError("Opening the Directory Database", ex, _CMDLineSilent)
      Debug.ExitMethod("failed to open Directory Database")
      Shutdown(ExitCodesEnum.Application_failed_to_open_directory_database)
      Return

    End Try

    ' Assigned only after a successful open. From this point AddEventToDirectoryAsync can forward
    ' events raised by the station database.
    DirectoryDatabase = directoryDb
    Await DirectoryDatabase.LogApplicationLoadedAsync(My.Application.Info, Not AzureMethods.AzureStorage.IsConnected)

    Dim strDatabase = GetStringSection2(Environment.CommandLine, "/Database", "=", False, " ", True)
    ' /Database names the station database, and it is required for every action that reaches this
    ' point.
    If strDatabase = "" Then

      If _ProgressWindow IsNot Nothing Then

        _ProgressWindow.Close()
        _ProgressWindow = Nothing

      End If
      MessageBox.Show("The database was not specified, " &
                      "please contact GaldeLio for more information",
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      Debug.ExitMethod("No database specified")
      Shutdown(ExitCodesEnum.Application_No_database_specified)
      Return

    End If

    'Open the station database
    '---------------------------------------------
    'v5.7.5.17245.1051 Consolidated database location settings
    With _SharedSettings.FileLocations

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Progress.CurrentActionCaption = "Checking Database exists"
      ' The existence check runs on the shared SQL connection before opening, so a wrong name
      ' gives Application_Station_database_not_found rather than an open failure.
      If Not Common6.Databases.CheckDatabaseExists(.SqlConnectionSettings.ConnectionString, strDatabase, _CMDLineSilent) Then

        If _ProgressWindow IsNot Nothing Then

          _ProgressWindow.Close()
          _ProgressWindow = Nothing

        End If
        MessageBox.Show(String.Format("The database '{0}' could not be found, " &
                                      "please contact GaldeLio for more information", strDatabase),
                        GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
        Debug.ExitMethod("No station database specified")
        Shutdown(ExitCodesEnum.Application_Station_database_not_found)
        Return

      End If


      If _ProgressWindow IsNot Nothing Then

        _ProgressWindow.Progress.CurrentActionProgress = 50
        _ProgressWindow.Progress.CurrentActionCaption = "Opening Database"

      End If
      Debug.Append(String.Format("Opening Station database '{0}'", strDatabase))
      ' The station database receives the shared file locations and the open directory database;
      ' assigning the WithEvents field also attaches the LogActionEvent handler.
      _MyriadDatabase = New MyriadDatabase(Nothing,
                                           _SharedSettings.FileLocations, DirectoryDatabase)

      'v3.23.17182.1732 Loading Directory Database Sql Profile
      'v6.0.19257.1501 Give databases a consistent connection string
      With _MyriadDatabase
        'v4.8.18295.1218 Cater for multiple databases
        'v6.1.19301.1205 Make sure the Sql Connection information is set correctly
        If Not Await .OpenDatabaseAsync(strDatabase,
                                        _SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString,
                                        New OpenDatabaseParams(True, _CMDLineSilent)) Then

          ' A failed open closes the progress window, warns, and exits with
          ' Application_failed_to_open_station_database.
          If _ProgressWindow IsNot Nothing Then

            _ProgressWindow.Close()
            _ProgressWindow = Nothing

          End If
          MessageBox.Show(String.Format("The database '{0}' could not be opened, " &
                                        "please contact GaldeLio for more information", strDatabase),
                          GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
          Debug.ExitMethod("Failed to Open the Myriad Station Database")
          Shutdown(ExitCodesEnum.Application_failed_to_open_station_database)
          Return

        End If

      End With

    End With

    'v5.1.16194.1215 Test Unit Allow specification of Station Id
    Dim strStationId = GetStringSection2(Environment.CommandLine, "/stationId", "=", False, " ", True)
    ' Only a non-empty /stationId changes _StationId from -1, e.g. '/stationId=7' gives 7.
    If strStationId > "" Then

      _StationId = CInt(Val(strStationId))

    End If

    ' Marks the opening step complete before the action adds its own progress lines.
    If _ProgressWindow IsNot Nothing Then

      _ProgressWindow.Progress.CurrentActionProgress = 100
      _ProgressWindow.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success

    End If


    'Carry out the action required
    '-------------------------------
    Select Case ActionMode

      ' Initialise never gets here because it jumped to LogExit earlier; this case keeps the
      ' result at Success anyway.
      Case ActionModeEnum.Initialise

        eeResult = ExitCodesEnum.Success

      ' Sending and removing hours share SyncLogAsync, which branches on ActionMode itself.
      Case ActionModeEnum.SendLog, ActionModeEnum.RemoveLog

        eeResult = Await SyncLogAsync()

      Case ActionModeEnum.MergeAdvertLog

        eeResult = Await MergeAdvertsIntoLogAsync()

      Case ActionModeEnum.RemoveAdvertsFromLog

        eeResult = Await RemoveAdvertsFromLogAsync()

      Case ActionModeEnum.DeleteMedia

        eeResult = Await DeleteMediaAsync()

      Case ActionModeEnum.MoveMedia

        eeResult = Await MoveMediaAsync()

      Case ActionModeEnum.CopyMedia

        eeResult = Await CopyMediaAsync()

      Case ActionModeEnum.ImportMediaFile

        eeResult = Await ImportMediaFileAsync()

      Case ActionModeEnum.ImportTransportFile

        eeResult = Await ImportTransportFileAsync()

      Case ActionModeEnum.ExportMediaFile

        ' ExportMediaFile is synchronous, so it is called without Await.
        eeResult = ExportMediaFile()

      Case ActionModeEnum.ExportTransportFile

        eeResult = Await ExportTransportFileAsync()

      Case ActionModeEnum.CreateMediaPreviewFile

        ' The preview action reads /mediaId here and passes it in, because CreateMediaPreviewFile
        ' also serves the import path, where the ID is already known.
        Dim mediaId = CInt(Val(GetStringSection2(Environment.CommandLine, "/mediaId", "=", False, " ", True)))
        eeResult = CreateMediaPreviewFile(mediaId)

      Case ActionModeEnum.DisplayDatabaseSettings

        ' A True return from the settings display maps to Success and anything else to Failed.
        If Await MyriadDatabaseCore6.UI.DbCoreUIShared.DisplayDatabaseSettingsAsync(My.Application.MyriadDatabase, My.Application.DirectoryDatabase, False) Then

          eeResult = ExitCodesEnum.Success

        Else

          eeResult = ExitCodesEnum.Failed

        End If

    End Select
    ' The station database is closed first and the directory database after it.
    _MyriadDatabase.CloseDatabase()

    If DirectoryDatabase IsNot Nothing Then

      ' Exceptions from closing the directory database are swallowed, so the run still records
      ' metrics and exits with the action's result; DirectoryDatabase is cleared only when the
      ' close succeeds.
      Try

        Await DirectoryDatabase.CloseDatabaseAsync(_CMDLineSilent)
        DirectoryDatabase = Nothing

      Catch exClose As Exception

        'End of the road son ... just ignore
        '-------------------------------------

      End Try

    End If

    'Log the exit
    '--------------

LogExit:
    'v4.1.18230.1347 Added Stopwatch
    stpwTime.Stop()
    ' RunDuration is tracked in milliseconds with the action mode as a property, e.g. a 4.2 second
    ' run records 4200. Metrics are then flushed, passing whether this was an Initialise run.
    If blnSendMetricInformation Then

      'v5.5.5.17080.1557 consolidated EverythingAsync code 
      AppMetrics?.TrackMetric("RunDuration", stpwTime.ElapsedMilliseconds,
                                   Metrics.GetPropertiesFromPairsArray("ActionMode", ActionMode))


      'v4.9.18338.941 Open Metrics connection intelligently
      Common6.Metrics.Flush(ActionMode = ActionModeEnum.Initialise)

    End If


    'Close down the errorlogging and close the errorlog window
    'v4.5.18272.1512 Store and display log items while running
    If _ProgressWindow IsNot Nothing Then

      ' Marks the window finished, then closes and releases it.
      _ProgressWindow.Progress.CurrentActionCaption = "Finished"
      _ProgressWindow.Progress.CurrentActionProgress = 100
      _ProgressWindow.Close()
      _ProgressWindow = Nothing

    End If
    ' The action result then becomes the process exit code through Shutdown.
    Debug.ExitMethod("Finished: Result=" & eeResult.ToString())

    'Answer the module call with the correct exit variable
    '------------------------------------------------------------
    Shutdown(eeResult)

  End Sub

  ''' <summary>
  ''' Actions that /action can select. The Description attributes supply the progress window caption
  ''' and the Move and Copy captions; Unknown and Initialise have none.
  ''' </summary>
  Friend Enum ActionModeEnum

    Unknown

    Initialise

    <ComponentModel.Description("Send hours to Log")>
    SendLog

    <ComponentModel.Description("Remove hours from Log")>
    RemoveLog

    <ComponentModel.Description("Merge Advert Logfiles into the Log")>
    MergeAdvertLog

    <ComponentModel.Description("Remove Adverts from ad breaks in the Log")>
    RemoveAdvertsFromLog

    <ComponentModel.Description("Delete Media item")>
    DeleteMedia

    <ComponentModel.Description("Move Media item")>
    MoveMedia

    <ComponentModel.Description("Copy Media item")>
    CopyMedia

    <ComponentModel.Description("Import a Media file")>
    ImportMediaFile

    <ComponentModel.Description("Import a Transport file")>
    ImportTransportFile

    <ComponentModel.Description("Export a Media file")>
    ExportMediaFile

    <ComponentModel.Description("Export a Transport file")>
    ExportTransportFile

    <ComponentModel.Description("Display Database Settings")>
    DisplayDatabaseSettings

    <ComponentModel.Description("Create Media Preview File")>
    CreateMediaPreviewFile

  End Enum

  ''' <summary>
  ''' In SendLog mode, copies hours of log from a source database into the station's playout log; in
  ''' RemoveLog mode, removes hours from that log. Both modes need a valid /stationId, /start and
  ''' /end, and a /Database4 name for a database that exists and opens; a 168-character
  ''' /schedulemask is optional. RemoveLog deletes hours within the log's own range. SendLog reads
  ''' items from the source, groups them into hours at each HourStart item and writes each hour,
  ''' handling hours that repeat when the clocks go back. It then may run a warnings report and
  ''' purge old log entries.
  ''' </summary>
  Private Async Function SyncLogAsync() As Task(Of ExitCodesEnum)

    'Send/Remove a Log
    '-------------------

    EnterMethod2()
    Dim blnSuccess = True
    ' The progress line is added before validation, so a bad station ID shows as a failed step.
    If _ProgressWindow IsNot Nothing Then _ProgressWindow.Progress.AddAction($"Checking for Station ID {_StationId}")
    ' -1 is the value left when /stationId was absent.
    If _StationId < 0 Then

      If _ProgressWindow IsNot Nothing Then

        _ProgressWindow.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failed
        _ProgressWindow.Topmost = False

      End If
      MessageBox.Show("The Station ID was not specified, " &
                      "please contact GaldeLio for more information",
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod2(DebugMode.Verbose, "No stationId")
      Return ExitCodesEnum.SyncLog_No_stationId

    End If

    'Check to Station Id is valid
    '------------------------------
    If Not _MyriadDatabase.Stations.ContainsKey(_StationId) Then

      ' A station ID missing from the loaded Stations collection fails here with
      ' SyncLog_Invalid_stationId.
      If _ProgressWindow IsNot Nothing Then

        _ProgressWindow.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failed
        _ProgressWindow.Topmost = False

      End If
      MessageBox.Show(String.Format("The Station ID specified ({0}) is not valid, " &
                                    "please contact GaldeLio for more information", _StationId),
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod2(DebugMode.Verbose, "Invalid stationId")
      Return ExitCodesEnum.SyncLog_Invalid_stationId

    End If
    With _MyriadDatabase.Stations(_StationId)

      If _ProgressWindow IsNot Nothing Then

        _ProgressWindow.Progress.CurrentActionCaption = String.Format("Connected to Station: {0}", .ToString())
        _ProgressWindow.Progress.CurrentActionProgress = 100
        _ProgressWindow.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success

      End If
      _MyriadDatabase.GetStationAttributesId(_StationId)

    End With

    'Read dates from command lines
    '---------------------------------------------------------------------
    Dim startDateString = GetStringSection2(Environment.CommandLine, "/start", "=", False, " ", True)

    ' Missing dates end the run with their own codes but, unlike the station checks, without a
    ' message box.
    If String.IsNullOrWhiteSpace(startDateString) Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      ExitMethod2(DebugMode.Verbose, "No startDate")
      Return ExitCodesEnum.SyncLog_No_startDate

    End If

    Dim endDateString = GetStringSection2(Environment.CommandLine, "/end", "=", False, " ", True)
    If String.IsNullOrWhiteSpace(endDateString) Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      ExitMethod(DebugMode.Warning, "No endDate")
      Return ExitCodesEnum.SyncLog_No_endDate

    End If
    Debug.Append(String.Format("StartDateString={0}, EndDateString={1}", startDateString, endDateString))

    'v5.10.17105.1056 Add setting filter
    Dim dtStartDate = ParseDate(startDateString)
    ' A parsed date with no kind is marked local, so later ToUniversalTime calls and comparisons
    ' treat it as local time.
    If dtStartDate.Kind = DateTimeKind.Unspecified Then dtStartDate = DateTime.SpecifyKind(dtStartDate, DateTimeKind.Local)

    'v5.10.18072.1042 Make sure the dates received are consistent
    Dim dtEndDate = ParseDate(endDateString)
    If dtEndDate.Kind = DateTimeKind.Unspecified Then dtEndDate = DateTime.SpecifyKind(dtEndDate, DateTimeKind.Local)
    ' The range is widened to whole hours. The start drops to the top of its hour and the end
    ' moves to the last second of its hour, e.g. start 10:25 becomes 10:00:00 and end 14:10
    ' becomes 14:59:59, so both partial hours are included.
    dtStartDate = dtStartDate.Date.AddHours(dtStartDate.Hour)
    dtEndDate = dtEndDate.Date.AddHours(dtEndDate.Hour + 1).AddSeconds(-1)
    ' After rounding, a start and end in the same hour still form a valid one-hour range; only a
    ' start in a later hour than the end is rejected.
    If dtStartDate > dtEndDate Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      ExitMethod2(DebugMode.Verbose, "Start date after end date")
      Return ExitCodesEnum.SyncLog_start_after_end_date

    End If

    ' /Database4 names the source database that log items are read from; it is checked and opened
    ' in both modes, although only SendLog reads from it.
    Dim strSourceDatabase = GetStringSection2(Environment.CommandLine, "/Database4", "=", False, " ", True)
    If strSourceDatabase = "" Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      MessageBox.Show("The v4 database was not specified, " &
                      "please contact GaldeLio for more information",
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod2(DebugMode.Verbose, "No v4 database specified")
      Return ExitCodesEnum.Application_No_database_specified

    End If


    'Check if the Database exists
    '-----------------------------
    If _ProgressWindow IsNot Nothing Then _ProgressWindow.Progress.AddAction("Checking Database exists (v4)")
    ' The source is looked up with the shared connection string; a missing database gives
    ' SyncLog_Station_database_not_found.
    If Not Common6.Databases.CheckDatabaseExists(_SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString,
                                                 strSourceDatabase, _CMDLineSilent) Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      MessageBox.Show(String.Format("The database '{0}' could not be found, " &
                                    "please contact GaldeLio for more information", strSourceDatabase),
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod2(DebugMode.Verbose, "No database specified")
      Return ExitCodesEnum.SyncLog_Station_database_not_found

    End If

    If _ProgressWindow IsNot Nothing Then

      _ProgressWindow.Progress.CurrentActionProgress = 50
      _ProgressWindow.Progress.CurrentActionCaption = "Opening Database (v4)"

    End If

    'Read the Log items to import
    '=============================

    Using sqlcnnSourceDatabase As New SqlClient.SqlConnection

      ' The source connection reuses the shared connection string after SanitiseConnectionString
      ' and appends an Initial Catalog for the /Database4 database. The Using block disposes the
      ' connection on every exit, including the early Returns inside it.
      Dim strConnectionString = DatabaseMethods.SanitiseConnectionString(
        _SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString)
      strConnectionString = strConnectionString & "Initial Catalog=" & strSourceDatabase & ";"

      sqlcnnSourceDatabase.ConnectionString = strConnectionString

      Try

        ' An open failure is reported, and returns the same not-found code as a missing database.
        sqlcnnSourceDatabase.Open()

      Catch ex As Exception

        If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
        ReportError($"opening the database '{strSourceDatabase}'", ex, _CMDLineSilent)
        ExitMethod2(DebugMode.Verbose, "Failed to Open the Myriad v4 Database")
        Return ExitCodesEnum.SyncLog_Station_database_not_found

      End Try

      If _ProgressWindow IsNot Nothing Then

        _ProgressWindow.Progress.CurrentActionProgress = 100
        _ProgressWindow.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success

      End If

      ' The mask holds one character for each hour of the week (7 × 24 = 168). A mask of any other
      ' length, or none, is replaced by all 'Y', which allows every hour.
      Dim strScheduleMask = GetStringSection2(Environment.CommandLine, "/schedulemask", "=", False, " ", True)
      If strScheduleMask.Length <> 168 Then strScheduleMask = New String("Y"c, 168)


      With _MyriadDatabase

        ' Both modes work on the station's shared playout log.
        Dim mlLog = .GetSharedPlayoutLog(_StationId, _CMDLineSilent)

        ' Counts the hours removed or the hour-start items read, for the metrics sent at the end
        ' of each mode.
        Dim lngCountHours = 0
        Select Case ActionMode
          Case ActionModeEnum.RemoveLog

            ' The log's first and last sequences bound the removal. A first sequence with
            ' SequenceBase 0 is treated as an empty log, so nothing is removed and no RemoveLog
            ' metrics are sent.
            Dim mslStartSequence = mlLog.ReadFirstSequence()
            Dim mslStopSequence = mlLog.ReadLastSequence()

            If mslStartSequence.SequenceBase > 0 Then

              ' The requested range is clamped to the log's own range, e.g. a request starting at
              ' 06:00 UTC against a log whose first sequence is at 08:00 UTC starts at 08:00.
              Dim dateStartSequence = dtStartDate.ToUniversalTime()
              If dateStartSequence < LogItemSequence.GetUtcDateTimeFromSequenceBase(mslStartSequence.SequenceBase) _
                Then dateStartSequence = LogItemSequence.GetUtcDateTimeFromSequenceBase(mslStartSequence.SequenceBase)

              Dim dateStopSequence = dtEndDate.ToUniversalTime()
              If dateStopSequence > LogItemSequence.GetUtcDateTimeFromSequenceBase(mslStopSequence.SequenceBase) _
                Then dateStopSequence = LogItemSequence.GetUtcDateTimeFromSequenceBase(mslStopSequence.SequenceBase)

              If _ProgressWindow IsNot Nothing Then

                _ProgressWindow.Progress.AddAction(String.Format("Remove Log: {0} to {1}",
                                                                 dateStartSequence.ToLocalTime().ToString("g"),
                                                                 dateStopSequence.ToLocalTime().ToString("g")))

              End If

              'Collect the hours allowed by the schedule mask
              '------------------------------------------------
              Dim blnAllHoursInMask = True
              Dim liHours As New List(Of DateTime)
              ' Steps one hour at a time from the start, e.g. start 10:00 with stop 13:59:59
              ' visits 10:00, 11:00, 12:00 and 13:00. New DateTime(ticks) has Unspecified kind,
              ' which ToLocalTime treats as UTC, and that matches the UTC range being walked.
              For lngTicks As Long = dateStartSequence.Ticks To dateStopSequence.Ticks Step TimeSpan.FromHours(1).Ticks

                Dim dtHour = New DateTime(lngTicks)
                Dim iHourInWeek = GetHourInWeek(dtHour.ToLocalTime())
                ' Mid is 1-based, so hour-in-week 0 reads the first character, and Trim makes a
                ' space count as blank; e.g. a space at position 25 excludes hour-in-week 24.
                If Trim(Mid(strScheduleMask, iHourInWeek + 1, 1)) = "" Then

                  blnAllHoursInMask = False

                Else

                  liHours.Add(dtHour)

                End If

              Next

              ' When the mask allows every hour in the range, one DeleteHoursAsync call removes it
              ' all; otherwise only the allowed hours are deleted one by one, and the masked hours
              ' stay in place.
              If blnAllHoursInMask Then

                Dim deleteHoursParams = New MyriadLog.DeleteHoursParams() With
                  {
                          .FirstHourUtc = dateStartSequence,
                          .LastHourUtc = dateStopSequence,
                          .Reason = MyriadLog.DeleteHoursParams.DeleteHoursReasonEnum.Delete
                  }
                ' A failed bulk delete marks the run failed, but metrics are still recorded.
                If Not Await mlLog.DeleteHoursAsync(deleteHoursParams, progress:=_ProgressWindow?.Progress, silent:=_CMDLineSilent) Then blnSuccess = False

              Else

                For i = 0 To liHours.Count - 1

                  Dim dtHour = liHours(i)
                  If _ProgressWindow IsNot Nothing Then

                    ' The / operator divides as floating point, e.g. the third of eight hours (i =
                    ' 2) shows 25.
                    _ProgressWindow.Progress.CurrentActionProgress = 100 * (i / liHours.Count)
                    _ProgressWindow.Progress.CurrentActionCaption = "Remove Log: " & dtHour.ToLocalTime().ToString("g")

                  End If
                  ' Each failed single-hour delete marks the run failed, and the loop carries on
                  ' with the remaining hours.
                  If Not Await mlLog.DeleteHourAsync(dtHour,
                                                     reason:=MyriadLog.DeleteHoursParams.DeleteHoursReasonEnum.Delete,
                                                     silent:=_CMDLineSilent) Then blnSuccess = False

                Next

              End If

              ' The hour count is the number of hours the mask allowed, whichever delete path ran.
              lngCountHours = liHours.Count
              If _ProgressWindow IsNot Nothing Then

                _ProgressWindow.Progress.CurrentActionProgress = 100
                _ProgressWindow.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success

              End If

              ' CDbl of a VB Boolean gives -1 for True and 0 for False, so 'result' is -1 on
              ' success.
              Dim removeTracks As New Dictionary(Of String, Double) From {
                {"hoursCount", lngCountHours},
                {"result", CDbl(blnSuccess)}
              }
              ' AppMetrics exists here because Startup turns metrics on for RemoveLog.
              AppMetrics.TrackEvent("RemoveLog", Nothing, removeTracks)
              AppMetrics.TrackMetric("RemoveLogHours", lngCountHours, Nothing)

            End If

          Case ActionModeEnum.SendLog

            If _ProgressWindow IsNot Nothing Then

              _ProgressWindow.Progress.AddAction("Send Log: Reading log items to send")

            End If

            ' Reads the log items between the UTC start and end from the source connection;
            ' Nothing means the read failed, and it is reported with the missing-database code.
            Dim liLogItems = Myriad4Declarations.ReadLogItemsFromv4Database(sqlcnnSourceDatabase,
                                                                            dtStartDate.ToUniversalTime(),
                                                                            dtEndDate.ToUniversalTime(), _CMDLineSilent)
            If liLogItems Is Nothing Then

              If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
              ReportError($"reading the Log items from the AutoTrack database '{strSourceDatabase}'", "", _CMDLineSilent)
              ExitMethod2(DebugMode.Verbose, "Failed to Open the Myriad v4 Database")
              Return ExitCodesEnum.SyncLog_Station_database_not_found

            End If

            'v5.4.17065.1005 Join up 23:00 on one day with 00:00 on the next day
            If liLogItems.Count > 0 Then

              ' A batch is only written when the next HourStart arrives. This extra HourStart
              ' flushes the final hour read, and is not counted as an hour. An empty read adds
              ' nothing and writes nothing.
              liLogItems.Add(New ILog.HourStartItem().GetAsLogItem)

            End If

            'Process the Log items read from the AutoTrack database
            '========================================================

            Dim dtFirstHourUtc = DateTime.MinValue
            Dim dtLastHourUtc = DateTime.MinValue

            ' Collects the items of the hour being built; they are written and cleared each time
            ' the next HourStart item arrives.
            Dim liSaveLog As New LogItems
            ' Set when an hour's start item carries Information(1) = 2. While it is set, later
            ' items in that hour with no chain type are given the NewsFlash chain type.
            Dim blnFirstHourFound As Boolean = False
            For i = 0 To liLogItems.Count - 1

              Dim mLogItem = liLogItems(i)

              If _ProgressWindow IsNot Nothing Then

                ' The +1 in the divisor keeps the bar below 100 until the end of the run marks it
                ' complete.
                _ProgressWindow.Progress.CurrentActionProgress = 100 * (i / (liLogItems.Count + 1))

              End If
              Select Case mLogItem.ItemType

                ' For these item types each named artist is looked up or added, and the returned
                ' ID is written back into the item before it is saved. A failure leaves the
                ' artist's ID unchanged and shows the message unless the run is silent.
                Case MyriadCore6.MyriadItemTypes.Video,
                     MyriadCore6.MyriadItemTypes.IndependentMusic,
                     MyriadCore6.MyriadItemTypes.Advert

                  'Check for arists that aren't in the database and add them
                  For Each aiThisArtist In mLogItem.Artists

                    If aiThisArtist.ArtistName > "" Then

                      Dim iaResult = Await _MyriadDatabase.Media.ReadOrInsertArtistNameAsync(aiThisArtist.ArtistName)
                      If iaResult?.FailOrExceptionMessage() > "" Then

                        If Not _CMDLineSilent Then MessageBox.Show(
                          iaResult.ToString(), GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)

                      Else

                        aiThisArtist.ArtistId = iaResult.Result

                      End If

                    End If

                  Next

                ' Reaching an HourStart closes the previous hour: the collected items, which begin
                ' with that hour's own start item, are written before the new start item is
                ' handled.
                Case MyriadCore6.MyriadItemTypes.HourStart

                  'Only write data if they are different
                  '---------------------------------------
                  If i < liLogItems.Count - 1 Then lngCountHours += 1
                  ' An empty liSaveLog, as at the very first HourStart, has nothing to write.
                  If liSaveLog.Count > 0 Then

                    ' The hour comes from the first collected item's sequence. If that hour's
                    ' local hour-of-week is blank in the mask, the hour is dropped without
                    ' writing.
                    Dim dtHourUtc = liSaveLog(0).SequenceBaseDateTimeUtc
                    Dim iHourInWeek = GetHourInWeek(dtHourUtc.ToLocalTime())
                    If Trim(Mid(strScheduleMask, iHourInWeek + 1, 1)) = "" Then GoTo ClearSaveLog

                    Dim liTempLog As LogItems = Nothing

                    'Check to see if we have gone into backup time
                    '----------------------------------------------------------------

                    If TimeZoneInfo.Local.IsAmbiguousTime(dtHourUtc) Then

                      'Backtrack one hour to make this the first repeated hour
                      '----------------------------------------------------------------
                      dtHourUtc = dtHourUtc.AddHours(-1)

                      'Now remove the 'Due to clocks going back' liLogItem
                      '-----------------------------------------------------------------------------------
                      For j = 0 To liSaveLog.Count - 1

                        ' Items are walked in order until the clocks-going-back note. Everything
                        ' before the note forms the first occurrence of the repeated hour;
                        ' everything from the note on moves to liTempLog for the second
                        ' occurrence.
                        Dim liThisLogItem = liSaveLog(j)

                        If liThisLogItem IsNot Nothing Then

                          Select Case liThisLogItem.ItemType

                            Case GaldeLio.MyriadCore6.MyriadItemTypes.Note

                              'v5.10.18264.1539 Fix massive programming error
                              If liThisLogItem.ItemTitle.Equals("Repeated hour due to the clocks going back", StringComparison.InvariantCultureIgnoreCase) Then

                                ' liTempLog is only set when the note is found. Without the note
                                ' it stays Nothing, and the later occurrence is filled further down
                                ' with an empty placeholder hour instead.
                                liTempLog = New LogItems

                                'v5.10.18111.1627 Flaw in reaordering first/second ambiguous hours
                                'v5.10.18114.1010 Another fix for the moving ambiguous hours
                                Dim msNew As New ILog.HourStartItem(liSaveLog(0)) With {.HourStartDateTimeUtc = dtHourUtc.AddHours(1)}
                                ' The new start item copies the hour's first item but is dated one
                                ' hour after dtHourUtc. Since dtHourUtc was moved back an hour
                                ' above, this is the hour the items arrived in; its SequenceBase
                                ' is recomputed from that time.
                                msNew.SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(msNew.HourStartDateTimeUtc)

                                liTempLog.Add(msNew.GetAsLogItem)
                                ' Skip(j) includes the note itself, so the note follows the new
                                ' start item in the second occurrence; Take(j) keeps only the
                                ' items before it.
                                liTempLog.AddRange(liSaveLog.Skip(j).ToList())

                                Dim liNewLog As New LogItems
                                liNewLog.AddRange(liSaveLog.Take(j))
                                liSaveLog = liNewLog

                                Exit For

                              End If

                            Case GaldeLio.MyriadCore6.MyriadItemTypes.ContinuityBreak,
                                 GaldeLio.MyriadCore6.MyriadItemTypes.Advert,
                                 GaldeLio.MyriadCore6.MyriadItemTypes.Commercial,
                                 GaldeLio.MyriadCore6.MyriadItemTypes.CGeneric,
                                 GaldeLio.MyriadCore6.MyriadItemTypes.Ident,
                                 GaldeLio.MyriadCore6.MyriadItemTypes.HourStart

                              'Mess about with these reference date times
                              '--------------------------------------------------
                              'v5.5.12.17244.1657 removed datetime simplifications -- both in and out datetimes no longer need to be simple
                              Dim tsTemp = liThisLogItem.ReferenceDateTimeUtc.TimeOfDay
                              ' Only the minutes, seconds and milliseconds are kept, placed on the
                              ' backtracked hour, e.g. a reference of 01:37:12.500 with dtHourUtc
                              ' at 00:00 becomes 00:37:12.500. Items after the note are not
                              ' reached, because the loop exits there.
                              liThisLogItem.ReferenceDateTimeUtc =
                                dtHourUtc.AddMinutes(tsTemp.Minutes).AddSeconds(tsTemp.Seconds).AddMilliseconds(tsTemp.Milliseconds)

                          End Select

                        End If

                      Next

                    End If

                    ' By default the hour is written without deleting anything first; the
                    ' existing-hour check below may change either flag.
                    Dim blnWriteHour = True
                    Dim blnDeleteCurrentLog = False

                    ' Looks for an hour already stored at this time; if there is none, the hour is
                    ' simply added.
                    Dim hiExistingHour = mlLog.ReadHourStartItem(dtHourUtc, _CMDLineSilent)

                    If hiExistingHour IsNot Nothing Then

                      'Need to clear this hour out
                      '------------------------------
                      Dim msNext = mlLog.ReadNextItemSequence(hiExistingHour.Reference)

                      If msNext.SequenceBase <> hiExistingHour.SequenceBase Then

                        'There are no items after this - i.e. This is the first item, so just delete this hour
                        blnDeleteCurrentLog = True

                      Else

                        ' An existing hour with content is kept when it is marked edited, so the
                        ' import does not overwrite it; an unedited hour is deleted and replaced.
                        If hiExistingHour.IsEdited Then

                          'There is existing data, so don't write this hour
                          '-------------------------------------------------------
                          blnWriteHour = False

                        Else

                          'Delete the existing hour
                          '--------------------------------------------------------
                          blnDeleteCurrentLog = True

                        End If

                      End If

                    End If

                    ' Skipping an hour still goes through ClearSaveLog, so its items do not carry
                    ' over into the next hour.
                    If Not blnWriteHour Then GoTo ClearSaveLog

                    If _ProgressWindow IsNot Nothing Then _ProgressWindow.Progress.CurrentActionCaption =
                      "Send Log: Adding hour " & dtHourUtc.ToLocalTime().ToString("g")

                    ' The old hour is deleted with reason Replaced just before the new hour is
                    ' added; the delete's result is not checked.
                    If blnDeleteCurrentLog Then

                      'Delete this existing hour
                      Await mlLog.DeleteHourAsync(dtHourUtc, reason:=MyriadLog.DeleteHoursParams.DeleteHoursReasonEnum.Replaced, silent:=_CMDLineSilent)

                    End If

                    'v5.13.18311.1211 Create as an edited hour
                    If mlLog.AddHour(dtHourUtc, liSaveLog, True,
                                     "Imported from ATSE", silent:=_CMDLineSilent) Then

                      If dtFirstHourUtc = DateTime.MinValue Then dtFirstHourUtc = dtHourUtc
                      If dtHourUtc > dtLastHourUtc Then dtLastHourUtc = dtHourUtc

                      'Write in the ambiguous hours
                      '-----------------------------
                      'v5.10.17199.1335 If this is an ambiguous time, then we want to write two log files, one with all of column one
                      ' in, and one with all of column 2 in. These are the two hours that will be written to the database
                      If TimeZoneInfo.Local.IsAmbiguousTime(dtHourUtc) Then

                        ' When the note split the hour, the items from the note on are written as
                        ' their own hour, at the time of their new start item.
                        If liTempLog IsNot Nothing AndAlso
                           liTempLog.Count > 0 Then

                          mlLog.AddHour(liTempLog(0).SequenceBaseDateTimeUtc, liTempLog, True,
                                        "Auto-created by ATSE", silent:=_CMDLineSilent)

                        Else

                          ' Without a split, the second occurrence is left alone if the log
                          ' already holds an hour there. Otherwise a placeholder hour holding one
                          ' grid-created start item is added, so the repeated hour is not missing.
                          Dim dateNextHour = dtHourUtc.AddHours(1)
                          Dim ihNextHourItem = mlLog.ReadHourStartItem(dateNextHour, _CMDLineSilent)


                          If ihNextHourItem Is Nothing Then

                            Dim liCreateHour = New LogItems
                            ihNextHourItem = New ILog.HourStartItem
                            ihNextHourItem.SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(dateNextHour)
                            ihNextHourItem.HourStartDateTimeUtc = dateNextHour
                            ihNextHourItem.CreatedDateTime = DateTime.Now
                            ihNextHourItem.HourFlags = LogItemFlagsEnum.GridCreated
                            ihNextHourItem.ShowName = "Auto-created fallback hour"
                            ihNextHourItem.HourMode = DbCoreShared.QaeModeEnum.Rotation
                            liCreateHour.Add(ihNextHourItem.GetAsLogItem)

                            mlLog.AddHour(dateNextHour, liCreateHour, True,
                                          "Auto-created by ATSE", silent:=_CMDLineSilent)

                          End If

                        End If

                      End If

                    Else

                      'Error occurred writing this data
                      '----------------------------------
                      'v5.1.17138.1328
                      blnSuccess = False

                    End If

' Reached after a write and from both skip paths; clearing here starts the collection of the next
' hour.
ClearSaveLog:
                    liSaveLog.Clear()

                  End If

                  ' The first-hour flag is reset at every HourStart, and only this start item can
                  ' set it again.
                  blnFirstHourFound = False

                  ' Items with SequenceBase 0 are neither adjusted here nor saved below.
                  If mLogItem.SequenceBase > 0 Then

                    If _ProgressWindow IsNot Nothing Then _ProgressWindow.Progress.CurrentActionCaption =
                      "Send Log: Adding hour " & mLogItem.SequenceBaseDateTimeUtc.ToLocalTime().ToString("g")

                    ' Clears the flag bits in &H4040 on the start item and leaves all other flags
                    ' as read.
                    mLogItem.ItemFlags = mLogItem.ItemFlags And Not CType(&H4040, LogItemFlagsEnum)
                    ' An Information(1) value of 2 is rewritten as 1 before saving and turns on
                    ' blnFirstHourFound for the rest of this hour.
                    If CInt(mLogItem.Information(1)) = 2 Then

                      mLogItem.Information(1) = 1
                      blnFirstHourFound = True

                    End If

                  End If

              End Select

              'Save the log item in the New log file
              '------------------------------------------
              If mLogItem.SequenceBase > 0 Then

                ' Only items with no chain type are changed; an existing chain type is kept.
                If mLogItem.ChainType = LogItemChainTypeEnum.None And blnFirstHourFound Then

                  'Make sure the Chain Type is correct
                  '-------------------------------------
                  mLogItem.ChainType = LogItemChainTypeEnum.NewsFlash

                End If
                liSaveLog.Add(mLogItem)

              End If

            Next
            ' One history entry covers the whole requested range, recording Success or Failed from
            ' blnSuccess, which is False if any hour failed to write.
            mlLog.LogActionWithDatesToHistory(SecurityLogging.ScheduledLogEventIdsEnum.ImportedAtsLogged,
                                              dtStartDate,
                                              dtEndDate,
                                              "Imported from ATSE",
                                              If(blnSuccess,
                                                 DirectoryEventStatusEnum.Success,
                                                 DirectoryEventStatusEnum.Failed))

            If _ProgressWindow IsNot Nothing Then

              _ProgressWindow.Progress.CurrentActionProgress = 100
              _ProgressWindow.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success

            End If

            ' The warnings report runs only when /RunWarningsReport appears and the station's
            ' scheduling settings also enable it after a main log import.
            If Environment.CommandLine.IndexOf("/RunWarningsReport", StringComparison.InvariantCultureIgnoreCase) >= 0 Then

              'v5.2.16247.1454 Scheduling Qa actions wrapped in a scheduling Qa Settings Collection
              If mlLog.StationSettings.Scheduling.AutoWarningsReportAfterMainLogImport Then

                If _ProgressWindow IsNot Nothing Then

                  _ProgressWindow.Progress.AddAction("Send Log: Running Warnings report")
                  _ProgressWindow.Progress.CurrentActionProgress = 50

                End If
                MyriadDatabaseCore6.UI.Reports.ScheduledLog.RunScheduleWarningsReport(_ProgressWindow, mlLog,
                  dtStartDate.ToUniversalTime(), dtEndDate.ToUniversalTime())

                If _ProgressWindow IsNot Nothing Then

                  _ProgressWindow.Progress.CurrentActionProgress = 100
                  _ProgressWindow.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success

                End If

              End If

            End If

            ' Old hours are purged after a send when the station keeps log entries for a limited
            ' number of days; a value of 0 or less turns the purge off.
            If mlLog.StationSettings.Scheduling.RemoveLogEntriesAfterDays > 0 Then

              Dim mslFirstItem = mlLog.ReadFirstSequence()
              If mslFirstItem.SequenceBase > 0 Then

                ' The purge ends at the earlier of two times: now minus the retention days, or
                ' three hours before the imported start. E.g. with 1 day of retention and a start
                ' 30 hours ago, the purge ends 33 hours ago, so hours near the imported range are
                ' kept.
                Dim dtDontDeleteAfter = dtStartDate.ToUniversalTime().Subtract(TimeSpan.FromHours(3))
                Dim dtDeleteBefore = DateTime.UtcNow - TimeSpan.FromDays(mlLog.StationSettings.Scheduling.RemoveLogEntriesAfterDays)

                If dtDeleteBefore >= dtDontDeleteAfter Then dtDeleteBefore = dtDontDeleteAfter

                Dim deleteHoursParams = New MyriadLog.DeleteHoursParams() With
                  {
                          .FirstHourUtc = mslFirstItem.SequenceBaseDateTimeUtc(),
                          .LastHourUtc = dtDeleteBefore,
                          .Reason = MyriadLog.DeleteHoursParams.DeleteHoursReasonEnum.Remove
                  }

                If _ProgressWindow IsNot Nothing Then _ProgressWindow.Progress.AddAction("Removing old Log entries")

                ' The purge result is not checked, and the progress step is marked successful
                ' either way.
                Await mlLog.DeleteHoursAsync(deleteHoursParams, progress:=_ProgressWindow?.Progress, silent:=_CMDLineSilent)
                If _ProgressWindow IsNot Nothing Then _ProgressWindow.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success

              End If

            End If

            ' Same metric shape as RemoveLog: the hour count, and -1 or 0 for success.
            Dim tracks As New Dictionary(Of String, Double) From {
              {"hoursCount", lngCountHours},
              {"result", CDbl(blnSuccess)}
            }
            AppMetrics.TrackEvent("SendLog", Nothing, tracks)
            AppMetrics.TrackMetric("SendLogHours", lngCountHours, Nothing)

        End Select
      End With
    End Using

    If blnSuccess Then

      ExitMethod2(DebugMode.Verbose, "Success")
      Return ExitCodesEnum.Success

    Else

      ExitMethod2(DebugMode.Verbose, "Failed")
      Return ExitCodesEnum.SyncLog_Failed

    End If

  End Function

  ''' <summary>
  ''' Merges advert logs into the station's playout log for the requested hours, then, if asked,
  ''' into each enabled child station. It shares the station and date checks of SyncLogAsync and
  ''' clamps the range to the log's first and last sequence. Child merges run only after the parent
  ''' succeeds, and only the parent's merge result decides the exit code.
  ''' </summary>
  Private Async Function MergeAdvertsIntoLogAsync() As Task(Of ExitCodesEnum)

    'Merge Advert Logfiles into the Log
    '-----------------------------------

    EnterMethod2()
    Dim blnSuccess = True
    If _ProgressWindow IsNot Nothing Then _ProgressWindow.Progress.AddAction($"Checking for Station ID {_StationId}")
    ' -1 means /stationId was absent; this method reuses the SyncLog station codes.
    If _StationId < 0 Then

      If _ProgressWindow IsNot Nothing Then

        _ProgressWindow.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failed
        _ProgressWindow.Topmost = False

      End If
      MessageBox.Show("The Station ID was not specified, " &
                      "please contact GaldeLio for more information",
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod2(DebugMode.Verbose, "No stationId")
      Return ExitCodesEnum.SyncLog_No_stationId

    End If

    'Check to Station Id is valid
    '------------------------------
    If Not _MyriadDatabase.Stations.ContainsKey(_StationId) Then

      If _ProgressWindow IsNot Nothing Then

        _ProgressWindow.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failed
        _ProgressWindow.Topmost = False

      End If
      MessageBox.Show(String.Format("The Station ID specified ({0}) is not valid, " &
                                    "please contact GaldeLio for more information", _StationId),
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod2(DebugMode.Verbose, "Invalid stationId")
      Return ExitCodesEnum.SyncLog_Invalid_stationId

    End If
    With _MyriadDatabase.Stations(_StationId)

      If _ProgressWindow IsNot Nothing Then

        _ProgressWindow.Progress.CurrentActionCaption = String.Format("Connected to Station '{0}'", .ToString())
        _ProgressWindow.Progress.CurrentActionProgress = 100
        _ProgressWindow.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success

      End If

    End With

    'Read dates from command lines
    '---------------------------------------------------------------------
    Dim startDateString = GetStringSection2(Environment.CommandLine, "/start", "=", False, " ", True)

    ' Missing dates return MergeAdvertsIntoLog codes without a message box.
    If String.IsNullOrWhiteSpace(startDateString) Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      ExitMethod2(DebugMode.Verbose, "No startDate")
      Return ExitCodesEnum.MergeAdvertsIntoLog_No_startDate

    End If

    Dim endDateString = GetStringSection2(Environment.CommandLine, "/end", "=", False, " ", True)
    If String.IsNullOrWhiteSpace(endDateString) Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      ExitMethod2(DebugMode.Verbose, "No endDate")
      Return ExitCodesEnum.MergeAdvertsIntoLog_No_endDate

    End If
    Debug.Append(String.Format("StartDateString={0}, EndDateString={1}", startDateString, endDateString))

    'v5.10.17105.1056 Add setting filter
    Dim dtStartDate = ParseDate(startDateString)
    If dtStartDate.Kind = DateTimeKind.Unspecified Then dtStartDate = DateTime.SpecifyKind(dtStartDate, DateTimeKind.Local)

    'v5.10.18072.1042 Make sure the dates received are consistent
    Dim dtEndDate = ParseDate(endDateString)
    If dtEndDate.Kind = DateTimeKind.Unspecified Then dtEndDate = DateTime.SpecifyKind(dtEndDate, DateTimeKind.Local)
    ' Same whole-hour widening as in SyncLogAsync, e.g. 10:25 to 14:10 becomes 10:00:00 to
    ' 14:59:59.
    dtStartDate = dtStartDate.Date.AddHours(dtStartDate.Hour)
    dtEndDate = dtEndDate.Date.AddHours(dtEndDate.Hour + 1).AddSeconds(-1)
    If dtStartDate > dtEndDate Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      ExitMethod2(DebugMode.Verbose, "Start date after end date")
      Return ExitCodesEnum.MergeAdvertsIntoLog_start_after_end_date

    End If
    Dim includeChildStations = False
    Try

      ' A value CBool cannot convert throws, and the empty Catch leaves the flag False; a value
      ' such as 'True' turns child stations on.
      includeChildStations = CBool(GetStringSection2(Environment.CommandLine, "/includeChildren", "=", False, " ", True))

    Catch ex As Exception

    End Try
    With _MyriadDatabase

      Dim mlLog = .GetSharedPlayoutLog(_StationId, _CMDLineSilent)
      Dim mslStartSequence = mlLog.ReadFirstSequence()
      Dim mslStopSequence = mlLog.ReadLastSequence()

      ' A log with no first sequence is treated as empty: nothing is merged and blnSuccess stays
      ' True, so the run reports Success.
      If mslStartSequence.SequenceBase > 0 Then

        'v6.0.19265.1646 Undo v6.0.19255.1240 which changed logseq storage from seconds to hours
        'This rendered people's logseqs unviewable on the actual day they were deployed!
        Dim dateStartSequence = dtStartDate.ToUniversalTime()
        If dateStartSequence < LogItemSequence.GetUtcDateTimeFromSequenceBase(mslStartSequence.SequenceBase) _
          Then dateStartSequence = LogItemSequence.GetUtcDateTimeFromSequenceBase(mslStartSequence.SequenceBase)

        Dim dateStopSequence = dtEndDate.ToUniversalTime

        If dateStopSequence > LogItemSequence.GetUtcDateTimeFromSequenceBase(mslStopSequence.SequenceBase) _
          Then dateStopSequence = LogItemSequence.GetUtcDateTimeFromSequenceBase(mslStopSequence.SequenceBase)

        ' Summary reporting is used unless the run is silent, and the progress tracker is passed
        ' when a window exists.
        Dim mergeLogResult = Await mlLog.MergeAdvertLogAsync(
            New MyriadLog.MergeAdvertLogsParams(dateStartSequence, dateStopSequence, False),
            If(_CMDLineSilent, MyriadLog.ImportLogReportingEnum.None, MyriadLog.ImportLogReportingEnum.Summary),
            _ProgressWindow?.Progress)

        ' A failed parent merge skips the report and all child stations and jumps to
        ' AllStationsComplete, where the failure is recorded.
        If Not mergeLogResult.Success Then GoTo AllStationsComplete

        If Environment.CommandLine.IndexOf("/RunWarningsReport",
                                           StringComparison.InvariantCultureIgnoreCase) >= 0 Then

          ' The report also needs the station setting for running it after an advert log import.
          If mlLog.StationSettings.Scheduling.AutoWarningsReportAfterAdvertLogImport Then

            If _ProgressWindow IsNot Nothing Then

              _ProgressWindow.Progress.AddAction("Send Log: Running Warnings report")
              _ProgressWindow.Progress.CurrentActionProgress = 50

            End If
            MyriadDatabaseCore6.UI.Reports.ScheduledLog.RunScheduleWarningsReport(_ProgressWindow,
              mlLog, dtStartDate.ToUniversalTime(), dtEndDate.ToUniversalTime())

            If _ProgressWindow IsNot Nothing Then

              _ProgressWindow.Progress.CurrentActionProgress = 100
              _ProgressWindow.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success

            End If

          End If

        End If

        ' Without /includeChildren, the run ends after the parent station.
        If Not includeChildStations Then GoTo AllStationsComplete

        'Do it for all children
        '------------------------
        'v5.2.16214.1853 Allow for child stations
        Dim liChildren = (From s In _MyriadDatabase.Stations.Values Where s.ParentStationId = mlLog.StationId AndAlso s.IsEnabled).ToList()

        ' Children are the enabled stations whose ParentStationId matches this log's station; each
        ' one gets the same clamped UTC range with reporting off.
        For Each siThisStation In liChildren

          If _ProgressWindow IsNot Nothing Then

            _ProgressWindow.Progress.CurrentActionCaption = String.Format("Connected to Station: {0}", siThisStation.ToString())
            _ProgressWindow.Progress.CurrentActionProgress = 100
            _ProgressWindow.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success

          End If
          'v5.10.17236.1002 Cut out all cached logs
          Dim mlChildLog = .GetSharedPlayoutLog(siThisStation.StationId, _CMDLineSilent)
          ' A child without a shared log is skipped.
          If mlChildLog Is Nothing Then Continue For

          ' The child's merge result is not checked.
          Await mlChildLog.MergeAdvertLogAsync(
            New MyriadLog.MergeAdvertLogsParams(dateStartSequence, dateStopSequence, False),
            MyriadLog.ImportLogReportingEnum.None, _ProgressWindow?.Progress)

          If Environment.CommandLine.IndexOf("/RunWarningsReport",
                                             StringComparison.InvariantCultureIgnoreCase) >= 0 Then

            If mlChildLog.StationSettings.Scheduling.AutoWarningsReportAfterAdvertLogImport Then

              MyriadDatabaseCore6.UI.Reports.ScheduledLog.RunScheduleWarningsReport(_ProgressWindow,
                mlChildLog, dtStartDate.ToUniversalTime(), dtEndDate.ToUniversalTime())

            End If

          End If

        Next

AllStationsComplete:
        ' Only the parent's merge result is used here.
        blnSuccess = mergeLogResult.Success

      End If

    End With

    If blnSuccess Then

      ExitMethod2(DebugMode.Verbose, "Success")
      Return ExitCodesEnum.Success

    Else

      ExitMethod2(DebugMode.Verbose, "Failed")
      Return ExitCodesEnum.MergeAdvertsIntoLog_Failed

    End If

  End Function

  ''' <summary>
  ''' Removes adverts from the station's log over the requested hours and, when /includeChildren is
  ''' set and the parent succeeded, from each enabled child station. The checks and the range
  ''' clamping follow MergeAdvertsIntoLogAsync. It reuses SyncLog codes for the station and
  ''' start-after-end failures, and child results do not affect the exit code.
  ''' </summary>
  Private Async Function RemoveAdvertsFromLogAsync() As Task(Of ExitCodesEnum)

    'Remove Adverts from the Log
    '-----------------------------

    EnterMethod2()
    Dim blnSuccess = True
    If _ProgressWindow IsNot Nothing Then _ProgressWindow.Progress.AddAction($"Checking for Station ID {_StationId}")
    If _StationId < 0 Then

      If _ProgressWindow IsNot Nothing Then

        _ProgressWindow.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failed
        _ProgressWindow.Topmost = False

      End If
      MessageBox.Show("The Station ID was not specified, " &
                      "please contact GaldeLio for more information",
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod2(DebugMode.Verbose, "No stationId")
      Return ExitCodesEnum.SyncLog_No_stationId

    End If

    'Check to Station Id is valid
    '------------------------------
    If Not _MyriadDatabase.Stations.ContainsKey(_StationId) Then

      If _ProgressWindow IsNot Nothing Then

        _ProgressWindow.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failed
        _ProgressWindow.Topmost = False

      End If
      MessageBox.Show(String.Format("The Station ID specified ({0}) is not valid, " &
                                    "please contact GaldeLio for more information", _StationId),
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod2(DebugMode.Verbose, "Invalid stationId")
      Return ExitCodesEnum.SyncLog_Invalid_stationId

    End If
    With _MyriadDatabase.Stations(_StationId)

      If _ProgressWindow IsNot Nothing Then

        _ProgressWindow.Progress.CurrentActionCaption = String.Format("Connected to Station '{0}'", .ToString())
        _ProgressWindow.Progress.CurrentActionProgress = 100
        _ProgressWindow.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success

      End If

    End With

    'Read dates from command lines
    '---------------------------------------------------------------------
    Dim startDateString = GetStringSection2(Environment.CommandLine, "/start", "=", False, " ", True)

    If String.IsNullOrWhiteSpace(startDateString) Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      ExitMethod2(DebugMode.Verbose, "No startDate")
      Return ExitCodesEnum.RemoveAdvertsFromLog_No_startDate

    End If

    Dim endDateString = GetStringSection2(Environment.CommandLine, "/end", "=", False, " ", True)
    If String.IsNullOrWhiteSpace(endDateString) Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      ExitMethod2(DebugMode.Verbose, "No endDate")
      Return ExitCodesEnum.RemoveAdvertsFromLog_No_endDate

    End If
    Debug.Append(String.Format("StartDateString={0}, EndDateString={1}", startDateString, endDateString))

    'v5.10.17105.1056 Add setting filter
    Dim dtStartDate = ParseDate(startDateString)
    If dtStartDate.Kind = DateTimeKind.Unspecified Then dtStartDate = DateTime.SpecifyKind(dtStartDate, DateTimeKind.Local)

    'v5.10.18072.1042 Make sure the dates received are consistent
    Dim dtEndDate = ParseDate(endDateString)
    If dtEndDate.Kind = DateTimeKind.Unspecified Then dtEndDate = DateTime.SpecifyKind(dtEndDate, DateTimeKind.Local)
    ' Same whole-hour widening as the other log actions.
    dtStartDate = dtStartDate.Date.AddHours(dtStartDate.Hour)
    dtEndDate = dtEndDate.Date.AddHours(dtEndDate.Hour + 1).AddSeconds(-1)
    If dtStartDate > dtEndDate Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      ExitMethod2(DebugMode.Verbose, "Start date after end date")
      Return ExitCodesEnum.SyncLog_start_after_end_date

    End If
    Dim includeChildStations = False
    Try

      ' Conversion failures are swallowed, leaving child stations off.
      includeChildStations = CBool(GetStringSection2(Environment.CommandLine, "/includeChildren", "=", False, " ", True))

    Catch ex As Exception

    End Try
    With _MyriadDatabase

      Dim mlLog = .GetSharedPlayoutLog(_StationId, _CMDLineSilent)
      Dim mslStartSequence = mlLog.ReadFirstSequence()
      Dim mslStopSequence = mlLog.ReadLastSequence()

      ' An empty log leaves blnSuccess True and removes nothing.
      If mslStartSequence.SequenceBase > 0 Then

        'v6.0.19265.1646 Undo v6.0.19255.1240 which changed logseq storage from seconds to hours
        'This rendered people's logseqs unviewable on the actual day they were deployed!
        Dim dateStartSequence = dtStartDate.ToUniversalTime()
        If dateStartSequence < LogItemSequence.GetUtcDateTimeFromSequenceBase(mslStartSequence.SequenceBase) _
          Then dateStartSequence = LogItemSequence.GetUtcDateTimeFromSequenceBase(mslStartSequence.SequenceBase)

        Dim dateStopSequence = dtEndDate.ToUniversalTime

        If dateStopSequence > LogItemSequence.GetUtcDateTimeFromSequenceBase(mslStopSequence.SequenceBase) _
          Then dateStopSequence = LogItemSequence.GetUtcDateTimeFromSequenceBase(mslStopSequence.SequenceBase)

        If _ProgressWindow IsNot Nothing Then _ProgressWindow.Progress.AddAction("Removing adverts:")

        ' Passes the first action in the progress list as the progress target, or Nothing when
        ' there is no window.
        Dim removeAdvertsResult = Await mlLog.RemoveAdvertsAsync(
          New MyriadLog.RemoveAdvertsParams(dateStartSequence, dateStopSequence),
          _ProgressWindow?.Progress.Actions.FirstOrDefault(), _CMDLineSilent)

        ' Only the parent's result becomes the run result.
        blnSuccess = removeAdvertsResult.Success

        ' And evaluates both Booleans; children are processed only when the parent succeeded and
        ' /includeChildren is true.
        If blnSuccess And includeChildStations Then

          'Do it for all children
          '------------------------

          Dim liChildren = (From s In _MyriadDatabase.Stations.Values Where s.ParentStationId = mlLog.StationId AndAlso s.IsEnabled).ToList()
          For Each siThisStation In liChildren

            If _ProgressWindow IsNot Nothing Then

              _ProgressWindow.Progress.CurrentActionCaption = String.Format("Connected to Station: {0}", siThisStation.ToString())
              _ProgressWindow.Progress.CurrentActionProgress = 100
              _ProgressWindow.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
              _ProgressWindow.Progress.AddAction("Removing adverts:")

            End If
            'v5.10.17236.1002 Cut out all cached logs
            Dim mlChildLog = .GetSharedPlayoutLog(siThisStation.StationId, _CMDLineSilent)
            ' A child without a shared log is skipped, and a child's removal result is not
            ' checked.
            If mlChildLog Is Nothing Then Continue For

            Await mlChildLog.RemoveAdvertsAsync(
              New MyriadLog.RemoveAdvertsParams(dateStartSequence, dateStopSequence),
              _ProgressWindow?.Progress.Actions.FirstOrDefault(), _CMDLineSilent)

          Next

        End If

      End If

    End With

    If blnSuccess Then

      ExitMethod2(DebugMode.Verbose, "Success")
      Return ExitCodesEnum.Success

    Else

      ExitMethod2(DebugMode.Verbose, "Failed")
      Return ExitCodesEnum.RemoveAdvertsFromLog_Failed

    End If

  End Function
  ''' <summary>
  ''' Exports a media item as a transport file, optionally with extra files listed in /extraFiles
  ''' and separated by '|'. It checks /filename and /mediaId the way the media export does, then
  ''' returns Success or ExportMediaFile_Failed from ExportTransportFileAsync.
  ''' </summary>
  Private Async Function ExportTransportFileAsync() As Task(Of ExitCodesEnum)

    'Exports a Transport file from the Myriad Media library
    '======================================================

    EnterMethod()
    Dim strFileName = GetStringSection2(Environment.CommandLine, "/filename", "=", False, " ", True)
    If strFileName = "" Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      MessageBox.Show("No transport file was specified to Export to, " &
                      "please contact GaldeLio for more information", GetApplicationTitle(),
                      MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod("No transport file specified")
      Return ExitCodesEnum.ExportMediaFile_No_Media_File

    End If

    'v4.5.2.17062.956 Specify extra files to be exported alongside the primary Media file
    Dim strExtrafiles = GetStringSection2(Environment.CommandLine, "/extraFiles", "=", False, " ", True)
    ' Parsed with Val, so a missing or non-numeric /mediaId gives 0 and is rejected below.
    Dim mediaId = CInt(Val(GetStringSection2(Environment.CommandLine, "/mediaId", "=", False, " ", True)))

    If mediaId = 0 Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      MessageBox.Show("No Media ID was specified to Export into, " &
                      "please contact GaldeLio for more information",
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod("No media item specified")
      Return ExitCodesEnum.CreateMediaPreviewFile_No_Media_ID

    End If

    If Not _MyriadDatabase.Media.IsMediaIdValid(mediaId) Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      MessageBox.Show(String.Format("The Media ID ({0}) was not valid, " &
                                    "please contact GaldeLio for more information", mediaId.ToString()),
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod("invalid media id specified " & mediaId.ToString())
      Return ExitCodesEnum.ExportMediaFile_Invalid_Media_ID

    End If

    With _MyriadDatabase

      Dim exportFileParams As New MyriadMedia.ExportTransportFileParams()

      With exportFileParams

        If _ProgressWindow IsNot Nothing Then .Progress = _ProgressWindow.Progress
        ' E.g. 'a.wav|b.txt' becomes two entries; an empty /extraFiles leaves ExtraFiles unset.
        If strExtrafiles > "" Then .ExtraFiles = strExtrafiles.Split("|"c)

      End With

      Dim result = Await .Media.ExportTransportFileAsync(mediaId, strFileName,
                                                         exportFileParams, silent:=_CMDLineSilent)

      If result Then

        ExitMethod("Success")
        Return ExitCodesEnum.Success

      Else

        ExitMethod("Failed")
        Return ExitCodesEnum.ExportMediaFile_Failed

      End If

    End With

  End Function

  ''' <summary>
  ''' Deletes one media item after checking that /mediaId is non-zero and valid; the result of
  ''' DeleteItemAsync selects Success or DeleteMedia_Failed.
  ''' </summary>
  Private Async Function DeleteMediaAsync() As Task(Of ExitCodesEnum)

    'Deletes an existing Media item
    EnterMethod()
    Dim mediaId = CInt(Val(GetStringSection2(Environment.CommandLine, "/mediaId", "=", False, " ", True)))

    If mediaId = 0 Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      MessageBox.Show("No Media ID was specified to delete, " &
                      "please contact GaldeLio for more information",
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod("No media item specified")
      Return ExitCodesEnum.DeleteMedia_No_Media_ID

    End If

    If Not _MyriadDatabase.Media.IsMediaIdValid(mediaId) Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      MessageBox.Show(String.Format("The Media ID ({0}) was not valid, " &
                                    "please contact GaldeLio for more information", mediaId.ToString()),
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod("invalid media id specified " & mediaId.ToString())
      Return ExitCodesEnum.DeleteMedia_Invalid_Media_ID

    End If
    With _MyriadDatabase

      ' The progress tracker is passed when a window exists, so the library can report deletion
      ' progress into it.
      Dim result = Await .Media.DeleteItemAsync(mediaId, _ProgressWindow?.Progress, silent:=_CMDLineSilent)

      If result Then

        ExitMethod("Success")
        Return ExitCodesEnum.Success

      Else

        ExitMethod("Failed")
        Return ExitCodesEnum.DeleteMedia_Failed

      End If

    End With

  End Function

  ''' <summary>
  ''' Moves an item from /sourceMediaId to /destMediaId. Both IDs must be non-zero and accepted by
  ''' IsMediaIdValid, with the source checked first. Input failures reuse the DeleteMedia exit
  ''' codes, and only a failed move returns MoveMedia_Failed.
  ''' </summary>
  Private Async Function MoveMediaAsync() As Task(Of ExitCodesEnum)

    'Moves an existing Media item into a new Media id
    EnterMethod()
    Dim nSourceMediaId = CInt(Val(GetStringSection2(Environment.CommandLine, "/sourceMediaId", "=", False, " ", True)))

    If nSourceMediaId = 0 Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      MessageBox.Show("No Media ID was specified to move, " &
                      "please contact GaldeLio for more information",
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod("No source media item specified")
      Return ExitCodesEnum.DeleteMedia_No_Media_ID

    End If

    If Not _MyriadDatabase.Media.IsMediaIdValid(nSourceMediaId) Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      MessageBox.Show(String.Format("The Source Media ID ({0}) was not valid, " &
                                    "please contact GaldeLio for more information", nSourceMediaId.ToString()),
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod("invalid source media id specified " & nSourceMediaId.ToString())
      Return ExitCodesEnum.DeleteMedia_Invalid_Media_ID

    End If

    ' The destination is read only after the source passes, so a bad source is reported even when
    ' the destination is also missing.
    Dim nDestMediaId = CInt(Val(GetStringSection2(Environment.CommandLine, "/destMediaId", "=", False, " ", True)))

    If nDestMediaId = 0 Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      MessageBox.Show("No Media ID was specified to move to, " &
                      "please contact GaldeLio for more information",
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod("No dest media item specified")
      Return ExitCodesEnum.DeleteMedia_No_Media_ID

    End If

    If Not _MyriadDatabase.Media.IsMediaIdValid(nDestMediaId) Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      MessageBox.Show(String.Format("The Destination Media ID ({0}) was not valid, " &
                                    "please contact GaldeLio for more information", nDestMediaId.ToString()),
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod("invalid dest media id specified " & nDestMediaId.ToString())
      Return ExitCodesEnum.DeleteMedia_Invalid_Media_ID

    End If
    With _MyriadDatabase

      ' The caption joins the action description with both IDs, e.g. 'Move Media item 12 to 34'.
      If _ProgressWindow?.Progress IsNot Nothing Then _ProgressWindow.Progress.MultiLineCaption = $"{EnumFunctions.EnumDescription(ActionMode)} {nSourceMediaId} to {nDestMediaId}"
      Dim result = Await .Media.MoveItemAsync(nSourceMediaId, nDestMediaId,
                                              _ProgressWindow?.Progress, silent:=_CMDLineSilent)

      If result Then

        ExitMethod("Success")
        Return ExitCodesEnum.Success

      Else

        ExitMethod("Failed")
        Return ExitCodesEnum.MoveMedia_Failed

      End If

    End With

  End Function

  ''' <summary>
  ''' Copies an item from /sourceMediaId to /destMediaId, with the same checks and order as
  ''' MoveMediaAsync; only a failed copy returns CopyMedia_Failed.
  ''' </summary>
  Private Async Function CopyMediaAsync() As Task(Of ExitCodesEnum)

    'Copies an existing Media item into a new Media id
    EnterMethod()
    Dim nSourceMediaId = CInt(Val(GetStringSection2(Environment.CommandLine, "/sourceMediaId", "=", False, " ", True)))

    If nSourceMediaId = 0 Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      MessageBox.Show("No Media ID was specified to Copy, " &
                      "please contact GaldeLio for more information",
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod("No source media item specified")
      Return ExitCodesEnum.DeleteMedia_No_Media_ID

    End If

    If Not _MyriadDatabase.Media.IsMediaIdValid(nSourceMediaId) Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      MessageBox.Show(String.Format("The Source Media ID ({0}) was not valid, " &
                                    "please contact GaldeLio for more information", nSourceMediaId.ToString()),
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod("invalid source media id specified " & nSourceMediaId.ToString())
      Return ExitCodesEnum.DeleteMedia_Invalid_Media_ID

    End If

    Dim nDestMediaId = CInt(Val(GetStringSection2(Environment.CommandLine, "/destMediaId", "=", False, " ", True)))

    If nDestMediaId = 0 Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      MessageBox.Show("No Media ID was specified to Copy to, " &
                      "please contact GaldeLio for more information",
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod("No dest media item specified")
      Return ExitCodesEnum.DeleteMedia_No_Media_ID

    End If

    If Not _MyriadDatabase.Media.IsMediaIdValid(nDestMediaId) Then

      If _ProgressWindow IsNot Nothing Then _ProgressWindow.Topmost = False
      MessageBox.Show(String.Format("The Destination Media ID ({0}) was not valid, " &
                                    "please contact GaldeLio for more information", nDestMediaId.ToString()),
                      GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
      ExitMethod("invalid dest media id specified " & nDestMediaId.ToString())
      Return ExitCodesEnum.DeleteMedia_Invalid_Media_ID

    End If
    With _MyriadDatabase

      ' E.g. copying 12 to 34 shows 'Copy Media item 12 to 34'.
      If _ProgressWindow?.Progress IsNot Nothing Then _ProgressWindow.Progress.MultiLineCaption = $"{EnumFunctions.EnumDescription(ActionMode)} {nSourceMediaId} to {nDestMediaId}"
      Dim result = Await .Media.CopyItemAsync(nSourceMediaId, nDestMediaId,
                                              _ProgressWindow?.Progress, silent:=_CMDLineSilent)

      If result Then

        ExitMethod("Success")
        Return ExitCodesEnum.Success

      Else

        ExitMethod("Failed")
        Return ExitCodesEnum.CopyMedia_Failed

      End If

    End With

  End Function
End Class
