' Stand-in for the Windows audio devices that NAudio.CoreAudioApi reads (they need COM and
' Windows' audio endpoints). Each *.wav file of the folder that AUDIO_DEVICES names is an
' active endpoint, and its level is read from the file as if it had played since enumeration.
Imports System.IO
Imports NAudio.Wave

Namespace NAudio.CoreAudioApi

    Public Enum DataFlow
        All = 2
    End Enum

    Public Enum DeviceState
        Active = 1
    End Enum

    Public Class MMDeviceEnumerator
        ' Every file is an active endpoint of both flows, so the arguments let all of them through.
        Public Function EnumerateAudioEndPoints(dataFlow As DataFlow, stateMask As DeviceState) As List(Of MMDevice)
            Dim devices As New List(Of MMDevice)
            Dim folder = Environment.GetEnvironmentVariable("AUDIO_DEVICES")
            If String.IsNullOrEmpty(folder) OrElse Not Directory.Exists(folder) Then Return devices
            Dim files = Directory.GetFiles(folder, "*.wav")
            Array.Sort(files, StringComparer.Ordinal)
            Dim enumerated = Stopwatch.StartNew()
            For Each file In files
                devices.Add(New MMDevice(file, enumerated))
            Next
            Return devices
        End Function
    End Class

    Public Class MMDevice
        Private ReadOnly path As String

        Friend Sub New(path As String, enumerated As Stopwatch)
            Me.path = path
            AudioMeterInformation = New AudioMeterInformation(path, enumerated)
        End Sub

        ' Opens the header first, so a file that is no readable WAV throws here.
        Public ReadOnly Property FriendlyName As String
            Get
                Using New WaveFileReader(path)
                End Using
                Return IO.Path.GetFileNameWithoutExtension(path)
            End Get
        End Property

        Public ReadOnly Property AudioMeterInformation As AudioMeterInformation
    End Class

    Public Class AudioMeterInformation
        Private ReadOnly path As String
        Private ReadOnly enumerated As Stopwatch
        Private samples As Single()
        Private rate, channels As Integer

        Friend Sub New(path As String, enumerated As Stopwatch)
            Me.path = path
            Me.enumerated = enumerated
        End Sub

        ' The highest absolute sample over the last 10 ms played, the file starting over at its end.
        Public ReadOnly Property MasterPeakValue As Single
            Get
                If samples Is Nothing Then Decode()
                If samples.Length = 0 Then Return 0
                Dim window = Math.Min(samples.Length, Math.Max(1, rate \ 100) * channels)
                Dim played = CLng(enumerated.Elapsed.TotalSeconds * rate) * channels
                Dim peak As Single = 0
                For i = played - window To played - 1
                    peak = Math.Max(peak, Math.Abs(samples(CInt((i Mod samples.Length + samples.Length) Mod samples.Length))))
                Next
                Return peak
            End Get
        End Property

        ' Reads the whole file once, so a reading does no file work.
        Private Sub Decode()
            Using reader As New WaveFileReader(path)
                rate = reader.WaveFormat.SampleRate
                channels = reader.WaveFormat.Channels
                Dim provider = reader.ToSampleProvider()
                Dim all As New List(Of Single)
                Dim buffer(rate * channels - 1) As Single
                Dim read = provider.Read(buffer, 0, buffer.Length)
                While read > 0
                    all.AddRange(buffer.Take(read))
                    read = provider.Read(buffer, 0, buffer.Length)
                End While
                samples = all.ToArray()
            End Using
        End Sub
    End Class

End Namespace
