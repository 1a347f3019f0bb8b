Imports System.IO
Imports NAudio.Wave
Imports Xunit

' Runs the built program as its users do: devices in a temp folder, answers on standard
' input, output read with bounded waits. One class, so the tests never share the level file at once.
Public Class ProgramTests
    ''' <summary>
    ''' The program is started from this folder, and its level file is looked for here too, so every
    ''' test reads the same level file.
    ''' </summary>
    Private Shared ReadOnly exeFolder As String = AppDomain.CurrentDomain.BaseDirectory
    Private Shared ReadOnly levelFile As String = Path.Combine(exeFolder, "justgetmyvolume.txt")
    Private Const Prompt As String = "just type the number of it and press ENTER."

    ' A device of constant level: samples alternate between +amplitude and -amplitude.
    Private Shared Sub WriteDevice(folder As String, name As String, amplitude As Single)
        ' 8000 Hz mono float with 800 samples is 0.1 s of sound, looped. A peak window is 8000 \
        ' 100 = 80 samples, and signs alternate, so every window's absolute peak equals the
        ' amplitude: Speakers always reads 0.25.
        Using writer As New WaveFileWriter(Path.Combine(folder, name & ".wav"), WaveFormat.CreateIeeeFloatWaveFormat(8000, 1))
            For i = 1 To 800
                writer.WriteSample(If(i Mod 2 = 0, amplitude, -amplitude))
            Next
        End Using
    End Sub

    Private Shared Function NewFolder() As String
        ' A random name gives each test its own devices folder, which Run deletes afterwards.
        Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ' Headset at 0.5 and Speakers at 0.25, written out of name order.
    Private Shared Function NewDevices() As String
        Dim folder = NewFolder()
        ' The enumerator sorts names ordinally, so Headset becomes device 0 and Speakers device 1
        ' whatever the order the files were written in.
        WriteDevice(folder, "Speakers", 0.25F)
        WriteDevice(folder, "Headset", 0.5F)
        Return folder
    End Function

    Private Shared Function Start(devices As String) As Process
        Dim info As New ProcessStartInfo(Path.Combine(exeFolder, "JustGetMyVolume.exe")) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        ' The child process's MMDeviceEnumerator reads this variable to find its devices.
        info.EnvironmentVariables("AUDIO_DEVICES") = devices
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    Private Shared Function ReadLine(program As Process) As String
        ' The bounded wait turns a hung program into a failed test. The result is Nothing once the
        ' program's output has closed.
        Dim line = program.StandardOutput.ReadLineAsync()
        Assert.True(line.Wait(20000), "no output in time")
        Return line.Result
    End Function

    ' Returns the lines before the expected one.
    Private Shared Function ReadUntil(program As Process, expected As String) As List(Of String)
        Dim before As New List(Of String)
        Dim line = ReadLine(program)
        ' At end of output the line is Nothing, which differs from any non-empty expected text.
        ' The loop then runs once more, and NotNull fails the test instead of looping for ever.
        While line <> expected
            Assert.NotNull(line)
            before.Add(line)
            line = ReadLine(program)
        End While
        Return before
    End Function

    ' Runs each job in a new process over the same devices.
    Private Shared Sub Run(devices As String, ParamArray jobs As Action(Of Process)())
        Try
            For Each job In jobs
                Dim program = Start(devices)
                Try
                    job(program)
                Finally
                    ' A job may leave the program waiting for input, so it is killed. Each job
                    ' still gets a fresh process.
                    If Not program.HasExited Then program.Kill()
                End Try
            Next
        Finally
            ' Runs even when a job's assertion throws, so the temp devices do not pile up.
            Directory.Delete(devices, True)
        End Try
    End Sub

    <Fact>
    Public Sub ListsReadableDevicesInNameOrderWithoutGaps()
        Dim devices = NewDevices()
        ' Broken sorts first by name, but opening its header throws in FriendlyName. The program
        ' must skip it and still number the readable devices 0 and 1.
        File.WriteAllText(Path.Combine(devices, "Broken.wav"), "no wav")
        Run(devices, Sub(program)
                         Assert.Equal({"0. Headset", "1. Speakers"},
                                      ReadUntil(program, "Please choose a device above that has the volume you want!"))
                     End Sub)
    End Sub

    <Fact>
    Public Sub RefusesWrongNumbersAndTakesNonNumericAsDeviceZero()
        Run(NewDevices(), Sub(program)
                              ReadUntil(program, Prompt)
                              ' With two devices only 0 and 1 are valid, so 2 is refused and the
                              ' prompt waits for another answer.
                              program.StandardInput.WriteLine("2")
                              Assert.Equal("sorry, wrong number.", ReadLine(program))
                              program.StandardInput.WriteLine("1")
                              Assert.Equal("you choosed: Speakers", ReadLine(program))
                          End Sub,
                          Sub(program)
                              ReadUntil(program, Prompt)
                              ' Runs in a new process, so it is the first answer that process
                              ' gets.
                              program.StandardInput.WriteLine("loud")
                              Assert.Equal("you choosed: Headset", ReadLine(program))
                          End Sub)
    End Sub

    <Fact>
    Public Sub WritesAndPrintsTheChosenDevicesLevel()
        ' A stale value makes sure the program itself removes the old file before it prompts.
        File.WriteAllText(levelFile, "99")
        Run(NewDevices(), Sub(program)
                              ReadUntil(program, Prompt)
                              Assert.False(File.Exists(levelFile), "the old level file stays")
                              program.StandardInput.WriteLine("1")
                              ReadUntil(program, "you choosed: Speakers")
                              ' A peak of 0.25 is printed as 25.
                              Assert.Equal("25", ReadLine(program))
                              ' The program rewrites the file all the time: wait for a whole write.
                              Dim level = ""
                              Dim deadline = Date.Now.AddSeconds(20)
                              ' A read can land between the program emptying and refilling the
                              ' file, so it retries until the text is non-empty or 20 s pass.
                              While level = "" AndAlso Date.Now < deadline
                                  level = File.ReadAllText(levelFile)
                              End While
                              Assert.Equal("25", level)
                          End Sub)
    End Sub

    <Fact>
    Public Sub WithoutDevicesSaysSoAndEndsOnAKey()
        ' Mono's console does not block ReadKey on redirected input, so the key goes in first.
        Run(NewFolder(), Sub(program)
                             program.StandardInput.WriteLine("x")
                             Assert.Equal("Sorry, you got no sound devices. Press any key to exit.", ReadLine(program))
                             ' The program must exit on the key it was already given, within the
                             ' same 20 s bound.
                             Assert.True(program.WaitForExit(20000), "still waiting after a key")
                         End Sub)
    End Sub
End Class
