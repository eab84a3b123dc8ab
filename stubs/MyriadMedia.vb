' Stand-in for the media part of GaldeLio.MyriadDatabaseCore6, which can't be had here: media
' records in the station database document, each item's audio beside it as <id><extension>.
Imports System.IO.Compression
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>
    ''' Media records are kept in the document's MediaItems dictionary, and each item's audio is a
    ''' file in the database's media folder named by its id and extension. File import, transport
    ''' import, copy and move all write through StoreItem. It deletes every file whose name starts
    ''' with the id and a dot, writes the new audio, clears the Deleted flag and stores the record.
    ''' Import wraps a store action with history logging, error reporting and a progress entry.
    ''' Deleting keeps the record but marks it Deleted and blanks its file name, while a move
    ''' removes the source record. Transport files are zips holding the JSON record, the audio and
    ''' any extra files.
    ''' </summary>
    Public Class DataLocations
        Public Enum LocationTypeEnum
            Full
        End Enum
    End Class

    Public Class ItemStatusResult
        Public Property ItemStatus As MediaStatusFlags
    End Class

    Public Class ImportMediaSettings
        Public Property ForceItemTitle As String
        Public Property ForceFirstArtistName As String
        Public Property ForceItemDescription As String
        Public Property ForceDisplayAs As String
        Public Property ForceDisplayBy As String
        Public Property ForceItemType As MediaItemTypes?
        Public ReadOnly Property ForceAttributes As New List(Of ItemAttribute)
        Public Sub AddForceAttribute(attribute As ItemAttribute)
            ForceAttributes.Add(attribute)
        End Sub
    End Class

    Public Class MyriadMedia

        Public Class ExportFileParams
            Public Property Progress As ProgressClass
        End Class

        Public Class ExportTransportFileParams
            Public Property Progress As ProgressClass
            Public Property ExtraFiles As String()
        End Class

        Public Class ImportMediaFileParams
            Public Property Progress As ProgressClass
            Public ReadOnly Property Settings As New ImportMediaSettings
        End Class

        Public Class ImportTransportFileParams
            Public Property Progress As ProgressClass
        End Class

        Private Const TRANSPORT_RECORD As String = "item.json"
        Private Const TRANSPORT_AUDIO As String = "audio"
        Private Const TRANSPORT_EXTRA As String = "extra/"

        Private ReadOnly _Database As MyriadDatabase

        Friend Sub New(database As MyriadDatabase)
            _Database = database
        End Sub

        Private ReadOnly Property Items As Dictionary(Of Integer, MediaItem)
            Get
                Return _Database.Document.MediaItems
            End Get
        End Property

        ''' <summary>The id lies in the database's media id range.</summary>
        Public Function IsMediaIdValid(mediaId As Integer) As Boolean
            With _Database.DatabaseSettings
                Return mediaId >= .MediaIdFirst AndAlso mediaId <= .MediaIdLast
            End With
        End Function

        Public Function ReadItem(mediaId As Integer, silent As Boolean) As MediaItem
            Dim item As MediaItem = Nothing
            Items.TryGetValue(mediaId, item)
            Return item
        End Function

        Public Function ReadItemStatusAsync(mediaId As Integer, silent As Boolean) As Task(Of ItemStatusResult)
            Dim item = ReadItem(mediaId, silent)
            Return Task.FromResult(If(item Is Nothing, Nothing, New ItemStatusResult With {.ItemStatus = item.ItemStatus}))
        End Function

        Public Function ReadItemLocation(mediaId As Integer, locationType As DataLocations.LocationTypeEnum, silent As Boolean) As String
            Dim item = ReadItem(mediaId, silent)
            If item Is Nothing OrElse String.IsNullOrEmpty(item.FileName) Then Return ""
            Return IO.Path.Combine(_Database.MediaFolder, item.FileName)
        End Function

        Public Function GetPreviewFullFilename(mediaId As Integer, part As MediaFilePartFlags, format As MediaTransferFormatEnum) As String
            Return IO.Path.Combine(_Database.MediaFolder, $"{mediaId}.{part}.{format}.wav")
        End Function

        ''' <summary>The preview exists and is newer than the item's audio.</summary>
        Public Function CheckPreviewFileExistsAndIsUpToDate(mediaId As Integer, part As MediaFilePartFlags, format As MediaTransferFormatEnum) As Boolean
            Dim preview = GetPreviewFullFilename(mediaId, part, format)
            Dim audio = ReadItemLocation(mediaId, DataLocations.LocationTypeEnum.Full, True)
            Return File.Exists(preview) AndAlso audio > "" AndAlso File.Exists(audio) AndAlso
                File.GetLastWriteTimeUtc(preview) >= File.GetLastWriteTimeUtc(audio)
        End Function

        Private Sub DeleteFiles(mediaId As Integer)
            If Not Directory.Exists(_Database.MediaFolder) Then Return
            For Each file In Directory.GetFiles(_Database.MediaFolder, mediaId & ".*")
                IO.File.Delete(file)
            Next
        End Sub

        ''' <summary>Writes the record with the audio's file under its id, replacing what the id held.</summary>
        Private Sub StoreItem(item As MediaItem, writeAudio As Action(Of String), extension As String)
            Directory.CreateDirectory(_Database.MediaFolder)
            DeleteFiles(item.MediaId)
            item.FileName = item.MediaId & extension
            writeAudio(IO.Path.Combine(_Database.MediaFolder, item.FileName))
            item.ItemStatus = item.ItemStatus And Not MediaStatusFlags.Deleted
            Items(item.MediaId) = item
        End Sub

        Private Shared Sub Report(progress As ProgressClass, caption As String, success As Boolean)
            If progress Is Nothing Then Return
            progress.AddAction(caption)
            progress.CurrentActionProgress = 100
            progress.CurrentActionSuccess = If(success, ProgressItem.SuccessEnum.Success, ProgressItem.SuccessEnum.Failed)
        End Sub

        ''' <summary>Runs store, which writes the item under the id, and reports how it went.</summary>
        Private Function Import(mediaId As Integer, description As String, progress As ProgressClass, silent As Boolean,
                                store As Action, caption As String) As Task(Of SuccessResult)
            Dim result As New SuccessResult
            Try
                store()
                _Database.LogAction($"Media {mediaId} imported from {description}")
                result.Success = True
            Catch ex As Exception
                ReportError($"importing {description} into media item {mediaId}", ex, silent)
                result.Message = ex.Message
            End Try
            Report(progress, $"{caption} {mediaId}", result.Success)
            Return Task.FromResult(result)
        End Function

        Public Function ImportMediaFileAsync(mediaId As Integer, fileName As String, params As ImportMediaFileParams, silent As Boolean) As Task(Of SuccessResult)
            Return Import(mediaId, $"'{fileName}'", params.Progress, silent,
                Sub()
                    Dim settings = params.Settings
                    Dim item As New MediaItem With {
                        .MediaId = mediaId,
                        .ItemTitle = If(settings.ForceItemTitle, IO.Path.GetFileNameWithoutExtension(fileName)),
                        .FirstArtistName = settings.ForceFirstArtistName,
                        .ItemDescription = settings.ForceItemDescription,
                        .DisplayAs = settings.ForceDisplayAs,
                        .DisplayBy = settings.ForceDisplayBy,
                        .ItemType = If(settings.ForceItemType, MediaItemTypes.Audio)}
                    item.Attributes.AddRange(settings.ForceAttributes)
                    StoreItem(item, Sub(target) File.Copy(fileName, target, True), IO.Path.GetExtension(fileName))
                End Sub, "Import media")
        End Function

        ''' <summary>Marks the item Deleted and removes its files; False when there is no item.</summary>
        Public Function DeleteItemAsync(mediaId As Integer, Optional progress As ProgressClass = Nothing, Optional silent As Boolean = False) As Task(Of Boolean)
            Dim item = ReadItem(mediaId, silent)
            If item Is Nothing Then
                ReportError($"deleting media item {mediaId}", "there is no such item", silent)
                Return Task.FromResult(False)
            End If
            Try
                DeleteFiles(mediaId)
                item.ItemStatus = item.ItemStatus Or MediaStatusFlags.Deleted
                item.FileName = ""
                _Database.LogAction($"Media {mediaId} deleted")
            Catch ex As Exception
                ReportError($"deleting media item {mediaId}", ex, silent)
                Return Task.FromResult(False)
            End Try
            Report(progress, $"Delete media {mediaId}", True)
            Return Task.FromResult(True)
        End Function

        Private Function CopyOrMove(sourceId As Integer, destId As Integer, progress As ProgressClass, silent As Boolean, move As Boolean) As Boolean
            Dim action = If(move, "moving", "copying")
            Dim source = ReadItem(sourceId, silent)
            Dim sourceAudio = ReadItemLocation(sourceId, DataLocations.LocationTypeEnum.Full, silent)
            If source Is Nothing OrElse (source.ItemStatus And MediaStatusFlags.Deleted) <> 0 OrElse Not File.Exists(sourceAudio) Then
                ReportError($"{action} media item {sourceId}", "there is no such item", silent)
                Return False
            End If
            Try
                ' A copy or move onto itself leaves the item and its audio as they are.
                If destId <> sourceId Then
                    Dim copy = JsonConvert.DeserializeObject(Of MediaItem)(JsonConvert.SerializeObject(source))
                    copy.MediaId = destId
                    StoreItem(copy, Sub(target) File.Copy(sourceAudio, target, True), IO.Path.GetExtension(sourceAudio))
                    If move Then
                        DeleteFiles(sourceId)
                        Items.Remove(sourceId)
                    End If
                End If
                _Database.LogAction($"Media {sourceId} {If(move, "moved", "copied")} to {destId}")
            Catch ex As Exception
                ReportError($"{action} media item {sourceId} to {destId}", ex, silent)
                Return False
            End Try
            Report(progress, $"{If(move, "Move", "Copy")} media {sourceId} to {destId}", True)
            Return True
        End Function

        Public Function MoveItemAsync(sourceId As Integer, destId As Integer, progress As ProgressClass, Optional silent As Boolean = False) As Task(Of Boolean)
            Return Task.FromResult(CopyOrMove(sourceId, destId, progress, silent, True))
        End Function

        Public Function CopyItemAsync(sourceId As Integer, destId As Integer, progress As ProgressClass, Optional silent As Boolean = False) As Task(Of Boolean)
            Return Task.FromResult(CopyOrMove(sourceId, destId, progress, silent, False))
        End Function

        ''' <summary>Copies the item's audio to the file.</summary>
        Public Function ExportMediaFile(mediaId As Integer, fileName As String, Optional exportFileParams As ExportFileParams = Nothing,
                                        Optional silent As Boolean = False) As Boolean
            Dim audio = ReadItemLocation(mediaId, DataLocations.LocationTypeEnum.Full, silent)
            Try
                File.Copy(audio, fileName, True)
            Catch ex As Exception
                ReportError($"exporting media item {mediaId} to '{fileName}'", ex, silent)
                Return False
            End Try
            _Database.LogAction($"Media {mediaId} exported to '{fileName}'")
            Report(exportFileParams?.Progress, $"Export media {mediaId}", True)
            Return True
        End Function

        ''' <summary>One zip with the record, the audio and each extra file.</summary>
        Public Function ExportTransportFileAsync(mediaId As Integer, fileName As String, params As ExportTransportFileParams,
                                                 Optional silent As Boolean = False) As Task(Of Boolean)
            Dim item = ReadItem(mediaId, silent)
            Dim audio = ReadItemLocation(mediaId, DataLocations.LocationTypeEnum.Full, silent)
            Try
                If item Is Nothing Then Throw New FileNotFoundException($"There is no media item {mediaId}")
                If File.Exists(fileName) Then File.Delete(fileName)
                Using zip = ZipFile.Open(fileName, ZipArchiveMode.Create)
                    Using writer As New StreamWriter(zip.CreateEntry(TRANSPORT_RECORD).Open())
                        writer.Write(JsonConvert.SerializeObject(item, Formatting.Indented))
                    End Using
                    zip.CreateEntryFromFile(audio, TRANSPORT_AUDIO & IO.Path.GetExtension(audio))
                    For Each extra In If(params.ExtraFiles, {})
                        zip.CreateEntryFromFile(extra, TRANSPORT_EXTRA & IO.Path.GetFileName(extra))
                    Next
                End Using
            Catch ex As Exception
                ReportError($"exporting media item {mediaId} to the transport file '{fileName}'", ex, silent)
                Return Task.FromResult(False)
            End Try
            _Database.LogAction($"Media {mediaId} exported to the transport file '{fileName}'")
            Report(params.Progress, $"Export transport file {mediaId}", True)
            Return Task.FromResult(True)
        End Function

        ''' <summary>Reads a transport file's record and audio back into the given id.</summary>
        Public Function ImportTransportFileAsync(mediaId As Integer, fileName As String, params As ImportTransportFileParams, silent As Boolean) As Task(Of SuccessResult)
            Return Import(mediaId, $"the transport file '{fileName}'", params.Progress, silent,
                Sub()
                    Using zip = ZipFile.OpenRead(fileName)
                        Dim item As MediaItem
                        Using reader As New StreamReader(zip.GetEntry(TRANSPORT_RECORD).Open())
                            item = JsonConvert.DeserializeObject(Of MediaItem)(reader.ReadToEnd())
                        End Using
                        Dim audio = zip.Entries.First(Function(e) e.FullName.StartsWith(TRANSPORT_AUDIO))
                        item.MediaId = mediaId
                        StoreItem(item, Sub(target) audio.ExtractToFile(target, True), IO.Path.GetExtension(audio.FullName))
                    End Using
                End Sub, "Import transport file")
        End Function

        ''' <summary>The artist's id, added to the document when the name is new.</summary>
        Public Function ReadOrInsertArtistNameAsync(artistName As String) As Task(Of MethodResult(Of Integer))
            Dim result As New MethodResult(Of Integer)
            Try
                Dim artists = _Database.Document.Artists
                Dim found = artists.FirstOrDefault(Function(a) String.Equals(a.Value, artistName, StringComparison.OrdinalIgnoreCase))
                If found.Value Is Nothing Then
                    result.Result = If(artists.Count = 0, 1, artists.Keys.Max() + 1)
                    artists(result.Result) = artistName
                    _Database.LogAction($"Artist {result.Result} added: {artistName}")
                Else
                    result.Result = found.Key
                End If
            Catch ex As Exception
                result.Exception = ex
            End Try
            Return Task.FromResult(result)
        End Function

    End Class

End Namespace
