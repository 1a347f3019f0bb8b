' Lists the active audio endpoints through NAudio, lets the user pick one by number, then loops
' forever sampling that device's peak meter. Each sample is scaled to a whole number and written
' to justgetmyvolume.txt beside the executable. The console shows only occasional readings.
Imports NAudio.CoreAudioApi
Module MainModule
    ''' <summary>
    ''' holt alle devices. gibt in array.
    ''' </summary>
    Sub Main()

        Dim devEnum As MMDeviceEnumerator = New MMDeviceEnumerator()
        Dim CurDevice As MMDevice
        Dim myDevices = New List(Of MMDevice)
        ' This variable is reused: first as a listing counter, then as the chosen index, then as
        ' the current level.
        Dim choosedDeviceNum As Integer = -1
        Dim filePath as String=My.Application.Info.DirectoryPath
        if not filePath.EndsWith("\") then filePath &="\"
        filePath &= "justgetmyvolume.txt"
        System.IO.File.Delete(filePath)

        For Each CurDevice In devEnum.EnumerateAudioEndPoints(DataFlow.All, DeviceState.Active)
            ' A device whose name read throws is skipped before the counter increments, so the
            ' printed numbers match positions in myDevices.
            Try
                Dim name As String = CurDevice.FriendlyName
                choosedDeviceNum += 1
                Console.WriteLine(choosedDeviceNum & ". " & name)
                myDevices.Add(CurDevice)
            Catch
            End Try
        Next

        If myDevices.Count > 0 Then
            Console.WriteLine("Please choose a device above that has the volume you want!")
            Console.WriteLine("just type the number of it and press ENTER.")
            choosedDeviceNum = -1
            While True
                ' Val returns 0 for non-numeric text, so such input selects device 0.
                choosedDeviceNum = Val(Console.ReadLine)
                If choosedDeviceNum < myDevices.Count AndAlso choosedDeviceNum >= 0 Then
                    Exit While
                End If
                Console.WriteLine("sorry, wrong number.")
            End While
            Dim myDevice = myDevices(choosedDeviceNum)
            Dim myStr = "you choosed: " & myDevice.FriendlyName
            Console.WriteLine(myStr)
            Console.Title = myStr

            Dim pronum = 0
            While True
                pronum += 1
                ' Int truncates, so a peak of 0.376 gives 37.
                choosedDeviceNum = Int(myDevice.AudioMeterInformation.MasterPeakValue * 100)
                ' pronum must reach 11, so every eleventh sample is printed.
                If pronum > 10 Then
                    Console.WriteLine(choosedDeviceNum)
                    pronum = 0
                End If
                Try
                    ' A failed write is ignored, and the next sample tries again.
                    IO.File.WriteAllText(filePath, choosedDeviceNum.ToString())
                Catch
                End Try
                System.Threading.Thread.Sleep(8)
                'sleep: Amount Of Cpu Usage / volume refresh ratio.
            End While
        End If

        ' This is reached only when no device was listed, because the sampling loop never exits.
        Console.WriteLine("Sorry, you got no sound devices. Press any key to exit.")
        Console.ReadKey()


    End Sub

End Module
