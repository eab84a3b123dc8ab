Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.SmoothStream6

''' <summary>
''' The editor's main window: one media item's audio, the transforms that change it, and Save,
''' which writes it back to the item's file.
''' </summary>
Partial Class SmoothEditWindow

    ''' <summary>
    ''' Nothing in this class reads this property or AttributesStationId.
    ''' </summary>
    Public Property StationId As Integer
    Public Property AttributesStationId As Integer

    ''' <summary>
    ''' LoadSettingsAsync fills this from My.Settings, and the audio devices window is built with
    ''' it. It stays Nothing if LoadSettingsAsync has not run before that button is clicked.
    ''' </summary>
    Private _MediaDevices As MediaDevicesSettings
    ''' <summary>
    ''' OpenMediaAsync sets this even when the item turns out to be missing. Save uses it to look up
    ''' the item's file path again rather than keeping the path that was read at open.
    ''' </summary>
    Private _MediaId As Integer
    ''' <summary>
    ''' Nothing until a load succeeds. ShowAudio enables the transform and save buttons only while
    ''' this holds audio. Apply never replaces this object, so each transform works on this one
    ''' instance.
    ''' </summary>
    Private _Audio As SmoothEditAudio

    ' The values of each transform, kept from its last use.
    Private _MixPasteInputdB As Double = 0
    Private _MixPasteOutputdB As Double = 0
    Private _AmplifydB As Double = 3
    Private _NormalisedB As Double = -1
    Private _NormaliseDcBias As Boolean = True
    Private _RMSNormalisedB As Double = -18
    Private _VibratoPercent As Integer = 50
    Private _VibratoFrequency As Integer = 5
    Private _CompandThresholddB As Double = -20
    Private _CompandPercent As Integer = 50
    Private _CompandAttackMs As Integer = 10
    Private _DelayLevelPercent As Integer = 50
    Private _DelayRepeatLevelPercent As Integer = 30
    Private _DelayTimeMs As Integer = 250
    Private _FlangerLevelPercent As Integer = 50
    Private _FlangerRepeatLevelPercent As Integer = 50
    Private _FlangerTimeMs As Integer = 5
    Private _FlangerSweepDepth As Integer = 50
    Private _FlangerSweepLevel As Integer = 5
    Private _DeleteSilenceThresholddB As Double = -50
    Private _DeleteSilenceAttackMs As Integer = 100
    Private _DeleteSilenceReleaseMs As Integer = 100
    Private _StretchPreservePitch As Boolean = True
    Private _PitchShiftRate As Integer = 100

    ''' <summary>The media device settings from My.Settings, new ones when there are none.</summary>
    Public Function LoadSettingsAsync() As Task
        ' The settings object is created only when My.Settings has none. Later calls therefore
        ' pick up the same stored object. Nothing here saves My.Settings.
        If My.Settings.MediaDevices Is Nothing Then My.Settings.MediaDevices = New MediaDevicesSettings()
        _MediaDevices = My.Settings.MediaDevices
        Return Task.CompletedTask
    End Function

    ''' <summary>Reads the item and its audio; an item that can't be read is reported and the window stays empty.</summary>
    Public Async Function OpenMediaAsync(mediaId As Integer) As Task
        ' This is set before the item is checked, so a missing item still leaves the new id in
        ' place.
        _MediaId = mediaId
        Dim media = My.Application.MyriadDatabase.Media
        Dim item = media.ReadItem(mediaId, False)
        If item Is Nothing Then
            Debug.ReportError($"opening media item {mediaId}", "there is no such item", False)
            Return
        End If
        Title = $"Media Editor - {mediaId}: {item.ItemTitle}"
        ItemTitleText.Text = item.ItemTitle
        ' Save reads this same Full location again through _MediaId.
        Dim audioFile = media.ReadItemLocation(mediaId, DataLocations.LocationTypeEnum.Full, False)
        Try
            ' Task.Run keeps the load off the UI thread. The Await resumes on the window's
            ' context, so ShowAudio can touch the controls. When Load throws, _Audio keeps its
            ' previous value, which is Nothing on a first open, and the window then shows "No
            ' audio".
            _Audio = Await Task.Run(Function() SmoothEditAudio.Load(audioFile))
        Catch ex As Exception
            Debug.ReportError($"reading the audio '{audioFile}'", ex, False)
        End Try
        ShowAudio()
    End Function

    Private Sub ShowAudio()
        ' The length is written as hours, minutes, seconds and milliseconds. For example, 185.25
        ' seconds shows as "00:03:05.250", followed by the sample rate and the channel count.
        AudioText.Text = If(_Audio Is Nothing, "No audio",
            $"{_Audio.Length:hh\:mm\:ss\.fff}, {_Audio.SampleRate} Hz, {_Audio.Channels.Count} channels")
        TransformButtons.IsEnabled = _Audio IsNot Nothing
        SaveButton.IsEnabled = _Audio IsNot Nothing
    End Sub

    Private Function NewTransformWindow() As SmoothEditTransformWindow
        Return New SmoothEditTransformWindow With {.Owner = Me}
    End Function

    ''' <summary>
    ''' Each button handler sends its change through here. A failure is reported without the silent
    ''' flag, and ShowAudio still runs so that the text and buttons match the audio as it now
    ''' stands.
    ''' </summary>
    Private Sub Apply(transform As Action(Of SmoothEditAudio))
        Try
            transform(_Audio)
        Catch ex As Exception
            Debug.ReportError("changing the audio", ex, False)
        End Try
        ShowAudio()
    End Sub

    Private Sub MixPasteButton_Click(sender As Object, e As RoutedEventArgs) Handles MixPasteButton.Click
        ' The clipboard is read before the dialog opens. Decoding happens inside the lambda, where
        ' the argument is evaluated before MixPaste is called. A stream that can't be decoded is
        ' therefore reported by Apply, and MixPaste never runs.
        Dim clipboardAudio = Clipboard.GetAudioStream()
        If clipboardAudio Is Nothing Then
            MessageBox.Show("There is no audio on the clipboard to mix in.", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If
        ' Each handler opens a new dialog owned by this window and passes it the fields holding
        ' the last-used values. The lambda reads those fields only when Apply runs it, which is
        ' after the dialog has closed. So the values left in the fields are both what the audio
        ' gets and what the next dialog starts from.
        If NewTransformWindow().MixPaste(_MixPasteInputdB, _MixPasteOutputdB) Then
            Apply(Sub(a) a.MixPaste(SmoothEditAudio.Load(clipboardAudio), _MixPasteInputdB, _MixPasteOutputdB))
        End If
    End Sub

    Private Sub AmplifyButton_Click(sender As Object, e As RoutedEventArgs) Handles AmplifyButton.Click
        If NewTransformWindow().Amplify(_AmplifydB) Then Apply(Sub(a) a.Amplify(_AmplifydB))
    End Sub

    Private Sub NormaliseButton_Click(sender As Object, e As RoutedEventArgs) Handles NormaliseButton.Click
        If NewTransformWindow().Normalise(_NormalisedB, _NormaliseDcBias) Then Apply(Sub(a) a.Normalise(_NormalisedB, _NormaliseDcBias))
    End Sub

    Private Sub RMSNormaliseButton_Click(sender As Object, e As RoutedEventArgs) Handles RMSNormaliseButton.Click
        If NewTransformWindow().RMSNormalise(_RMSNormalisedB) Then Apply(Sub(a) a.RMSNormalise(_RMSNormalisedB))
    End Sub

    Private Sub VibratoButton_Click(sender As Object, e As RoutedEventArgs) Handles VibratoButton.Click
        If NewTransformWindow().Vibrato(_VibratoPercent, _VibratoFrequency) Then Apply(Sub(a) a.Vibrato(_VibratoPercent, _VibratoFrequency))
    End Sub

    Private Sub CompandButton_Click(sender As Object, e As RoutedEventArgs) Handles CompressButton.Click, ExpandButton.Click
        ' Compress and Expand share this handler and its fields, so both start from the same last
        ' threshold, percent and attack. doCompress is True only when the sender is
        ' CompressButton.
        Dim doCompress = sender Is CompressButton
        If NewTransformWindow().Compand(_CompandThresholddB, _CompandPercent, _CompandAttackMs, doCompress) Then
            Apply(Sub(a) a.Compand(_CompandThresholddB, _CompandPercent, _CompandAttackMs, doCompress))
        End If
    End Sub

    Private Sub DelayButton_Click(sender As Object, e As RoutedEventArgs) Handles DelayButton.Click
        If NewTransformWindow().Delay(_DelayLevelPercent, _DelayRepeatLevelPercent, _DelayTimeMs) Then
            Apply(Sub(a) a.Delay(_DelayLevelPercent, _DelayRepeatLevelPercent, _DelayTimeMs))
        End If
    End Sub

    Private Sub FlangerButton_Click(sender As Object, e As RoutedEventArgs) Handles FlangerButton.Click
        If NewTransformWindow().Flanger(_FlangerLevelPercent, _FlangerRepeatLevelPercent, _FlangerTimeMs, _FlangerSweepDepth, _FlangerSweepLevel) Then
            Apply(Sub(a) a.Flanger(_FlangerLevelPercent, _FlangerRepeatLevelPercent, _FlangerTimeMs, _FlangerSweepDepth, _FlangerSweepLevel))
        End If
    End Sub

    Private Sub DeleteSilenceButton_Click(sender As Object, e As RoutedEventArgs) Handles DeleteSilenceButton.Click
        If NewTransformWindow().DeleteSilence(_DeleteSilenceThresholddB, _DeleteSilenceAttackMs, _DeleteSilenceReleaseMs) Then
            Apply(Sub(a) a.DeleteSilence(_DeleteSilenceThresholddB, _DeleteSilenceAttackMs, _DeleteSilenceReleaseMs))
        End If
    End Sub

    Private Sub StretchButton_Click(sender As Object, e As RoutedEventArgs) Handles StretchButton.Click
        ' newLength starts at the current length. The lambda captures the local variable itself,
        ' not its value at this point, so whatever length it holds after the dialog is the one
        ' applied.
        Dim newLength = _Audio.Length
        If NewTransformWindow().Stretch(_Audio.Length, newLength, _StretchPreservePitch) Then
            Apply(Sub(a) a.Stretch(newLength, _StretchPreservePitch))
        End If
    End Sub

    Private Sub PitchShiftButton_Click(sender As Object, e As RoutedEventArgs) Handles PitchShiftButton.Click
        If NewTransformWindow().PitchShift(_PitchShiftRate) Then Apply(Sub(a) a.PitchShift(_PitchShiftRate))
    End Sub

    ''' <summary>Writes the audio back to the item's file.</summary>
    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs) Handles SaveButton.Click
        ' A failed save is reported, and the audio stays in memory with the button still enabled,
        ' so Save can be tried again.
        Try
            _Audio.Save(My.Application.MyriadDatabase.Media.ReadItemLocation(_MediaId, DataLocations.LocationTypeEnum.Full, False))
        Catch ex As Exception
            Debug.ReportError($"saving the audio of media item {_MediaId}", ex, False)
        End Try
    End Sub

    Private Sub AudioDevicesButton_Click(sender As Object, e As RoutedEventArgs) Handles AudioDevicesButton.Click
        ' The settings window is given the same object held in _MediaDevices.
        Dim settingsWindow As New SmoothEditSettingsWindow(_MediaDevices) With {.Owner = Me}
        settingsWindow.ShowDialog()
    End Sub

    Private Sub CommandsButton_Click(sender As Object, e As RoutedEventArgs) Handles CommandsButton.Click
        My.Application.DisplayAvailableMacroCommands()
    End Sub

End Class
