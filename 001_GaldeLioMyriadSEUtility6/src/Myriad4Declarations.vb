' Converts the rows of a v4 Log table that fall within a range of scheduled hours into a LogItems
' list. ReadLogItemsFromv4Database turns the UTC range into local hour keys, reads matching rows
' in Reference order, and maps each row's columns onto a new LogItem: timing, flags, status, media
' link, artists, fades, information fields, song attributes, end triggers, notes and play history.
' It then applies adjustments chosen by the raw v4 item type. The private enums hold the v4 codes
' and bit values that this mapping translates into the newer LogItem enums. Hour-end rows are left
' out, and a failure while reading gives Nothing after ReportError.
Imports System.Data.SqlClient
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports Newtonsoft.Json

Module Myriad4Declarations

    ''' <summary>
    ''' Added to the Reference column before that sum is truncated and read as an OLE Automation
    ''' date; this module uses it only there, and PlayedDate is converted without it.
    ''' </summary>
    Public Const LOG_DATE_BASE As Integer = 36525

    ''' <summary>
    ''' Raw v4 item type codes, read a second time from the ItemType column for the per-type Select
    ''' near the end of the row mapping. Only HourStart, HourEnd, Link, Social, AutoHook and
    ''' VoiceLink get special handling there; every other code takes the general mapping alone.
    ''' </summary>
    Enum enLogItemTypesEnum
        litEmpty = 0
        litAbsoluteTime = 1
        litHDItem = 2
        litLink = 3
        litAdvert = 4
        litHardware = 5
        litClockRule = 6
        litSong = 7
        litScript = 8
        litVoiceLink = 9
        litCommand = 11
        litSplitHDItem = 12
        litSplitGroup = 13
        litSplitAdvert = 14
        litAutoHook = 21
        litResetTime = 31
        litClock = 32
        litNewsStory = 41
        litNewsAudio = 42
        litNewsBulletin = 43
        litSocial = 51
        litHourEnd = 97
        litHourStart = 98
    End Enum

    ''' <summary>
    ''' Bit values of the v4 ItemFlags column. Only some of them are copied into LogItemFlagsEnum;
    ''' qhsfRunToTime is tested later for hour-start rows, and the remaining bits are not carried
    ''' over.
    ''' </summary>
    <Flags>
    Private Enum enLogItemFlags
        qfNotDroppable = 1
        qfNotFadeable = 2
        qfVoiceLink = 4
        qfAutoFilled = 8
        qfLocked = 4096
        qhsfSongsScheduled = 16
        qhsfAdvertsScheduled = 32
        qhsfSegEdited = 64
        qhsfInstantTrack = 128
        qhsfHourEdited = 16384
        qhsfRunToTime = 32768
    End Enum

    '' Item Statuses
    <Flags>
    Private Enum enLogItemStatus
        ''' <summary>
        ''' Bit values of the v4 Itemstatus column; qstBad and qstGood both set decides the starting
        ''' status by the Bad bit.
        ''' </summary>
        qstEmpty = 0
        qstBad = 1
        qstGood = 2
        qstSoftDeleted = 4
        qstDropped = 16
    End Enum

    ''' <summary>
    ''' Values of the v4 ScheduledEndType column, mapped onto LogItemChainTypeEnum for each row.
    ''' </summary>
    Public Enum enLogItemEndTypes
        qetStop = 0
        qetAuto = 50
        qetSweep = 100
    End Enum

    ''' <summary>
    ''' Reads the <see cref="LogItems"/> specified and adds any missing newly derived <see cref="LogItem"/> properties.
    ''' </summary>
    ''' <param name="cn">An open <see cref="SqlConnection"/> to the Myriad For Windows database.</param>
    ''' <param name="startDateUtc">The start date of the day for which to retrieve the <see cref="LogItem"/>s.</param>
    ''' <param name="endDateUtc">The end date of the range for which to retrieve the <see cref="LogItem"/>s.</param>
    ''' <param name="silentMode">If <c>True</c>, the function reports any errors silently (suitable for silent thread execution). If <c>False</c>, a message dialogue is shown.</param>
    Friend Function ReadLogItemsFromv4Database(cn As SqlConnection, startDateUtc As DateTime,
                                                    endDateUtc As DateTime, silentMode As Boolean) As LogItems

        ' A missing connection gives Nothing without any report, the same result the caller sees
        ' on a read failure.
        If cn Is Nothing Then Return Nothing

        Dim sq As String
        ' Both bounds are inclusive, so the hour containing endDateUtc is read. Ordering by
        ' Reference fixes the order of the returned list, since rows are added as they are read.
        sq = "SELECT * FROM [Log] WHERE [ScheduledHour]>=@StartScheduledHour AND [ScheduledHour]<=@EndScheduledHour ORDER BY Reference ASC;"
        Using sm As New SqlCommand(sq, cn)
            ' day start filter...
            Dim localStart As DateTime = startDateUtc.ToLocalTime
            Dim localEnd As DateTime = endDateUtc.ToLocalTime
            sm.Parameters.AddWithValue("StartScheduledHour", localStart.Year * 1000000 + localStart.Month * 10000 + localStart.Day * 100 + localStart.Hour)
            sm.Parameters.AddWithValue("EndScheduledHour", localEnd.Year * 1000000 + localEnd.Month * 10000 + localEnd.Day * 100 + localEnd.Hour)
            Try
                ' The reader comes from DatabaseMethods.ExecuteReaderRetry; if it returns Nothing,
                ' the function returns Nothing rather than an empty list.
                Using smdr As SqlDataReader = DatabaseMethods.ExecuteReaderRetry(sm, 5, 250)
                    If smdr Is Nothing Then Return Nothing

                    '' Fetch the items from the reader
                    Dim lis As New LogItems
                    Do While smdr.Read
                        '' create the leg item
                        Dim lithis As New LogItem
                        ' Cleared only for hour-end rows, which are then not added to the list.
                        Dim wantAdd As Boolean = True

                        ' The stored ScheduledHour is decoded with the sequence-base helper,
                        ' stamped as local time and re-encoded into SequenceBase, so the v4 local
                        ' hour reaches the sequence base carrying a Local kind.
                        With lithis
                            '' default settings...
                            '' hour start...
                            .SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(
                                    DateTime.SpecifyKind(
                                    LogItemSequence.GetUtcDateTimeFromSequenceBase(
                                    DatabaseMethods.SafeItem(Of Integer)(smdr, "ScheduledHour", 0)), DateTimeKind.Local))
                            ' Stop gives no chain and Sweep a sweep split group. Auto, any other
                            ' value and the default when the column gives none all give an
                            ' auto-ended item.
                            Select Case DatabaseMethods.SafeItem(Of enLogItemEndTypes)(smdr, "ScheduledEndType", enLogItemEndTypes.qetAuto)
                                Case enLogItemEndTypes.qetStop
                                    .ChainType = LogItemChainTypeEnum.eNone
                                Case enLogItemEndTypes.qetSweep
                                    .ChainType = LogItemChainTypeEnum.eSweepSplitGroup
                                Case Else
                                    .ChainType = LogItemChainTypeEnum.eAutoEndItem
                            End Select
                            ' Stored as local time; stamped Local so that ToUniversalTime shifts
                            ' it by the local offset.
                            .EstimatedStartDateTimeUtc = DateTime.SpecifyKind(DatabaseMethods.SafeItem(Of DateTime)(smdr,
                                     "EstimatedStartDateTime", Nothing), DateTimeKind.Local).ToUniversalTime
                            ' Provisional type; a media override below may replace it, while the
                            ' per-type Select further down still reads the raw column.
                            .ItemType = DatabaseMethods.SafeItem(Of MyriadItemTypes)(smdr, "ItemType", 0)

                            ' Int drops any fraction of the date, so only the whole day is kept,
                            ' and the time of day comes only from ReferenceTime in seconds. For
                            ' example, ReferenceTime 3600.5 places the item one hour and half a
                            ' second into that day.
                            Dim referenceTime As DateTime = DateTime.FromOADate(Int(DatabaseMethods.SafeItem(Of Double)(smdr, "Reference", 0) + LOG_DATE_BASE))
                            referenceTime = referenceTime.AddSeconds(DatabaseMethods.SafeItem(Of Single)(smdr, "ReferenceTime", 0))
                            .ReferenceDateTimeUtc = DateTime.SpecifyKind(referenceTime, DateTimeKind.Local).ToUniversalTime
                            '' new properties...
                            Dim v4Flags As enLogItemFlags = DatabaseMethods.SafeItem(Of Integer)(smdr, "ItemFlags", 0)
                            ' Each v4 bit is tested separately and ORed into the existing flags,
                            ' so several bits can combine. qfAutoFilled becomes efAutoEnded and
                            ' qhsfInstantTrack becomes efFastStart.
                            If (v4Flags And enLogItemFlags.qfLocked) <> 0 Then .ItemFlags = .ItemFlags Or LogItemFlagsEnum.efLocked
                            If (v4Flags And enLogItemFlags.qfNotDroppable) <> 0 Then .ItemFlags = .ItemFlags Or LogItemFlagsEnum.efNotDroppable
                            If (v4Flags And enLogItemFlags.qfNotFadeable) <> 0 Then .ItemFlags = .ItemFlags Or LogItemFlagsEnum.efNotFadeable
                            If (v4Flags And enLogItemFlags.qfAutoFilled) <> 0 Then .ItemFlags = .ItemFlags Or LogItemFlagsEnum.efAutoEnded
                            If (v4Flags And enLogItemFlags.qhsfSongsScheduled) <> 0 Then .ItemFlags = .ItemFlags Or LogItemFlagsEnum.efSongsScheduled
                            If (v4Flags And enLogItemFlags.qhsfAdvertsScheduled) <> 0 Then .ItemFlags = .ItemFlags Or LogItemFlagsEnum.efAdvertsScheduled
                            If (v4Flags And enLogItemFlags.qhsfHourEdited) <> 0 Then .ItemFlags = .ItemFlags Or LogItemFlagsEnum.efHourEdited
                            If (v4Flags And enLogItemFlags.qhsfInstantTrack) <> 0 Then .ItemFlags = .ItemFlags Or LogItemFlagsEnum.efFastStart

                            ' A missing status reads as Bad. A value with the qstBad bit starts
                            ' from Bad, any other value, including 0, from Good, and the other bits
                            ' are added to it.
                            Dim iStatus As enLogItemStatus = DatabaseMethods.SafeItem(Of enLogItemStatus)(smdr, "Itemstatus", enLogItemStatus.qstBad)
                            .ItemStatus = If((iStatus And enLogItemStatus.qstBad) <> 0, LogItemStatusEnum.Bad, LogItemStatusEnum.Good)
                            ' Only the exact value qstBad skips the additions. For example, 5 (Bad
                            ' plus SoftDeleted) starts as Bad and gains SoftDeleted, while 20
                            ' starts as Good and gains SoftDeleted and Dropped.
                            If iStatus = enLogItemStatus.qstBad Then
                                .ItemStatus = LogItemStatusEnum.Bad
                            Else
                                If (iStatus And enLogItemStatus.qstGood) <> 0 Then .ItemStatus = .ItemStatus Or LogItemStatusEnum.Good
                                If (iStatus And enLogItemStatus.qstSoftDeleted) <> 0 Then .ItemStatus = .ItemStatus Or LogItemStatusEnum.SoftDeleted
                                If (iStatus And enLogItemStatus.qstDropped) <> 0 Then .ItemStatus = .ItemStatus Or LogItemStatusEnum.Dropped
                            End If
                            .PlayingLocation = DatabaseMethods.SafeItem(Of Integer)(smdr, "PlayingLocation", 0)
                            '' media linking...
                            Dim hdReference As String = DatabaseMethods.SafeItem(Of String)(smdr, "HDReference", "")
                            ' Val reads the leading number of the text, so text that does not
                            ' start with a positive number leaves the item without a media link.
                            If (Val(hdReference) > 0) Then
                                .MediaId = CInt(Val(hdReference))
                                .MediaItem = My.Application.MyriadDatabase.Media.ReadItem(
                                             .MediaId, False)
                                If .MediaItem IsNot Nothing Then
                                    ' check audio type override...
                                    Dim atOverride As MyriadItemTypes? = MediaEngCoreShared.GetMyriadItemTypeOverrideFromMediaItem(.MediaItem)
                                    ' A type derived from the linked media replaces the type read
                                    ' from the row.
                                    If atOverride.HasValue Then .ItemType = atOverride.Value

                                End If
                            End If
                            .ItemReference = DatabaseMethods.SafeItem(Of String)(smdr, "ItemReference", "")
                            .ItemTitle = DatabaseMethods.SafeItem(Of String)(smdr, "ItemTitle", "")
                            .ItemTitleId = DatabaseMethods.SafeItem(Of Integer)(smdr, "ItemTitleNumber", 0)
                            ' load up the artists...
                            For i As Integer = 1 To 3
                                ' All three artist columns are passed on, empty ones included,
                                ' each with 0 as the first argument.
                                Dim artistName As String = DatabaseMethods.SafeItem(Of String)(smdr, "ArtistName" & ToInvariantString(
                                    i), "")
                                .AddArtist(0, artistName)
                            Next
                            ' Read here but applied only at the end of the row, once MediaItem and
                            ' the per-type changes are settled.
                            Dim extOverride As Single = DatabaseMethods.SafeItem(Of Single)(smdr, "ExtroOverride", 0)
                            ' ScheduledLength is read as whole seconds, unlike EstimatedLength
                            ' below, which is read as a Single.
                            .ReferenceLength = TimeSpan.FromSeconds(DatabaseMethods.SafeItem(Of Integer)(smdr,
                                                "ScheduledLength", 0))
                            Dim fadeInStart As TimeSpan = TimeSpan.FromSeconds(DatabaseMethods.SafeItem(Of Single)(smdr,
                                                                                                "FadeInStart", 0))
                            ' A fade-in start of zero adds no points at all, even when a length is
                            ' stored. Otherwise two fixed-time points are added, the end being
                            ' start plus length; a start of 1.5 s with length 2 s gives points at
                            ' 1.5 s and 3.5 s.
                            If fadeInStart > TimeSpan.Zero Then
                                .VolumePoints.Add(New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.eFadeInStart,
                                                                       fadeInStart, 0, MediaVolumePoint.PointTypeEnum.eFixedTime, False))
                                Dim fadeInLength As TimeSpan = TimeSpan.FromSeconds(DatabaseMethods.SafeItem(Of Single)(smdr,
                                                                                                "FadeInLength", 0))
                                .VolumePoints.Add(New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.eFadeInEnd,
                                                                       fadeInStart + fadeInLength, 0, MediaVolumePoint.PointTypeEnum.eFixedTime, False))
                            End If
                            Dim earlyFadeStart As TimeSpan = TimeSpan.FromSeconds(DatabaseMethods.SafeItem(Of Single)(smdr,
                                                                            "EarlyFadeStart", 0))
                            ' Same start-and-end pair as the fade-in, but with the
                            ' eFixedTimeReverse point type, and added only when the early fade
                            ' start is above zero.
                            If (earlyFadeStart > TimeSpan.Zero) Then
                                .VolumePoints.Add(New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.eEarlyFadeStart,
                                                                       earlyFadeStart, 0, MediaVolumePoint.PointTypeEnum.eFixedTimeReverse, False))
                                Dim earlyFadeLength As TimeSpan = TimeSpan.FromSeconds(DatabaseMethods.SafeItem(Of Single)(smdr,
                                                                                                "EarlyFadeLength", 0))
                                .VolumePoints.Add(New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.eEarlyFadeEnd,
                                                        earlyFadeStart + earlyFadeLength, 0, MediaVolumePoint.PointTypeEnum.eFixedTimeReverse, False))
                            End If
                            ' all this is done in a different way in v6!
                            For i As Integer = 1 To 6
                                ' Information1..6 and InformationString1..6 are copied by index
                                ' into the item's six slots, which the per-type handling below may
                                ' rewrite.
                                .Information(i) = DatabaseMethods.SafeItem(Of Single)(smdr, "Information" & ToInvariantString(
                                                    i), 0)
                                .InformationString(i) = DatabaseMethods.SafeItem(Of String)(smdr, "InformationString" & ToInvariantString(
                                                    i), "")
                            Next
                            ' For adverts and split adverts, ScheduledCategory fills slot 2 only
                            ' when the row left it exactly zero.
                            If (.ItemType = MyriadItemTypes.eAdvert Or
                                    .ItemType = MyriadItemTypes.eSplitAdvert) And
                                        .Information(2).Equals(0.0F) Then
                                ' set advert category here from schedule...
                                .Information(2) = DatabaseMethods.SafeItem(Of Integer)(smdr, "ScheduledCategory", 0)

                            End If
                            ' For songs, each of category, type, gender and era follows the same
                            ' rule: a positive Scheduled value wins; otherwise the first positive
                            ' numeric entry of the matching pipe-separated Allowed list is used.
                            ' For example, "0|x|7|3" gives 7, and an empty or all-zero list sets
                            ' nothing.
                            If (.ItemType = MyriadItemTypes.eSong OrElse .ItemType = MyriadItemTypes.eSplitSong) Then
                                Dim scheduledCategory As Integer = DatabaseMethods.SafeItem(Of Integer)(smdr, "ScheduledCategory", 0)
                                If scheduledCategory > 0 Then
                                    .SetFirstScheduledAttribute(0, AttributeTypeInfo.AttributesTypeEnum.eSongCategory, scheduledCategory)
                                Else
                                    Dim ls As String = DatabaseMethods.SafeItem(Of String)(smdr, "CategoryAllowed", Nothing)
                                    If Not String.IsNullOrWhiteSpace(ls) Then
                                        Dim lsa As String() = ls.Split("|"c)
                                        For Each lse As String In lsa
                                            If IsNumeric(lse) AndAlso CInt(lse) > 0 Then
                                                .SetFirstScheduledAttribute(0, AttributeTypeInfo.AttributesTypeEnum.eSongCategory, CInt(lse))
                                                Exit For
                                            End If
                                        Next
                                    End If

                                End If
                                Dim scheduledType As Integer = DatabaseMethods.SafeItem(Of Integer)(smdr, "ScheduledType", 0)
                                If scheduledType > 0 Then
                                    .SetFirstScheduledAttribute(0, AttributeTypeInfo.AttributesTypeEnum.eSongType, scheduledType)
                                Else
                                    Dim ls As String = DatabaseMethods.SafeItem(Of String)(smdr, "TypeAllowed", Nothing)
                                    If Not String.IsNullOrWhiteSpace(ls) Then
                                        Dim lsa As String() = ls.Split("|"c)
                                        For Each lse As String In lsa
                                            If IsNumeric(lse) AndAlso CInt(lse) > 0 Then
                                                .SetFirstScheduledAttribute(0, AttributeTypeInfo.AttributesTypeEnum.eSongType, CInt(lse))
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If
                                Dim scheduledGender As Integer = DatabaseMethods.SafeItem(Of Integer)(smdr, "ScheduledGender", 0)
                                If scheduledGender > 0 Then
                                    .SetFirstScheduledAttribute(0, AttributeTypeInfo.AttributesTypeEnum.eSongGender, scheduledGender)
                                Else
                                    Dim ls As String = DatabaseMethods.SafeItem(Of String)(smdr, "GenderAllowed", Nothing)
                                    If Not String.IsNullOrWhiteSpace(ls) Then
                                        Dim lsa As String() = ls.Split("|"c)
                                        For Each lse As String In lsa
                                            If IsNumeric(lse) AndAlso CInt(lse) > 0 Then
                                                .SetFirstScheduledAttribute(0, AttributeTypeInfo.AttributesTypeEnum.eSongGender, CInt(lse))
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If

                                Dim scheduledEra As Integer = DatabaseMethods.SafeItem(Of Integer)(smdr, "ScheduledEra", 0)
                                If scheduledEra > 0 Then
                                    .SetFirstScheduledAttribute(0, AttributeTypeInfo.AttributesTypeEnum.eSongEra, scheduledEra)
                                Else
                                    Dim ls As String = DatabaseMethods.SafeItem(Of String)(smdr, "EraAllowed", Nothing)
                                    If Not String.IsNullOrWhiteSpace(ls) Then
                                        Dim lsa As String() = ls.Split("|"c)
                                        For Each lse As String In lsa
                                            If IsNumeric(lse) AndAlso CInt(lse) > 0 Then
                                                .SetFirstScheduledAttribute(0, AttributeTypeInfo.AttributesTypeEnum.eSongEra, CInt(lse))
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                            ' EstimatedLength becomes the actual length in seconds; a missing
                            ' value gives zero.
                            .ActualLength = TimeSpan.FromSeconds(DatabaseMethods.SafeItem(Of Single)(smdr, "EstimatedLength",
                                                                                                    0))
                            ' now the end triggers... get both into the EndTriggers collection
                            For i As Integer = 1 To 2
                                ' Two hardware end tests are read. A test number of 0 adds no
                                ' trigger; states 0 to 3 map to Off, Ringing, Connected and
                                ' Configure, and any other state stays Off.
                                Dim htn As Integer = DatabaseMethods.SafeItem(Of Integer)(smdr, "HardwareEndTestNumber" & ToInvariantString(
                                                                i), 0)
                                Dim hts As Integer = DatabaseMethods.SafeItem(Of Integer)(smdr, "HardwareEndTestState" & ToInvariantString(
                                                                i), 0)
                                If htn <> 0 Then
                                    Dim lHardwareState As HardCoreClient6.HardwareLineStateEnum = HardCoreClient6.HardwareLineStateEnum.Off
                                    Select Case hts
                                        Case 0
                                            lHardwareState = HardCoreClient6.HardwareLineStateEnum.Off
                                        Case 1
                                            lHardwareState = HardCoreClient6.HardwareLineStateEnum.Ringing
                                        Case 2
                                            lHardwareState = HardCoreClient6.HardwareLineStateEnum.Connected
                                        Case 3
                                            lHardwareState = HardCoreClient6.HardwareLineStateEnum.Configure
                                    End Select
                                    .EndTriggers.Add(New LogItem.EndTrigger(lHardwareState, htn))

                                End If
                            Next
                            ' Copied without conversion.
                            .ExtSchedulerReference = DatabaseMethods.SafeItem(Of String)(smdr, "ExtSchedulerReference", "")

                            ' make up the item notes...
                            Dim studioNotes As String = DatabaseMethods.SafeItem(Of String)(smdr, "StudioNotes", "")
                            ' A string compared as greater than "" is any non-empty string, so
                            ' each non-empty notes column becomes one note of its type. Studio
                            ' notes are used again below for voice links.
                            If studioNotes > "" Then .Notes.Add(New ItemNote(studioNotes, NoteType.NotesTypeEnum.StudioInstructions))
                            Dim webNotes As String = DatabaseMethods.SafeItem(Of String)(smdr, "WebNotes", "")
                            If webNotes > "" Then .Notes.Add(New ItemNote(webNotes, NoteType.NotesTypeEnum.Webinfo))
                            Dim dabNotes As String = DatabaseMethods.SafeItem(Of String)(smdr, "DABNotes", "")
                            If dabNotes > "" Then .Notes.Add(New ItemNote(dabNotes, NoteType.NotesTypeEnum.DabInfo))

                            .ItemNumber = DatabaseMethods.SafeItem(Of Integer)(smdr, "ItemNumber", 0)
                            ' PlayedDate is read as an integer day without LOG_DATE_BASE,
                            ' PlayedTime adds seconds, and the result keeps its local time instead
                            ' of being converted to UTC like the other times.
                            If DatabaseMethods.SafeItem(Of Boolean)(smdr, "Played", False) Then
                                Dim playedTime As DateTime = DateTime.FromOADate(DatabaseMethods.SafeItem(Of Integer)(smdr, "PlayedDate", 0))
                                playedTime = playedTime.AddSeconds(DatabaseMethods.SafeItem(Of Single)(smdr, "PlayedTime", 0))

                                .PlayedDateTime = DateTime.SpecifyKind(playedTime, DateTimeKind.Local).ToLocalTime
                            End If
                            ' Reads the raw ItemType column again as a v4 code, so this choice
                            ' ignores the media override applied earlier.
                            Select Case DatabaseMethods.SafeItem(Of enLogItemTypesEnum)(smdr, "ItemType", enLogItemTypesEnum.litEmpty)
                                Case enLogItemTypesEnum.litHourStart
                                    ' end of hour split group...
                                    If (v4Flags And enLogItemFlags.qhsfRunToTime) <> 0 Then
                                        ' A run-to-time hour start becomes a split-end absolute
                                        ' start, and its status is forced to Good, replacing any
                                        ' status bits mapped above.
                                        .Information(1) = LogItemAbsoluteStartTypeEnum.eAbsoluteStartSplitend
                                        .ItemStatus = LogItemStatusEnum.Good
                                    End If
                                    ' clean hour & two
                                    .InformationString(1) = ""
                                    .InformationString(2) = ""
                                ' Clearing wantAdd is the only way a row is left out of the
                                ' returned list.
                                Case enLogItemTypesEnum.litHourEnd
                                    ' don't want this in v6!
                                    wantAdd = False
                                Case enLogItemTypesEnum.litLink
                                    ' v4 link items without media are titled... 
                                    If .MediaId = 0 AndAlso .ItemReference > "" Then
                                        ' Applies only to links with no media and a non-empty
                                        ' ItemReference; the title moves from InformationString1
                                        ' and the artists are cleared where the collection exists.
                                        .ItemTitle = .InformationString(1)
                                        .Artists?.Clear()
                                    End If
                                Case enLogItemTypesEnum.litSocial
                                    '' Social items need titles...
                                    .ItemTitle = .InformationString(1)
                                    .Artists?.Clear()
                                Case enLogItemTypesEnum.litAutoHook
                                    ' building of the autohook json string is done in a slightly different way to how we are doing this 
                                    ' in v5 so we need to convert.
                                    ' convert information to InformationString if InformationString is blank, zap information to zero.
                                    Dim aHParams As New AutoHookParams
                                    ' The v4 numeric and string slots are read into AutoHookParams
                                    ' before being cleared. CLng and CInt round to the nearest
                                    ' whole number, and Val reads the leading number of each media
                                    ' id text.
                                    aHParams.NumberItems = CLng(.Information(1))
                                    aHParams.SelectionMode = CType(CInt(.Information(2)), AutoHookParams.SelectionModeEnum)
                                    aHParams.NumberHours = CLng(.Information(3))
                                    aHParams.StartMediaId = CInt(Val(.InformationString(1)))
                                    aHParams.SeparatorMediaId = CInt(Val(.InformationString(2)))
                                    aHParams.EndMediaId = CInt(Val(.InformationString(3)))
                                    aHParams.AlternateMediaId = CInt(Val(.InformationString(4)))

                                    ' zap everything now...
                                    .Information(1) = 0
                                    .Information(2) = 0
                                    .Information(3) = 0
                                    .InformationString(1) = ""
                                    .InformationString(2) = ""
                                    .InformationString(3) = ""
                                    .InformationString(4) = ""
                                    ' With no items requested, every slot stays cleared and no
                                    ' JSON is written; otherwise the serialised params become
                                    ' InformationString1.
                                    If aHParams.NumberItems > 0 Then .InformationString(1) = JsonConvert.SerializeObject(aHParams)
                                ' Voice links with no chain are turned into sweep split groups, so
                                ' every v4 voice link chains.
                                Case enLogItemTypesEnum.litVoiceLink
                                    ' in v4, even items without sections are Voice links...
                                    If .ChainType = LogItemChainTypeEnum.eNone Then .ChainType = LogItemChainTypeEnum.eSweepSplitGroup

                                    ' only want to add tracks if they have content, as v4 voice links
                                    ' only have content in the FieldOne un-processed (ie unsplit sections script).
                                    ' we also have the problem that the section names may have to be changed so that the script will process properly.

                                    If (studioNotes > "") Or .ItemReference > "" Then
                                        ' A single section is built from the studio notes with the
                                        ' item reference as its voice reference, the manual script
                                        ' is switched on, and SetIntoLogItem writes the result
                                        ' back into lithis. Information slot 3 is set to 1 first,
                                        ' before the item is built from lithis.
                                        lithis.Information(3) = 1
                                        ' create the voice linkparams...
                                        Dim voiceLinkItem As New AiVoiceLinkItem(lithis)

                                        ' we always now use the manual script....
                                        voiceLinkItem.Params.UseManualScript = True
                                        Dim voiceLinkSection As New AiVoiceLinkSection(studioNotes)
                                        If .ItemReference > "" Then voiceLinkSection.VoiceReference = .ItemReference
                                        voiceLinkItem.Sections = New List(Of AiVoiceLinkSection)(
                                            New AiVoiceLinkSection() {voiceLinkSection})
                                        ' put info into the lithis & then the element...
                                        voiceLinkItem.SetIntoLogItem(lithis)

                                    End If
                            End Select
                            '' note lithis may be different now...
                            '' transfer the extro offset if required.
                            If extOverride <> 0 And .MediaItem IsNot Nothing Then
                                ' The stored override is absolute, so the offset is measured from
                                ' the media's own extro start; an override of 182.5 s against an
                                ' extro starting at 180 s gives 2.5 s. A zero override or missing
                                ' media leaves the offset unchanged.
                                .ExtroOffset = TimeSpan.FromSeconds(extOverride) - .MediaItem.Extro.Start
                            End If
                        End With
                        If wantAdd Then lis.Add(lithis)
                    Loop
                    ' Returns the rows in Reference order, hour-end rows excepted; a range with no
                    ' rows gives an empty list.
                    Return lis
                End Using
            Catch ex As Exception
                ' Any exception while executing the query or mapping a row discards the rows read
                ' so far; the error is reported through ReportError, quietly when silentMode is
                ' set, and Nothing is returned. Building the parameters happens before the Try, so
                ' it is not covered.
                ReportError("reading the LogItems from the v4 database", ex, silentMode)
                Return Nothing
            End Try
        End Using
    End Function


End Module
