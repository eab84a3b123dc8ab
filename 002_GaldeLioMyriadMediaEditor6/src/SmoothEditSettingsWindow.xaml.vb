' A settings dialog for choosing the edit playback device and the recording capture device. The
' constructor builds the playback device list, with a default entry first, and stores it in
' AllowedAudioDevices. SetupOtherMediaDevices then fills OtherMediaDevices with an Edit row, which
' uses that list, and a Record row, which uses a capture device list. Each row starts from the UID
' currently saved in the MediaDevicesSettings. On OK, each row's DeviceUid is copied back into
' those settings, the settings are saved, and the dialog returns True.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.SmoothStream6

Partial Class SmoothEditSettingsWindow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' One selectable row: the caption, the chosen UID and the devices the row may pick from.
    ''' </summary>
    Public Class OtherMediaDevice
        Public Property DeviceType As OtherDeviceTypeEnum
        Public Property Caption As String
        Public Property DeviceUid As String
        Public Property AllowedAudioDevices As List(Of PlayerDeviceInfo)
        Private Sub New()
        End Sub

        Public Sub New(deviceType As OtherDeviceTypeEnum)
            Me.DeviceType = deviceType
        End Sub
        Public Enum OtherDeviceTypeEnum
            Record
            Edit
        End Enum
    End Class

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _MediaDevices As MediaDevicesSettings

    ''' <summary>
    ''' Told which of OK or Cancel the user clicked.
    ''' </summary>
    Private ReadOnly _WindowWatcher = New Common6.Metrics.WindowWatcher(Me)

    Private _AllowedAudioDevices As List(Of PlayerDeviceInfo)
    Private Sub SetupOtherMediaDevices()
        ' Clearing first means a repeated call rebuilds the two rows instead of adding duplicates.
        ' With no settings object, the collection is left empty.
        _OtherMediaDevices.Clear()
        If _MediaDevices Is Nothing Then Exit Sub
        Dim recordingDevices As New List(Of PlayerDeviceInfo)
        For Each sdi In Smx6.SmxDeviceEnumerator.CaptureDevices
            recordingDevices.Add(New PlayerDeviceInfo(MediaDeviceTypeEnum.Play, sdi, 0, sdi.Name, sdi.WaveDeviceId))
        Next
        ' A synthetic default entry with an empty id and a wave id of -1, inserted at index 0 so
        ' it is listed first.
        Dim defaultDevice As New Smx6.SmxDeviceInfo("", "Default recording device", Smx6.Smx.DeviceTypeEnum.Capture, 1, -1, -1)
        recordingDevices.Insert(0, New PlayerDeviceInfo(MediaDeviceTypeEnum.Play, defaultDevice, 0, defaultDevice.Name, -1))
        ' The Edit row reads AllowedAudioDevices, so the constructor must set that property before
        ' calling this method.
        _OtherMediaDevices.Add(New OtherMediaDevice(OtherMediaDevice.OtherDeviceTypeEnum.Edit) _
                                   With {.Caption = "Edit Audio Device", .DeviceUid = _MediaDevices.EditAudioUid,
                                   .AllowedAudioDevices = AllowedAudioDevices})
        _OtherMediaDevices.Add(New OtherMediaDevice(OtherMediaDevice.OtherDeviceTypeEnum.Record) _
                                   With {.Caption = "Recording Audio Device", .DeviceUid = _MediaDevices.RecordAudioUid,
                                   .AllowedAudioDevices = recordingDevices})
    End Sub

    Sub New(mediaDevices As MediaDevicesSettings)

        ' This call is required by the designer.
        InitializeComponent()

        ' The default entry is prepended here too, so index 0 of the playback list is always the
        ' default device.
        Dim playbackDevices = SmoothStreamMethods.GetAllPlaybackDevices(MediaDeviceTypeEnum.Play)
        Dim defaultDevice As New Smx6.SmxDeviceInfo("", "Default playback device", Smx6.Smx.DeviceTypeEnum.Play, 1, -1, -1)
        playbackDevices.Insert(0, New PlayerDeviceInfo(MediaDeviceTypeEnum.Play, defaultDevice, 0, defaultDevice.Name, -1))
        AllowedAudioDevices = playbackDevices

        _MediaDevices = mediaDevices
        SetupOtherMediaDevices()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        ' Each row is mapped back by its DeviceType. If the settings object was Nothing, the
        ' collection is empty and nothing is assigned.
        With _MediaDevices
            For Each mdi As OtherMediaDevice In _OtherMediaDevices
                Select Case mdi.DeviceType
                    Case OtherMediaDevice.OtherDeviceTypeEnum.Record
                        .RecordAudioUid = mdi.DeviceUid
                    Case OtherMediaDevice.OtherDeviceTypeEnum.Edit
                        .EditAudioUid = mdi.DeviceUid
                End Select
            Next
        End With
        ' Any exception from saving is swallowed, so the dialog still closes with True.
        Try
            My.Settings.Save()
        Catch ex As Exception

        End Try
        _WindowWatcher.UserClickedOk()
        DialogResult = True
    End Sub 'cmdOK_Click


    ''' <summary>
    ''' Only the watcher is informed; _MediaDevices is not changed on cancel.
    ''' </summary>
    Private Sub cancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        _WindowWatcher.UserClickedCancel()
    End Sub 'cancelButton_Click


    Public Property AllowedAudioDevices As List(Of PlayerDeviceInfo)
        Get
            Return _AllowedAudioDevices
        End Get
        Set(value As List(Of PlayerDeviceInfo))
            ' List Equals compares references, so a change is raised only when a different list
            ' instance is assigned.
            If _AllowedAudioDevices Is Nothing OrElse Not _AllowedAudioDevices.Equals(value) Then
                _AllowedAudioDevices = value
                NotifyPropertyChanged("AllowedAudioDevices")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Created at declaration, so the collection already exists when the constructor calls
    ''' SetupOtherMediaDevices.
    ''' </summary>
    Private _OtherMediaDevices = New ObservableCollection(Of OtherMediaDevice)

    Public Property OtherMediaDevices() As ObservableCollection(Of OtherMediaDevice)
        Get
            Return _OtherMediaDevices
        End Get
        Set(value As ObservableCollection(Of OtherMediaDevice))
            If _OtherMediaDevices Is Nothing OrElse Not _OtherMediaDevices.Equals(value) Then
                _OtherMediaDevices = value
                NotifyPropertyChanged("OtherMediaDevices")
            End If
        End Set
    End Property

End Class
