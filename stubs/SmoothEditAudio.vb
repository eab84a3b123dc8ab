' Stand-in for the GaldeLio.SmoothStream6 audio engine, which can't be had here: it edits 16-bit
' PCM WAV audio in memory, each transform in its plainest honest form, and saves it.
Namespace GaldeLio.SmoothStream6

    Public Class SmoothEditAudio

        ''' <summary>One array of samples (-1 to 1) a channel.</summary>
        Public Property Channels As New List(Of Single())
        Public Property SampleRate As Integer

        Public ReadOnly Property SampleCount As Integer
            Get
                Return If(Channels.Count = 0, 0, Channels(0).Length)
            End Get
        End Property

        Public ReadOnly Property Length As TimeSpan
            Get
                Return TimeSpan.FromSeconds(SampleCount / SampleRate)
            End Get
        End Property

#Region "WAV files"

        Public Shared Function Load(fileName As String) As SmoothEditAudio
            Using stream = File.OpenRead(fileName)
                Return Load(stream)
            End Using
        End Function

        ''' <summary>Reads a 16-bit PCM WAV; throws InvalidDataException for anything else.</summary>
        Public Shared Function Load(stream As Stream) As SmoothEditAudio
            Using reader As New BinaryReader(stream, Text.Encoding.ASCII, True)
                If New String(reader.ReadChars(4)) <> "RIFF" Then Throw New InvalidDataException("Not a RIFF file")
                reader.ReadInt32()
                If New String(reader.ReadChars(4)) <> "WAVE" Then Throw New InvalidDataException("Not a WAVE file")
                Dim channelCount = 0, bits = 0
                Dim audio As New SmoothEditAudio
                Do
                    Dim chunk = New String(reader.ReadChars(4))
                    Dim size = reader.ReadInt32()
                    If chunk = "fmt " Then
                        Dim format = reader.ReadInt16()
                        channelCount = reader.ReadInt16()
                        audio.SampleRate = reader.ReadInt32()
                        reader.ReadBytes(6)
                        bits = reader.ReadInt16()
                        reader.ReadBytes(size - 16)
                        If format <> 1 OrElse bits <> 16 Then Throw New InvalidDataException("Only 16-bit PCM audio can be edited")
                    ElseIf chunk = "data" Then
                        If channelCount = 0 Then Throw New InvalidDataException("The data comes before its format")
                        Dim count = size \ (2 * channelCount)
                        For c = 1 To channelCount
                            audio.Channels.Add(New Single(count - 1) {})
                        Next
                        For i = 0 To count - 1
                            For c = 0 To channelCount - 1
                                audio.Channels(c)(i) = reader.ReadInt16() / 32768.0F
                            Next
                        Next
                        Return audio
                    Else
                        reader.ReadBytes(size + (size And 1))
                    End If
                Loop
            End Using
        End Function

        ''' <summary>Writes the audio as a 16-bit PCM WAV, clipping samples beyond full scale.</summary>
        Public Sub Save(fileName As String)
            Dim dataSize = SampleCount * Channels.Count * 2
            Using writer As New BinaryWriter(File.Create(fileName))
                writer.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
                writer.Write(36 + dataSize)
                writer.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
                writer.Write(16)
                writer.Write(CShort(1))
                writer.Write(CShort(Channels.Count))
                writer.Write(SampleRate)
                writer.Write(SampleRate * Channels.Count * 2)
                writer.Write(CShort(Channels.Count * 2))
                writer.Write(CShort(16))
                writer.Write(Text.Encoding.ASCII.GetBytes("data"))
                writer.Write(dataSize)
                For i = 0 To SampleCount - 1
                    For Each channel In Channels
                        writer.Write(CShort(Math.Max(-32768, Math.Min(32767, Math.Round(channel(i) * 32768.0)))))
                    Next
                Next
            End Using
        End Sub

#End Region

#Region "Helpers"

        Private Shared Function Gain(dB As Double) As Double
            Return Math.Pow(10, dB / 20)
        End Function

        Private Function Samples(milliseconds As Double) As Integer
            Return CInt(Math.Round(milliseconds * SampleRate / 1000))
        End Function

        ''' <summary>The channel's sample at a fractional position, linearly interpolated; 0 outside it.</summary>
        Private Shared Function SampleAt(channel As Single(), position As Double) As Double
            If position < 0 OrElse position > channel.Length - 1 Then Return 0
            Dim index = CInt(Math.Floor(position))
            If index = channel.Length - 1 Then Return channel(index)
            Dim fraction = position - index
            Return channel(index) * (1 - fraction) + channel(index + 1) * fraction
        End Function

        Private Sub Scale(factor As Double)
            For Each channel In Channels
                For i = 0 To channel.Length - 1
                    channel(i) = CSng(channel(i) * factor)
                Next
            Next
        End Sub

        ''' <summary>Each channel read through a delay that varies with time, in samples.</summary>
        Private Sub ModulatedDelay(delayAt As Func(Of Integer, Double), dryLevel As Double, wetLevel As Double, feedback As Double)
            For c = 0 To Channels.Count - 1
                Dim source = Channels(c)
                Dim wet = New Double(source.Length - 1) {}
                Dim result = New Single(source.Length - 1) {}
                For i = 0 To source.Length - 1
                    Dim position = i - delayAt(i)
                    Dim echo = If(position >= 0, SampleAt(wet, position), 0)
                    wet(i) = SampleAt(source, position) + feedback * echo
                    result(i) = CSng(dryLevel * source(i) + wetLevel * wet(i))
                Next
                Channels(c) = result
            Next
        End Sub

        Private Shared Function SampleAt(channel As Double(), position As Double) As Double
            Dim index = CInt(Math.Floor(position))
            If index < 0 OrElse index >= channel.Length Then Return 0
            Return channel(index)
        End Function

        ''' <summary>Each channel resampled to the given number of samples, linearly interpolated.</summary>
        Private Sub Resample(newCount As Integer)
            Dim ratio = If(newCount > 1, (SampleCount - 1) / (newCount - 1), 0)
            For c = 0 To Channels.Count - 1
                Dim source = Channels(c)
                Dim result = New Single(newCount - 1) {}
                For i = 0 To newCount - 1
                    result(i) = CSng(SampleAt(source, i * ratio))
                Next
                Channels(c) = result
            Next
        End Sub

        ''' <summary>
        ''' Each channel brought to the given number of samples by overlap-add of Hann-windowed frames,
        ''' so that the pitch stays. Each frame is taken from within SEARCH samples of its place in the
        ''' source, where it best matches what the output already holds (compared at every fourth
        ''' sample), so that the waveform carries on in phase.
        ''' </summary>
        Private Sub OverlapAdd(newCount As Integer)
            Const FRAME As Integer = 2048
            Const HOP As Integer = FRAME \ 2
            Const SEARCH As Integer = HOP \ 4
            Dim analysisHop = CDbl(HOP) * SampleCount / Math.Max(1, newCount)
            Dim window = Enumerable.Range(0, FRAME).Select(Function(n) 0.5 - 0.5 * Math.Cos(2 * Math.PI * n / FRAME)).ToArray()
            Dim sums = Channels.Select(Function(channel) New Double(newCount + FRAME) {}).ToList()
            Dim weight = New Double(newCount + FRAME) {}
            Dim frameIndex = 0
            Do While frameIndex * HOP < newCount
                Dim target = frameIndex * HOP
                Dim nominal = CInt(Math.Round(frameIndex * analysisHop))
                Dim start = nominal
                Dim bestScore = Double.MinValue
                Dim reach = If(frameIndex = 0, 0, SEARCH)
                For offset = Math.Max(-reach, -nominal) To reach
                    Dim score = 0.0, energy = 0.0
                    For c = 0 To Channels.Count - 1
                        Dim source = Channels(c), sum = sums(c)
                        For n = 0 To Math.Min(FRAME - HOP, source.Length - nominal - offset) - 1 Step 4
                            Dim value = source(nominal + offset + n) * window(n)
                            score += value * sum(target + n)
                            energy += value * value
                        Next
                    Next
                    score /= Math.Sqrt(energy + 0.000000001)
                    If score > bestScore Then
                        bestScore = score
                        start = nominal + offset
                    End If
                Next
                For c = 0 To Channels.Count - 1
                    Dim source = Channels(c)
                    For n = 0 To FRAME - 1
                        sums(c)(target + n) += If(start + n < source.Length, source(start + n), 0) * window(n)
                    Next
                Next
                For n = 0 To FRAME - 1
                    weight(target + n) += window(n)
                Next
                frameIndex += 1
            Loop
            For c = 0 To Channels.Count - 1
                Dim sum = sums(c)
                Channels(c) = Enumerable.Range(0, newCount).Select(Function(i) CSng(If(weight(i) > 0, sum(i) / weight(i), 0))).ToArray()
            Next
        End Sub

#End Region

#Region "Transforms"

        ''' <summary>Mixes the other audio in from the start: this audio at the output gain, the other at the input gain.</summary>
        Public Sub MixPaste(other As SmoothEditAudio, inputdB As Double, outputdB As Double)
            If other.SampleRate <> SampleRate Then other.Resample(CInt(CLng(other.SampleCount) * SampleRate \ other.SampleRate))
            Dim inGain = Gain(inputdB), outGain = Gain(outputdB)
            For c = 0 To Channels.Count - 1
                Dim channel = Channels(c)
                Dim pasted = other.Channels(Math.Min(c, other.Channels.Count - 1))
                For i = 0 To channel.Length - 1
                    channel(i) = CSng(outGain * channel(i) + If(i < pasted.Length, inGain * pasted(i), 0))
                Next
            Next
        End Sub

        Public Sub Amplify(dB As Double)
            Scale(Gain(dB))
        End Sub

        ''' <summary>Scales the peak to the level, after removing each channel's DC offset when asked.</summary>
        Public Sub Normalise(dB As Double, removeDcBias As Boolean)
            If removeDcBias Then
                For Each channel In Channels
                    Dim mean = If(channel.Length = 0, 0, channel.Average())
                    For i = 0 To channel.Length - 1
                        channel(i) = CSng(channel(i) - mean)
                    Next
                Next
            End If
            Dim peak = Channels.SelectMany(Function(c) c).Select(Function(s) Math.Abs(s)).DefaultIfEmpty(0).Max()
            If peak > 0 Then Scale(Gain(dB) / peak)
        End Sub

        ''' <summary>Scales the RMS level to the level.</summary>
        Public Sub RMSNormalise(dB As Double)
            Dim all = Channels.SelectMany(Function(c) c).ToList()
            If all.Count = 0 Then Return
            Dim rms = Math.Sqrt(all.Average(Function(s) CDbl(s) * s))
            If rms > 0 Then Scale(Gain(dB) / rms)
        End Sub

        ''' <summary>A delay swung by a sine at the frequency (Hz), up to percent of 10 ms.</summary>
        Public Sub Vibrato(percent As Integer, frequency As Integer)
            Dim depth = Samples(10 * percent / 100.0)
            ModulatedDelay(Function(i) depth * (1 + Math.Sin(2 * Math.PI * frequency * i / SampleRate)) / 2, 0, 1, 0)
        End Sub

        ''' <summary>
        ''' Compress: the level above the threshold is cut by percent. Expand: the level below it is
        ''' pushed down by percent. The level follows the signal with the attack time.
        ''' </summary>
        Public Sub Compand(thresholddB As Double, percent As Integer, attackMs As Integer, compress As Boolean)
            Dim follow = 1 - Math.Exp(-1 / Math.Max(1, Samples(attackMs)))
            Dim ratio = percent / 100.0
            Dim envelope = 0.0
            For i = 0 To SampleCount - 1
                Dim index = i
                Dim peak = Channels.Max(Function(c) Math.Abs(c(index)))
                envelope += (peak - envelope) * follow
                Dim leveldB = 20 * Math.Log10(Math.Max(envelope, 0.000001))
                Dim changedB = 0.0
                If compress AndAlso leveldB > thresholddB Then changedB = -(leveldB - thresholddB) * ratio
                If Not compress AndAlso leveldB < thresholddB Then changedB = -(thresholddB - leveldB) * ratio
                Dim factor = Gain(changedB)
                For Each channel In Channels
                    channel(i) = CSng(channel(i) * factor)
                Next
            Next
        End Sub

        ''' <summary>Echoes every timeMs: the first at levelPercent, each next one at repeatLevelPercent of the last.</summary>
        Public Sub Delay(levelPercent As Integer, repeatLevelPercent As Integer, timeMs As Integer)
            Dim delaySamples = Math.Max(1, Samples(timeMs))
            ModulatedDelay(Function(i) delaySamples, 1, levelPercent / 100.0, repeatLevelPercent / 100.0)
        End Sub

        ''' <summary>
        ''' A delay of timeMs swept by sweepDepth percent at sweepLevel tenths of a hertz, mixed in
        ''' at levelPercent with repeatLevelPercent fed back.
        ''' </summary>
        Public Sub Flanger(levelPercent As Integer, repeatLevelPercent As Integer, timeMs As Integer, sweepDepth As Integer, sweepLevel As Integer)
            Dim baseDelay = Math.Max(1, Samples(timeMs))
            Dim depth = sweepDepth / 100.0
            Dim rate = sweepLevel / 10.0
            ModulatedDelay(Function(i) baseDelay * (1 + depth * Math.Sin(2 * Math.PI * rate * i / SampleRate)), 1,
                           levelPercent / 100.0, repeatLevelPercent / 100.0)
        End Sub

        ''' <summary>
        ''' Drops quiet stretches (below the threshold) longer than attack plus release, keeping the
        ''' release after the sound before them and the attack before the sound after them.
        ''' </summary>
        Public Sub DeleteSilence(thresholddB As Double, attackMs As Integer, releaseMs As Integer)
            Dim threshold = Gain(thresholddB)
            Dim attack = Samples(attackMs), release = Samples(releaseMs)
            Dim keep As New List(Of Integer)
            Dim i = 0
            Do While i < SampleCount
                Dim quietEnd = i
                Do While quietEnd < SampleCount AndAlso Channels.All(Function(c) Math.Abs(c(quietEnd)) < threshold)
                    quietEnd += 1
                Loop
                If quietEnd - i > attack + release Then
                    keep.AddRange(Enumerable.Range(i, release))
                    keep.AddRange(Enumerable.Range(quietEnd - attack, attack))
                Else
                    keep.AddRange(Enumerable.Range(i, quietEnd - i))
                End If
                If quietEnd < SampleCount Then keep.Add(quietEnd)
                i = quietEnd + 1
            Loop
            For c = 0 To Channels.Count - 1
                Dim source = Channels(c)
                Channels(c) = keep.Select(Function(k) source(k)).ToArray()
            Next
        End Sub

        ''' <summary>Brings the audio to the new length: resampled, or by overlap-add when the pitch is kept.</summary>
        Public Sub Stretch(newLength As TimeSpan, preservePitch As Boolean)
            Dim newCount = CInt(Math.Round(newLength.TotalSeconds * SampleRate))
            If newCount <= 0 OrElse SampleCount = 0 Then Return
            If preservePitch Then OverlapAdd(newCount) Else Resample(newCount)
        End Sub

        ''' <summary>Raises the pitch by rate percent (100 keeps it): resampled by the rate, then brought back to its length.</summary>
        Public Sub PitchShift(rate As Integer)
            If rate <= 0 OrElse SampleCount = 0 Then Return
            Dim count = SampleCount
            Resample(Math.Max(2, CInt(CLng(count) * 100 \ rate)))
            OverlapAdd(count)
        End Sub

#End Region

    End Class

End Namespace
