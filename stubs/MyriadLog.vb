' Stand-in for the log part of GaldeLio.MyriadDatabaseCore6, which can't be had here: a station's
' log is kept in the station database document as hours of LogItems by sequence base.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>
    ''' Each station's hours sit in a sorted dictionary keyed by sequence base, which the Hours
    ''' property creates the first time a station is read. The read methods walk those keys in
    ''' ascending order. The range methods delete hours, strip advert items or merge advert logs,
    ''' and they pick hours with InRange, which includes both ends. Changes go to the database
    ''' history through History, prefixed with the station id, and exceptions go to ReportError with
    ''' the caller's silent flag. The Async methods return already-completed tasks. ScheduledLog
    ''' steps hour by hour from the first hour, truncated to the whole hour, and reports each hour
    ''' that is missing or holds a Bad item.
    ''' </summary>
    Public Interface ILog

        ''' <summary>The HourStart item that opens an hour of the log.</summary>
        Class HourStartItem
            Private ReadOnly _Item As LogItem

            Public Sub New()
                _Item = New LogItem With {.ItemType = MyriadItemTypes.HourStart}
            End Sub

            Public Sub New(logItem As LogItem)
                _Item = logItem.Clone()
                SequenceBase = logItem.SequenceBase
                HourStartDateTimeUtc = logItem.SequenceBaseDateTimeUtc
                IsEdited = (logItem.ItemFlags And LogItemFlagsEnum.efHourEdited) <> 0
            End Sub

            Public Property SequenceBase As Integer
            Public Property HourStartDateTimeUtc As DateTime
            Public Property CreatedDateTime As DateTime
            Public Property HourFlags As LogItemFlagsEnum
                Get
                    Return _Item.ItemFlags
                End Get
                Set(value As LogItemFlagsEnum)
                    _Item.ItemFlags = value
                End Set
            End Property
            Public Property HourMode As DbCoreShared.QaeModeEnum
            Public Property ShowName As String
                Get
                    Return _Item.ItemTitle
                End Get
                Set(value As String)
                    _Item.ItemTitle = value
                End Set
            End Property
            Public Property IsEdited As Boolean
            ''' <summary>The position of this HourStart in the log: the first item of its hour.</summary>
            Public ReadOnly Property Reference As LogItemSequence
                Get
                    Return New LogItemSequence(SequenceBase, 0)
                End Get
            End Property

            Public Function GetAsLogItem() As LogItem
                Dim item = _Item.Clone()
                item.ItemType = MyriadItemTypes.HourStart
                item.SequenceBase = SequenceBase
                item.ReferenceDateTimeUtc = HourStartDateTimeUtc
                item.CreatedDateTime = CreatedDateTime
                item.HourMode = HourMode
                Return item
            End Function
        End Class

    End Interface

    Public Class MyriadLog

        Public Class DeleteHoursParams
            Public Enum DeleteHoursReasonEnum
                Delete
                Replaced
                Remove
            End Enum
            Public Property FirstHourUtc As DateTime
            Public Property LastHourUtc As DateTime
            Public Property Reason As DeleteHoursReasonEnum
        End Class

        Public Enum ImportLogReportingEnum
            None
            Summary
        End Enum

        Public Class MergeAdvertLogsParams
            Public Sub New(firstHourUtc As DateTime, lastHourUtc As DateTime, keepAdvertLogs As Boolean)
                Me.FirstHourUtc = firstHourUtc
                Me.LastHourUtc = lastHourUtc
                Me.KeepAdvertLogs = keepAdvertLogs
            End Sub
            Public ReadOnly Property FirstHourUtc As DateTime
            Public ReadOnly Property LastHourUtc As DateTime
            ''' <summary>False: an advert log is removed once it is merged.</summary>
            Public ReadOnly Property KeepAdvertLogs As Boolean
        End Class

        Public Class RemoveAdvertsParams
            Public Sub New(firstHourUtc As DateTime, lastHourUtc As DateTime)
                Me.FirstHourUtc = firstHourUtc
                Me.LastHourUtc = lastHourUtc
            End Sub
            Public ReadOnly Property FirstHourUtc As DateTime
            Public ReadOnly Property LastHourUtc As DateTime
        End Class

        Private ReadOnly _Database As MyriadDatabase

        Friend Sub New(database As MyriadDatabase, stationId As Integer)
            _Database = database
            Me.StationId = stationId
        End Sub

        Public ReadOnly Property StationId As Integer

        Public ReadOnly Property StationSettings As StationSettingsInfo
            Get
                Return _Database.Stations(StationId).Settings
            End Get
        End Property

        Friend ReadOnly Property Hours As SortedDictionary(Of Integer, LogHour)
            Get
                Dim logs = _Database.Document.Logs
                If Not logs.ContainsKey(StationId) Then logs(StationId) = New SortedDictionary(Of Integer, LogHour)
                Return logs(StationId)
            End Get
        End Property

        Private Shared Function IsAdvert(item As LogItem) As Boolean
            Return item.ItemType = MyriadItemTypes.Advert OrElse item.ItemType = MyriadItemTypes.eSplitAdvert OrElse
                item.ItemType = MyriadItemTypes.Commercial
        End Function

        ''' <summary>The sequence bases of the hours from first to last, both included.</summary>
        Private Shared Function InRange(sequenceBase As Integer, firstHourUtc As DateTime, lastHourUtc As DateTime) As Boolean
            Return sequenceBase >= LogItemSequence.GetSequenceBaseFromUtcDateTime(firstHourUtc) AndAlso
                sequenceBase <= LogItemSequence.GetSequenceBaseFromUtcDateTime(lastHourUtc)
        End Function

        Private Sub History(text As String, Optional status As DirectoryEventStatusEnum = DirectoryEventStatusEnum.Success)
            _Database.LogAction($"Station {StationId}: {text}", status)
        End Sub

        ''' <summary>The first item's position; SequenceBase 0 when the log is empty.</summary>
        Public Function ReadFirstSequence() As LogItemSequence
            Return New LogItemSequence(If(Hours.Count = 0, 0, Hours.Keys.First()))
        End Function

        ''' <summary>The last hour's position; SequenceBase 0 when the log is empty.</summary>
        Public Function ReadLastSequence() As LogItemSequence
            Return New LogItemSequence(If(Hours.Count = 0, 0, Hours.Keys.Last()))
        End Function

        ''' <summary>The position of the item after the given one; SequenceBase 0 at the end of the log.</summary>
        Public Function ReadNextItemSequence(sequence As LogItemSequence) As LogItemSequence
            Dim hour As LogHour = Nothing
            If Hours.TryGetValue(sequence.SequenceBase, hour) AndAlso sequence.Index + 1 < hour.Items.Count Then
                Return New LogItemSequence(sequence.SequenceBase, sequence.Index + 1)
            End If
            Dim nextBase = Hours.Keys.FirstOrDefault(Function(k) k > sequence.SequenceBase)
            Return New LogItemSequence(nextBase)
        End Function

        ''' <summary>The hour's HourStart; Nothing when the hour is not in the log.</summary>
        Public Function ReadHourStartItem(hourUtc As DateTime, silent As Boolean) As ILog.HourStartItem
            Dim sequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(hourUtc)
            Dim hour As LogHour = Nothing
            If Not Hours.TryGetValue(sequenceBase, hour) Then Return Nothing
            Dim first = hour.Items.FirstOrDefault(Function(i) i.ItemType = MyriadItemTypes.HourStart)
            Dim result = If(first Is Nothing, New ILog.HourStartItem(), New ILog.HourStartItem(first))
            result.SequenceBase = sequenceBase
            result.HourStartDateTimeUtc = LogItemSequence.GetUtcDateTimeFromSequenceBase(sequenceBase)
            result.IsEdited = hour.IsEdited
            Return result
        End Function

        ''' <summary>Writes the hour's items, marked edited when asked, with the reason in the history.</summary>
        Public Function AddHour(hourUtc As DateTime, items As LogItems, markEdited As Boolean, reason As String, Optional silent As Boolean = False) As Boolean
            Dim sequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(hourUtc)
            Try
                Dim hour As New LogHour With {.IsEdited = markEdited}
                For Each item In items
                    Dim copy = item.Clone()
                    copy.SequenceBase = sequenceBase
                    If markEdited AndAlso copy.ItemType = MyriadItemTypes.HourStart Then copy.ItemFlags = copy.ItemFlags Or LogItemFlagsEnum.efHourEdited
                    hour.Items.Add(copy)
                Next
                Hours(sequenceBase) = hour
                History($"hour {hourUtc:u} added: {reason}")
                Return True
            Catch ex As Exception
                ReportError($"adding the hour {hourUtc:u} to the log", ex, silent)
                Return False
            End Try
        End Function

        Public Function DeleteHourAsync(hourUtc As DateTime, Optional reason As DeleteHoursParams.DeleteHoursReasonEnum = DeleteHoursParams.DeleteHoursReasonEnum.Delete,
                                        Optional silent As Boolean = False) As Task(Of Boolean)
            Return DeleteHoursAsync(New DeleteHoursParams With {.FirstHourUtc = hourUtc, .LastHourUtc = hourUtc, .Reason = reason}, silent:=silent)
        End Function

        ''' <summary>Removes the hours from first to last, both included, with the reason in the history.</summary>
        Public Function DeleteHoursAsync(params As DeleteHoursParams, Optional progress As ProgressClass = Nothing, Optional silent As Boolean = False) As Task(Of Boolean)
            Try
                Dim doomed = Hours.Keys.Where(Function(k) InRange(k, params.FirstHourUtc, params.LastHourUtc)).ToList()
                For i = 0 To doomed.Count - 1
                    Hours.Remove(doomed(i))
                    If progress IsNot Nothing Then progress.CurrentActionProgress = 100 * ((i + 1) / doomed.Count)
                Next
                History($"{doomed.Count} hours from {params.FirstHourUtc:u} to {params.LastHourUtc:u} deleted ({params.Reason})")
                Return Task.FromResult(True)
            Catch ex As Exception
                ReportError("deleting hours from the log", ex, silent)
                Return Task.FromResult(False)
            End Try
        End Function

        Public Sub LogActionWithDatesToHistory(eventId As SecurityLogging.ScheduledLogEventIdsEnum, firstUtc As DateTime, lastUtc As DateTime,
                                               text As String, status As DirectoryEventStatusEnum)
            History($"{eventId} {firstUtc:u} to {lastUtc:u}: {text}", status)
        End Sub

        ''' <summary>Removes the advert items from the hours in the range.</summary>
        Public Function RemoveAdvertsAsync(params As RemoveAdvertsParams, progress As ProgressItem, silent As Boolean) As Task(Of SuccessResult)
            Dim result As New SuccessResult
            Try
                Dim removed = 0
                For Each entry In Hours.Where(Function(h) InRange(h.Key, params.FirstHourUtc, params.LastHourUtc))
                    removed += entry.Value.Items.RemoveAll(AddressOf IsAdvert)
                Next
                History($"{removed} adverts removed from {params.FirstHourUtc:u} to {params.LastHourUtc:u}")
                result.Success = True
                result.Message = $"{removed} adverts removed"
            Catch ex As Exception
                ReportError("removing adverts from the log", ex, silent)
                result.Message = ex.Message
            End Try
            If progress IsNot Nothing Then
                progress.Caption &= " " & result.Message
                progress.Progress = 100
                progress.Success = If(result.Success, ProgressItem.SuccessEnum.Success, ProgressItem.SuccessEnum.Failed)
            End If
            Return Task.FromResult(result)
        End Function

        ''' <summary>
        ''' Merges the station's advert logs for the hours in the range into those hours of the log,
        ''' replacing their advert items.
        ''' </summary>
        Public Function MergeAdvertLogAsync(params As MergeAdvertLogsParams, reporting As ImportLogReportingEnum, progress As ProgressClass) As Task(Of SuccessResult)
            Dim result As New SuccessResult
            progress?.AddAction($"Merging advert logs for station {StationId}")
            Try
                Dim advertLogs As SortedDictionary(Of Integer, LogItems) = Nothing
                Dim merged As New List(Of Integer)
                If _Database.Document.AdvertLogs.TryGetValue(StationId, advertLogs) Then
                    For Each entry In advertLogs.Where(Function(a) InRange(a.Key, params.FirstHourUtc, params.LastHourUtc) AndAlso Hours.ContainsKey(a.Key)).ToList()
                        Dim items = Hours(entry.Key).Items
                        items.RemoveAll(AddressOf IsAdvert)
                        For Each advert In entry.Value
                            Dim copy = advert.Clone()
                            copy.SequenceBase = entry.Key
                            items.Add(copy)
                        Next
                        merged.Add(entry.Key)
                        If Not params.KeepAdvertLogs Then advertLogs.Remove(entry.Key)
                    Next
                End If
                result.Message = $"{merged.Count} advert logs merged into station {StationId} from {params.FirstHourUtc:u} to {params.LastHourUtc:u}"
                History(result.Message)
                result.Success = True
            Catch ex As Exception
                ReportError("merging the advert logs", ex, reporting = ImportLogReportingEnum.None)
                result.Message = ex.Message
            End Try
            If progress IsNot Nothing Then
                progress.CurrentActionCaption = result.Message
                progress.CurrentActionProgress = 100
                progress.CurrentActionSuccess = If(result.Success, ProgressItem.SuccessEnum.Success, ProgressItem.SuccessEnum.Failed)
            End If
            If result.Success AndAlso reporting = ImportLogReportingEnum.Summary Then
                MessageBox.Show(result.Message, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
            End If
            Return Task.FromResult(result)
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.UI.Reports

    Public Class ScheduledLog
        ''' <summary>
        ''' Lists the hours in the range that are missing from the log or hold a Bad item: in the
        ''' progress window when there is one, else in a message box.
        ''' </summary>
        Public Shared Sub RunScheduleWarningsReport(window As ProgressBarWindow, log As MyriadLog, firstHourUtc As DateTime, lastHourUtc As DateTime)
            Dim warnings As New List(Of String)
            Dim hourUtc = firstHourUtc.Date.AddHours(firstHourUtc.Hour)
            Do While hourUtc <= lastHourUtc
                Dim hour As LogHour = Nothing
                If Not log.Hours.TryGetValue(MyriadCore6.LogItemSequence.GetSequenceBaseFromUtcDateTime(hourUtc), hour) Then
                    warnings.Add($"{hourUtc.ToLocalTime():g}: the hour is missing")
                ElseIf hour.Items.Any(Function(i) i.ItemStatus.HasFlag(MyriadCore6.LogItemStatusEnum.Bad)) Then
                    warnings.Add($"{hourUtc.ToLocalTime():g}: the hour holds a bad item")
                End If
                hourUtc = hourUtc.AddHours(1)
            Loop
            If warnings.Count = 0 Then warnings.Add("No warnings")
            If window IsNot Nothing Then
                For Each warning In warnings
                    window.Progress.AddAction(warning)
                Next
            Else
                MessageBox.Show(String.Join(Environment.NewLine, warnings), $"Warnings for station {log.StationId}",
                                MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        End Sub
    End Class

End Namespace
