' Stand-in for the GaldeLio.MyriadCore6 library, which can't be had here: the log and media item
' types that the station database stand-in stores as JSON.
Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadCore6

    ''' <summary>Where a name matches a v4 log item type, its value is that v4 code.</summary>
    Public Enum MyriadItemTypes
        eAdvert = 4
        Advert = eAdvert
        eSong = 7
        eSplitAdvert = 14
        eSplitSong = 15
        HourStart = 98
        Video = 101
        IndependentMusic = 102
        Commercial = 103
        CGeneric = 104
        Ident = 105
        ContinuityBreak = 106
        Note = 107
    End Enum

    Public Enum LogItemChainTypeEnum
        eNone = 0
        None = eNone
        eAutoEndItem = 1
        eSweepSplitGroup = 2
        NewsFlash = 3
    End Enum

    <Flags>
    Public Enum LogItemFlagsEnum
        efNotDroppable = &H1
        efNotFadeable = &H2
        efAutoEnded = &H4
        efSongsScheduled = &H8
        efAdvertsScheduled = &H10
        efFastStart = &H20
        GridCreated = &H40
        efLocked = &H1000
        efHourEdited = &H4000
    End Enum

    <Flags>
    Public Enum LogItemStatusEnum
        Good = 1
        Bad = 2
        SoftDeleted = 4
        Dropped = 8
    End Enum

    Public Enum LogItemAbsoluteStartTypeEnum
        eAbsoluteStartSplitend = 2
    End Enum

    Public Enum MediaItemTypes
        Audio = 0
    End Enum

    <Flags>
    Public Enum MediaStatusFlags
        Deleted = 1
    End Enum

    Public Enum MediaFilePartFlags
        PreviewFile = 1
    End Enum

    Public Enum MediaTransferFormatEnum
        WAVM_192
    End Enum

    Public Class AttributeTypeInfo
        Public Enum AttributesTypeEnum
            Category
            eSongCategory
            eSongType
            eSongGender
            eSongEra
        End Enum
    End Class

    Public Class ItemAttribute
        Public Sub New(attributeId As Integer, attributeType As AttributeTypeInfo.AttributesTypeEnum, position As Integer, valueId As Integer)
            Me.AttributeId = attributeId
            Me.AttributeType = attributeType
            Me.Position = position
            Me.ValueId = valueId
        End Sub
        Public Property AttributeId As Integer
        Public Property AttributeType As AttributeTypeInfo.AttributesTypeEnum
        Public Property Position As Integer
        Public Property ValueId As Integer
    End Class

    Public Class NoteType
        Public Enum NotesTypeEnum
            StudioInstructions
            Webinfo
            DabInfo
        End Enum
    End Class

    Public Class ItemNote
        Public Sub New(text As String, noteType As NoteType.NotesTypeEnum)
            Me.Text = text
            Me.NoteType = noteType
        End Sub
        Public Property Text As String
        Public Property NoteType As NoteType.NotesTypeEnum
    End Class

    Public Class MediaVolumePoint
        Public Enum ReferenceEnum
            eFadeInStart
            eFadeInEnd
            eEarlyFadeStart
            eEarlyFadeEnd
        End Enum
        Public Enum PointTypeEnum
            eFixedTime
            eFixedTimeReverse
        End Enum
        Public Sub New(reference As ReferenceEnum, position As TimeSpan, level As Integer, pointType As PointTypeEnum, relative As Boolean)
            Me.Reference = reference
            Me.Position = position
            Me.Level = level
            Me.PointType = pointType
            Me.Relative = relative
        End Sub
        Public Property Reference As ReferenceEnum
        Public Property Position As TimeSpan
        Public Property Level As Integer
        Public Property PointType As PointTypeEnum
        Public Property Relative As Boolean
    End Class

    Public Class ArtistInfo
        Public Property ArtistId As Integer
        Public Property ArtistName As String
    End Class

    Public Class MediaMarker
        Public Property Start As TimeSpan
    End Class

    ''' <summary>A media item's record in the station database document; its audio lies beside the document.</summary>
    Public Class MediaItem
        Public Property MediaId As Integer
        Public Property ItemTitle As String
        Public Property ItemDescription As String
        Public Property FirstArtistName As String
        Public Property DisplayAs As String
        Public Property DisplayBy As String
        Public Property ItemType As MediaItemTypes
        Public Property ItemTypeOverride As MyriadItemTypes?
        Public Property Attributes As New List(Of ItemAttribute)
        Public Property ItemStatus As MediaStatusFlags
        Public Property FileName As String
        Public Property Extro As New MediaMarker
    End Class

    ''' <summary>A log position: the hour's sequence base and the item's index in that hour.</summary>
    Public Class LogItemSequence
        Public Sub New(sequenceBase As Integer, Optional index As Integer = 0)
            Me.SequenceBase = sequenceBase
            Me.Index = index
        End Sub
        Public ReadOnly Property SequenceBase As Integer
        Public ReadOnly Property Index As Integer
        Public ReadOnly Property SequenceBaseDateTimeUtc As DateTime
            Get
                Return GetUtcDateTimeFromSequenceBase(SequenceBase)
            End Get
        End Property

        ''' <summary>The UTC hour packed as Y*1000000+M*10000+D*100+H; a local time is turned into UTC first.</summary>
        Public Shared Function GetSequenceBaseFromUtcDateTime(value As DateTime) As Integer
            If value.Kind = DateTimeKind.Local Then value = value.ToUniversalTime()
            Return value.Year * 1000000 + value.Month * 10000 + value.Day * 100 + value.Hour
        End Function

        ''' <summary>The UTC hour that a sequence base packs; MinValue for 0, which holds no hour.</summary>
        Public Shared Function GetUtcDateTimeFromSequenceBase(sequenceBase As Integer) As DateTime
            If sequenceBase <= 0 Then Return DateTime.SpecifyKind(DateTime.MinValue, DateTimeKind.Utc)
            Return New DateTime(sequenceBase \ 1000000, (sequenceBase \ 10000) Mod 100, (sequenceBase \ 100) Mod 100,
                                sequenceBase Mod 100, 0, 0, DateTimeKind.Utc)
        End Function
    End Class

    Public Class LogItem

        Public Class EndTrigger
            Public Sub New(state As HardCoreClient6.HardwareLineStateEnum, lineNumber As Integer)
                Me.State = state
                Me.LineNumber = lineNumber
            End Sub
            Public Property State As HardCoreClient6.HardwareLineStateEnum
            Public Property LineNumber As Integer
        End Class

        Public Property SequenceBase As Integer
        Public Property ItemType As MyriadItemTypes
        Public Property ItemTitle As String = ""
        Public Property ItemTitleId As Integer
        Public Property ItemReference As String = ""
        Public Property ItemNumber As Integer
        Public Property ItemFlags As LogItemFlagsEnum
        Public Property ItemStatus As LogItemStatusEnum = LogItemStatusEnum.Good
        Public Property ChainType As LogItemChainTypeEnum
        Public Property MediaId As Integer
        <JsonIgnore>
        Public Property MediaItem As MediaItem
        Public Property ReferenceDateTimeUtc As DateTime
        Public Property EstimatedStartDateTimeUtc As DateTime
        Public Property PlayedDateTime As DateTime
        Public Property CreatedDateTime As DateTime
        Public Property ReferenceLength As TimeSpan
        Public Property ActualLength As TimeSpan
        Public Property ExtroOffset As TimeSpan
        Public Property ExtSchedulerReference As String = ""
        Public Property PlayingLocation As Integer
        Public Property HourMode As DbCoreShared.QaeModeEnum
        Public Property Artists As New List(Of ArtistInfo)
        Public Property Notes As New List(Of ItemNote)
        Public Property VolumePoints As New List(Of MediaVolumePoint)
        Public Property EndTriggers As New List(Of EndTrigger)
        Public Property ScheduledAttributes As New List(Of ItemAttribute)
        ''' <summary>Slots 1 to 6 of Information and InformationString; slot 0 is unused.</summary>
        Public Property InformationValues As Single() = New Single(6) {}
        Public Property InformationStrings As String() = {"", "", "", "", "", "", ""}

        Public Property Information(index As Integer) As Single
            Get
                Return InformationValues(index)
            End Get
            Set(value As Single)
                InformationValues(index) = value
            End Set
        End Property

        Public Property InformationString(index As Integer) As String
            Get
                Return InformationStrings(index)
            End Get
            Set(value As String)
                InformationStrings(index) = value
            End Set
        End Property

        <JsonIgnore>
        Public ReadOnly Property SequenceBaseDateTimeUtc As DateTime
            Get
                Return LogItemSequence.GetUtcDateTimeFromSequenceBase(SequenceBase)
            End Get
        End Property

        Public Sub AddArtist(artistId As Integer, artistName As String)
            Artists.Add(New ArtistInfo With {.ArtistId = artistId, .ArtistName = artistName})
        End Sub

        ''' <summary>Sets the first scheduled attribute of the type, replacing one already set.</summary>
        Public Sub SetFirstScheduledAttribute(attributeId As Integer, attributeType As AttributeTypeInfo.AttributesTypeEnum, valueId As Integer)
            ScheduledAttributes.RemoveAll(Function(a) a.AttributeType = attributeType AndAlso a.Position = 1)
            ScheduledAttributes.Add(New ItemAttribute(attributeId, attributeType, 1, valueId))
        End Sub

        Public Function Clone() As LogItem
            Dim copy = JsonConvert.DeserializeObject(Of LogItem)(JsonConvert.SerializeObject(Me))
            copy.MediaItem = MediaItem
            Return copy
        End Function

    End Class

    Public Class LogItems
        Inherits List(Of LogItem)
    End Class

    ''' <summary>The automatic hook's settings; its property names are a stored JSON format.</summary>
    Public Class AutoHookParams
        Public Enum SelectionModeEnum
            Sequential = 0
            Random = 1
        End Enum
        Public Property NumberItems As Long
        Public Property SelectionMode As SelectionModeEnum
        Public Property NumberHours As Long
        Public Property StartMediaId As Integer
        Public Property SeparatorMediaId As Integer
        Public Property EndMediaId As Integer
        Public Property AlternateMediaId As Integer
    End Class

    Public Class AiVoiceLinkParams
        Public Property UseManualScript As Boolean
        Public Property IsVoiceLink As Boolean
    End Class

    Public Class AiVoiceLinkSection
        Public Sub New(script As String)
            Me.Script = script
        End Sub
        Public Property Script As String
        Public Property VoiceReference As String = ""
    End Class

    ''' <summary>A voice link's params and sections, kept as JSON in the log item's InformationString(2).</summary>
    Public Class AiVoiceLinkItem
        Private Const SLOT As Integer = 2
        Public Sub New(logItem As LogItem)
            Dim stored = logItem.InformationString(SLOT)
            If stored.StartsWith("{") Then JsonConvert.PopulateObject(stored, Me)
            Params.IsVoiceLink = logItem.Information(3) <> 0
        End Sub
        Public Property Params As New AiVoiceLinkParams
        Public Property Sections As New List(Of AiVoiceLinkSection)
        Public Sub SetIntoLogItem(logItem As LogItem)
            logItem.InformationString(SLOT) = JsonConvert.SerializeObject(Me)
        End Sub
    End Class

End Namespace

Namespace GaldeLio.HardCoreClient6
    ''' <summary>Stand-in for GaldeLio.HardCoreClient6's hardware line states.</summary>
    Public Enum HardwareLineStateEnum
        Off
        Ringing
        Connected
        Configure
    End Enum
End Namespace
