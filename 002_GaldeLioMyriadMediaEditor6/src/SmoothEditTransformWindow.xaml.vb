' Collects the settings for one audio transform in a modal WPF dialog. TransformType selects which
' transform the dialog is for. Each public function follows the same steps: it sets TransformType,
' copies its ByRef arguments into change-notifying properties and calls ShowDialog. If ShowDialog
' returns True, it copies the edited properties back into the arguments and returns True;
' otherwise it leaves them as they were and returns False. On Loaded the window takes its title
' from TransformType and shows only the matching panel, so TransformType has to be set before the
' window is shown, and every function does this first.
Imports System.ComponentModel
Imports System.Windows

Public Class SmoothEditTransformWindow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Built with this window as its argument and told about OK and Cancel clicks; no other code in
    ''' this class reads it.
    ''' </summary>
    Private ReadOnly _WindowWatcher As New GaldeLio.Common6.Metrics.WindowWatcher(Me)

#Region "Common Stuff"
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged for the given name. Every setter passes NameOf(...), so renaming a
    ''' property keeps the reported name in step.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' The watcher is notified before DialogResult is set. Setting DialogResult to True on a window
    ''' shown with ShowDialog closes it and makes ShowDialog return True, which is the only case
    ''' where the public functions copy edited values back.
    ''' </summary>
    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        _WindowWatcher.UserClickedOk()
        DialogResult = True
    End Sub

    ''' <summary>
    ''' Only reports the click to the watcher and leaves DialogResult unset. Any close without
    ''' DialogResult True sends the calling function down its False branch, with its ByRef arguments
    ''' unchanged.
    ''' </summary>
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        _WindowWatcher.UserClickedCancel()
    End Sub

    ''' <summary>
    ''' Titles the window with the TransformType's description and shows that function's panel
    ''' alone (Normalise's for RMSNormalise too).
    ''' </summary>
    Private Sub SmoothEditTransformWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The title comes from a GaldeLio.Common6 helper given the current enum value; Compand is
        ' the only member with a Description attribute ("Compress/Expand").
        Title = GaldeLio.Common6.EnumFunctions.EnumDescription(TransformType)
        ' Maps each transform to its panel, and RMSNormalise reuses NormalisePanel. Every enum
        ' member needs an entry here, or the lookup below throws KeyNotFoundException when the
        ' window loads.
        Dim panels As New Dictionary(Of TransformTypeEnum, FrameworkElement) From {
            {TransformTypeEnum.MixPaste, MixPastePanel}, {TransformTypeEnum.Amplify, AmplifyPanel},
            {TransformTypeEnum.Normalise, NormalisePanel}, {TransformTypeEnum.RMSNormalise, NormalisePanel},
            {TransformTypeEnum.Vibrato, VibratoPanel}, {TransformTypeEnum.Compand, CompandPanel},
            {TransformTypeEnum.Delay, DelayPanel}, {TransformTypeEnum.Flanger, FlangerPanel},
            {TransformTypeEnum.DeleteSilence, DeleteSilencePanel}, {TransformTypeEnum.TimeStretch, TimeStretchPanel},
            {TransformTypeEnum.PitchShift, PitchShiftPanel}}
        ' NormalisePanel is visited twice because two entries hold it, but both visits reach the
        ' same verdict. For example, with TransformType = RMSNormalise, panels(RMSNormalise) Is
        ' NormalisePanel, so it is made Visible both times and every other panel is Collapsed and
        ' takes no layout space.
        For Each panel In panels.Values
            panel.Visibility = If(panel Is panels(TransformType), Visibility.Visible, Visibility.Collapsed)
        Next
    End Sub

    ''' <summary>
    ''' Defaults to MixPaste, the enum's first member with value 0, if no function has set it.
    ''' </summary>
    Private _TransformType As TransformTypeEnum
    Public Property TransformType As TransformTypeEnum
        Get
            Return _TransformType
        End Get
        Set(value As TransformTypeEnum)
            ' Skipping unchanged values keeps PropertyChanged from firing for no-op assignments;
            ' every setter in the class follows this pattern.
            If _TransformType.Equals(value) Then Return
            _TransformType = value
            NotifyPropertyChanged(NameOf(TransformType))
        End Set
    End Property

#End Region


#Region "Public Interface"
    'Get and set values that can be changed on this form before showing
    Public Enum TransformTypeEnum
        ''' <summary>
        ''' Member order fixes the numeric values, so MixPaste (0) is the default for an unset
        ''' TransformType.
        ''' </summary>
        MixPaste
        Amplify
        Normalise
        RMSNormalise
        Vibrato
        <Description("Compress/Expand")>
        Compand
        Delay
        Flanger
        DeleteSilence
        TimeStretch
        PitchShift
    End Enum

#End Region

    ''' <summary>
    ''' Pattern shared by all the functions below: seed properties, show the window modally, copy
    ''' back only on True, then close. A WPF window cannot be shown again once closed, so each
    ''' instance serves a single one of these calls.
    ''' </summary>
    Public Shadows Function MixPaste(ByRef inputdB As Double, ByRef outputdB As Double) As Boolean
        TransformType = TransformTypeEnum.MixPaste
        MixPasteInputdB = inputdB
        MixPasteOutputdB = outputdB
        ' ShowDialog blocks until the window closes and returns a Nullable(Of Boolean). VB's If
        ' treats Nothing the same as False, so only an explicit True takes the copy-back branch.
        If ShowDialog Then
            inputdB = MixPasteInputdB
            outputdB = MixPasteOutputdB
            Close()
            Return True
        Else
            Close()
            Return False
        End If
    End Function

    Private _MixPasteInputdB As Double
    Public Property MixPasteInputdB As Double
        Get
            Return _MixPasteInputdB
        End Get
        Set(value As Double)
            ' Double.Equals treats NaN as equal to NaN, unlike the = operator, so assigning NaN
            ' twice raises PropertyChanged only once.
            If _MixPasteInputdB.Equals(value) Then Return
            _MixPasteInputdB = value
            NotifyPropertyChanged(NameOf(MixPasteInputdB))
        End Set
    End Property

    Private _MixPasteOutputdB As Double
    Public Property MixPasteOutputdB As Double
        Get
            Return _MixPasteOutputdB
        End Get
        Set(value As Double)
            If _MixPasteOutputdB.Equals(value) Then Return
            _MixPasteOutputdB = value
            NotifyPropertyChanged(NameOf(MixPasteOutputdB))
        End Set
    End Property

    ''' <summary>
    ''' Seeds through the property so listeners are notified, but reads the result from the backing
    ''' field; both hold the same value.
    ''' </summary>
    Public Shadows Function Amplify(ByRef valuedB As Double) As Boolean
        TransformType = TransformTypeEnum.Amplify
        AmplifydB = valuedB
        If ShowDialog Then
            valuedB = _AmplifydB
            Close()
            Return True
        Else
            Close()
            Return False
        End If
    End Function

    Private _AmplifydB As Double
    Public Property AmplifydB As Double
        Get
            Return _AmplifydB
        End Get
        Set(value As Double)
            If _AmplifydB.Equals(value) Then Return
            _AmplifydB = value
            NotifyPropertyChanged(NameOf(AmplifydB))
        End Set
    End Property

    ''' <summary>
    ''' NormaliseShowDcBias separates the two callers of the shared panel: it is True here and False
    ''' in RMSNormalise. Only this function seeds and returns the DC bias flag.
    ''' </summary>
    Public Shadows Function Normalise(ByRef valuedB As Double, ByRef adjustDcBias As Boolean) As Boolean
        TransformType = TransformTypeEnum.Normalise
        NormalisedB = valuedB
        NormaliseDcBias = adjustDcBias
        NormaliseShowDcBias = True
        If ShowDialog Then
            valuedB = _NormalisedB
            adjustDcBias = _NormaliseDcBias
            Close()
            Return True
        Else
            Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Has no DC bias argument, so NormaliseDcBias keeps whatever value it already had and is not
    ''' returned.
    ''' </summary>
    Public Shadows Function RMSNormalise(ByRef valuedB As Double) As Boolean
        TransformType = TransformTypeEnum.RMSNormalise
        NormalisedB = valuedB
        NormaliseShowDcBias = False
        If ShowDialog Then
            valuedB = _NormalisedB
            Close()
            Return True
        Else
            Close()
            Return False
        End If
    End Function

    Private _NormalisedB As Double
    Public Property NormalisedB As Double
        Get
            Return _NormalisedB
        End Get
        Set(value As Double)
            If _NormalisedB.Equals(value) Then Return
            _NormalisedB = value
            NotifyPropertyChanged(NameOf(NormalisedB))
        End Set
    End Property

    ''' <summary>
    ''' Set only by Normalise and RMSNormalise to tell their shared panel apart; it is never copied
    ''' out to a caller.
    ''' </summary>
    Private _NormaliseShowDcBias As Boolean
    Public Property NormaliseShowDcBias As Boolean
        Get
            Return _NormaliseShowDcBias
        End Get
        Set(value As Boolean)
            If _NormaliseShowDcBias.Equals(value) Then Return
            _NormaliseShowDcBias = value
            NotifyPropertyChanged(NameOf(NormaliseShowDcBias))
        End Set
    End Property

    Private _NormaliseDcBias As Boolean
    Public Property NormaliseDcBias As Boolean
        Get
            Return _NormaliseDcBias
        End Get
        Set(value As Boolean)
            If _NormaliseDcBias.Equals(value) Then Return
            _NormaliseDcBias = value
            NotifyPropertyChanged(NameOf(NormaliseDcBias))
        End Set
    End Property

    ''' <summary>
    ''' Percent and frequency are whole numbers here; the window itself does no range check on them.
    ''' </summary>
    Public Shadows Function Vibrato(ByRef percent As Integer, ByRef frequency As Integer) As Boolean
        TransformType = TransformTypeEnum.Vibrato
        VibratoPercent = percent
        VibratoFrequency = frequency
        If ShowDialog Then
            percent = _VibratoPercent
            frequency = _VibratoFrequency
            Close()
            Return True
        Else
            Close()
            Return False
        End If
    End Function

    Private _VibratoPercent As Integer
    Public Property VibratoPercent As Integer
        Get
            Return _VibratoPercent
        End Get
        Set(value As Integer)
            If _VibratoPercent.Equals(value) Then Return
            _VibratoPercent = value
            NotifyPropertyChanged(NameOf(VibratoPercent))
        End Set
    End Property

    Private _VibratoFrequency As Integer
    Public Property VibratoFrequency As Integer
        Get
            Return _VibratoFrequency
        End Get
        Set(value As Integer)
            If _VibratoFrequency.Equals(value) Then Return
            _VibratoFrequency = value
            NotifyPropertyChanged(NameOf(VibratoFrequency))
        End Set
    End Property

    ''' <summary>
    ''' Sets both vibrato values through their setters, so PropertyChanged is raised. They reach the
    ''' caller only if OK is clicked afterwards.
    ''' </summary>
    Private Sub VibratoDalekPresetButton_Click(sender As Object, e As RoutedEventArgs) Handles VibratoDalekPresetButton.Click
        VibratoFrequency = 30
        VibratoPercent = 100
    End Sub

    ''' <summary>
    ''' doCompress is ByVal and input only. It sets CompandCompressMode for the panel but is never
    ''' written back, while the Compress* properties carry the threshold, percent and attack both
    ''' ways.
    ''' </summary>
    Public Shadows Function Compand(ByRef thresholddB As Double, ByRef percent As Integer, ByRef attackMs As Integer, doCompress As Boolean) As Boolean
        TransformType = TransformTypeEnum.Compand
        CompressThresholddB = thresholddB
        CompressPercent = percent
        CompressAttackMs = attackMs
        CompandCompressMode = doCompress
        If ShowDialog Then
            thresholddB = CompressThresholddB
            percent = CompressPercent
            attackMs = CompressAttackMs
            Close()
            Return True
        Else
            Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Seeded only by Compand and never copied out.
    ''' </summary>
    Private _CompandCompressMode As Boolean
    Public Property CompandCompressMode As Boolean
        Get
            Return _CompandCompressMode
        End Get
        Set(value As Boolean)
            If _CompandCompressMode.Equals(value) Then Return
            _CompandCompressMode = value
            NotifyPropertyChanged(NameOf(CompandCompressMode))
        End Set
    End Property

    Private _CompressThresholddB As Double
    Public Property CompressThresholddB As Double
        Get
            Return _CompressThresholddB
        End Get
        Set(value As Double)
            If _CompressThresholddB.Equals(value) Then Return
            _CompressThresholddB = value
            NotifyPropertyChanged(NameOf(CompressThresholddB))
        End Set
    End Property

    Private _CompressPercent As Integer
    Public Property CompressPercent As Integer
        Get
            Return _CompressPercent
        End Get
        Set(value As Integer)
            If _CompressPercent.Equals(value) Then Return
            _CompressPercent = value
            NotifyPropertyChanged(NameOf(CompressPercent))
        End Set
    End Property

    Private _CompressAttackMs As Integer
    Public Property CompressAttackMs As Integer
        Get
            Return _CompressAttackMs
        End Get
        Set(value As Integer)
            If _CompressAttackMs.Equals(value) Then Return
            _CompressAttackMs = value
            NotifyPropertyChanged(NameOf(CompressAttackMs))
        End Set
    End Property

    ''' <summary>
    ''' Three integer settings round-trip unchanged unless the user edits them and clicks OK.
    ''' </summary>
    Public Shadows Function Delay(ByRef levelPercent As Integer, ByRef repeatLevelPercent As Integer, ByRef timeMs As Integer) As Boolean
        TransformType = TransformTypeEnum.Delay
        DelayLevelPercent = levelPercent
        DelayRepeatLevelPercent = repeatLevelPercent
        DelayTimeMs = timeMs
        If ShowDialog Then
            levelPercent = DelayLevelPercent
            repeatLevelPercent = DelayRepeatLevelPercent
            timeMs = DelayTimeMs
            Close()
            Return True
        Else
            Close()
            Return False
        End If
    End Function

    Private _DelayLevelPercent As Integer
    Public Property DelayLevelPercent As Integer
        Get
            Return _DelayLevelPercent
        End Get
        Set(value As Integer)
            If _DelayLevelPercent.Equals(value) Then Return
            _DelayLevelPercent = value
            NotifyPropertyChanged(NameOf(DelayLevelPercent))
        End Set
    End Property

    Private _DelayRepeatLevelPercent As Integer
    Public Property DelayRepeatLevelPercent As Integer
        Get
            Return _DelayRepeatLevelPercent
        End Get
        Set(value As Integer)
            If _DelayRepeatLevelPercent.Equals(value) Then Return
            _DelayRepeatLevelPercent = value
            NotifyPropertyChanged(NameOf(DelayRepeatLevelPercent))
        End Set
    End Property

    Private _DelayTimeMs As Integer
    Public Property DelayTimeMs As Integer
        Get
            Return _DelayTimeMs
        End Get
        Set(value As Integer)
            If _DelayTimeMs.Equals(value) Then Return
            _DelayTimeMs = value
            NotifyPropertyChanged(NameOf(DelayTimeMs))
        End Set
    End Property

    ''' <summary>
    ''' The caller's timeMs is stored in FlangerDelayRate and read back from it; the other four
    ''' arguments map one-to-one onto Flanger* properties.
    ''' </summary>
    Public Shadows Function Flanger(ByRef levelPercent As Integer, ByRef repeatLevelPercent As Integer, ByRef timeMs As Integer,
                                    ByRef sweepDepth As Integer, ByRef sweepLevel As Integer) As Boolean
        TransformType = TransformTypeEnum.Flanger
        FlangerLevelPercent = levelPercent
        FlangerRepeatLevelPercent = repeatLevelPercent
        FlangerDelayRate = timeMs
        FlangerSweepDepth = sweepDepth
        FlangerSweepLevel = sweepLevel
        If ShowDialog Then
            levelPercent = FlangerLevelPercent
            repeatLevelPercent = FlangerRepeatLevelPercent
            timeMs = FlangerDelayRate
            sweepDepth = FlangerSweepDepth
            sweepLevel = FlangerSweepLevel
            Close()
            Return True
        Else
            Close()
            Return False
        End If
    End Function

    Private _FlangerLevelPercent As Integer
    Public Property FlangerLevelPercent As Integer
        Get
            Return _FlangerLevelPercent
        End Get
        Set(value As Integer)
            If _FlangerLevelPercent.Equals(value) Then Return
            _FlangerLevelPercent = value
            NotifyPropertyChanged(NameOf(FlangerLevelPercent))
        End Set
    End Property

    Private _FlangerRepeatLevelPercent As Integer
    Public Property FlangerRepeatLevelPercent As Integer
        Get
            Return _FlangerRepeatLevelPercent
        End Get
        Set(value As Integer)
            If _FlangerRepeatLevelPercent.Equals(value) Then Return
            _FlangerRepeatLevelPercent = value
            NotifyPropertyChanged(NameOf(FlangerRepeatLevelPercent))
        End Set
    End Property

    ''' <summary>
    ''' Holds the value passed as timeMs to Flanger, despite the property name.
    ''' </summary>
    Private _FlangerDelayRate As Integer
    Public Property FlangerDelayRate As Integer
        Get
            Return _FlangerDelayRate
        End Get
        Set(value As Integer)
            If _FlangerDelayRate.Equals(value) Then Return
            _FlangerDelayRate = value
            NotifyPropertyChanged(NameOf(FlangerDelayRate))
        End Set
    End Property

    Private _FlangerSweepDepth As Integer
    Public Property FlangerSweepDepth As Integer
        Get
            Return _FlangerSweepDepth
        End Get
        Set(value As Integer)
            If _FlangerSweepDepth.Equals(value) Then Return
            _FlangerSweepDepth = value
            NotifyPropertyChanged(NameOf(FlangerSweepDepth))
        End Set
    End Property

    Private _FlangerSweepLevel As Integer
    Public Property FlangerSweepLevel As Integer
        Get
            Return _FlangerSweepLevel
        End Get
        Set(value As Integer)
            If _FlangerSweepLevel.Equals(value) Then Return
            _FlangerSweepLevel = value
            NotifyPropertyChanged(NameOf(FlangerSweepLevel))
        End Set
    End Property

    ''' <summary>
    ''' The threshold argument is held in DeleteSilenceThresholddB; the attack and release times are
    ''' whole milliseconds.
    ''' </summary>
    Public Shadows Function DeleteSilence(ByRef threshold As Double, ByRef attackMs As Integer, ByRef releaseMs As Integer) As Boolean
        TransformType = TransformTypeEnum.DeleteSilence
        DeleteSilenceThresholddB = threshold
        DeleteSilenceAttackMs = attackMs
        DeleteSilenceReleaseMs = releaseMs
        If ShowDialog Then
            threshold = DeleteSilenceThresholddB
            attackMs = DeleteSilenceAttackMs
            releaseMs = DeleteSilenceReleaseMs
            Close()
            Return True
        Else
            Close()
            Return False
        End If
    End Function

    Private _DeleteSilenceThresholddB As Double
    Public Property DeleteSilenceThresholddB As Double
        Get
            Return _DeleteSilenceThresholddB
        End Get
        Set(value As Double)
            If _DeleteSilenceThresholddB.Equals(value) Then Return
            _DeleteSilenceThresholddB = value
            NotifyPropertyChanged(NameOf(DeleteSilenceThresholddB))
        End Set
    End Property

    Private _DeleteSilenceAttackMs As Integer
    Public Property DeleteSilenceAttackMs As Integer
        Get
            Return _DeleteSilenceAttackMs
        End Get
        Set(value As Integer)
            If _DeleteSilenceAttackMs.Equals(value) Then Return
            _DeleteSilenceAttackMs = value
            NotifyPropertyChanged(NameOf(DeleteSilenceAttackMs))
        End Set
    End Property

    Private _DeleteSilenceReleaseMs As Integer
    Public Property DeleteSilenceReleaseMs As Integer
        Get
            Return _DeleteSilenceReleaseMs
        End Get
        Set(value As Integer)
            If _DeleteSilenceReleaseMs.Equals(value) Then Return
            _DeleteSilenceReleaseMs = value
            NotifyPropertyChanged(NameOf(DeleteSilenceReleaseMs))
        End Set
    End Property

    ''' <summary>
    ''' Uses TransformType TimeStretch even though the function is named Stretch. originalLength is
    ''' ByVal and only seeds StretchOriginalLength; just newLength and preservePitch are copied back
    ''' on OK.
    ''' </summary>
    Public Shadows Function Stretch(originalLength As TimeSpan,
                                    ByRef newLength As TimeSpan, ByRef preservePitch As Boolean) As Boolean
        TransformType = TransformTypeEnum.TimeStretch
        StretchOriginalLength = originalLength
        StretchNewLength = newLength
        StretchPreservePitch = preservePitch
        If ShowDialog Then
            newLength = StretchNewLength
            preservePitch = StretchPreservePitch
            Close()
            Return True
        Else
            Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Set on every Stretch call but never returned to the caller. TimeSpan.Equals compares ticks,
    ''' so equal durations built in different ways count as unchanged.
    ''' </summary>
    Private _StretchOriginalLength As TimeSpan
    Public Property StretchOriginalLength As TimeSpan
        Get
            Return _StretchOriginalLength
        End Get
        Set(value As TimeSpan)
            If _StretchOriginalLength.Equals(value) Then Return
            _StretchOriginalLength = value
            NotifyPropertyChanged(NameOf(StretchOriginalLength))
        End Set
    End Property

    Private _StretchNewLength As TimeSpan
    Public Property StretchNewLength As TimeSpan
        Get
            Return _StretchNewLength
        End Get
        Set(value As TimeSpan)
            If _StretchNewLength.Equals(value) Then Return
            _StretchNewLength = value
            NotifyPropertyChanged(NameOf(StretchNewLength))
        End Set
    End Property

    Private _StretchPreservePitch As Boolean
    Public Property StretchPreservePitch As Boolean
        Get
            Return _StretchPreservePitch
        End Get
        Set(value As Boolean)
            If _StretchPreservePitch.Equals(value) Then Return
            _StretchPreservePitch = value
            NotifyPropertyChanged(NameOf(StretchPreservePitch))
        End Set
    End Property

    ''' <summary>
    ''' A single integer rate round-trips; the window does no range check on it.
    ''' </summary>
    Public Shadows Function PitchShift(ByRef rate As Integer) As Boolean
        TransformType = TransformTypeEnum.PitchShift
        PitchShiftRate = rate
        If ShowDialog Then
            rate = PitchShiftRate
            Close()
            Return True
        Else
            Close()
            Return False
        End If
    End Function

    Private _PitchShiftRate As Integer
    Public Property PitchShiftRate As Integer
        Get
            Return _PitchShiftRate
        End Get
        Set(value As Integer)
            If _PitchShiftRate.Equals(value) Then Return
            _PitchShiftRate = value
            NotifyPropertyChanged(NameOf(PitchShiftRate))
        End Set
    End Property

End Class
