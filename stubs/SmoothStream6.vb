' Stand-in for the GaldeLio.SmoothStream6 audio library, which can't be had here. No audio devices
' are attached to a stand-in, so the device lists hold none.
Imports GaldeLio.Common6
Imports GaldeLio.SmoothStream6.Smx6

Namespace GaldeLio.SmoothStream6

    Public Enum MediaDeviceTypeEnum
        Play
    End Enum

    Public Class PlayerDeviceInfo
        Public Sub New(deviceType As MediaDeviceTypeEnum, device As SmxDeviceInfo, channelOffset As Integer, name As String, waveDeviceId As Integer)
            Me.DeviceType = deviceType
            Me.Device = device
            Me.ChannelOffset = channelOffset
            Me.Name = name
            Me.WaveDeviceId = waveDeviceId
        End Sub
        Public ReadOnly Property DeviceType As MediaDeviceTypeEnum
        Public ReadOnly Property Device As SmxDeviceInfo
        Public ReadOnly Property ChannelOffset As Integer
        Public ReadOnly Property Name As String
        Public ReadOnly Property WaveDeviceId As Integer
        Public ReadOnly Property Uid As String
            Get
                Return Device.Id
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Module SmoothStreamMethods

        Public Sub InitialiseSmxLibrary()
            Append("SmoothStream: initialised with no audio devices attached")
        End Sub

        Public Function GetAllPlaybackDevices(deviceType As MediaDeviceTypeEnum) As List(Of PlayerDeviceInfo)
            Return SmxDeviceEnumerator.PlaybackDevices.Select(Function(d) New PlayerDeviceInfo(deviceType, d, 0, d.Name, d.WaveDeviceId)).ToList()
        End Function

    End Module

End Namespace

Namespace GaldeLio.SmoothStream6.Smx6

    Public Class Smx
        Public Enum DeviceTypeEnum
            Play
            Capture
        End Enum
    End Class

    Public Class SmxDeviceInfo
        Public Sub New(id As String, name As String, deviceType As Smx.DeviceTypeEnum, channels As Integer, waveDeviceId As Integer, index As Integer)
            Me.Id = id
            Me.Name = name
            Me.DeviceType = deviceType
            Me.Channels = channels
            Me.WaveDeviceId = waveDeviceId
            Me.Index = index
        End Sub
        Public ReadOnly Property Id As String
        Public ReadOnly Property Name As String
        Public ReadOnly Property DeviceType As Smx.DeviceTypeEnum
        Public ReadOnly Property Channels As Integer
        Public ReadOnly Property WaveDeviceId As Integer
        Public ReadOnly Property Index As Integer
    End Class

    ''' <summary>The attached devices: none are attached to this stand-in.</summary>
    Public Class SmxDeviceEnumerator
        Public Shared ReadOnly Property CaptureDevices As New List(Of SmxDeviceInfo)
        Public Shared ReadOnly Property PlaybackDevices As New List(Of SmxDeviceInfo)
    End Class

End Namespace
