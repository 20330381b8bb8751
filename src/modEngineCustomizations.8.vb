Imports System.Text
Imports DataservTetraCOMM

Partial Module modEngineCustomizations

    ' Open for whatever customization needs to be done in response to a TetraComm event
    Public Async Sub DoCustomTetraCommEvent(ByVal sender As Object, ByVal e As CommEventRequestedEventArgs)

        ' When a new comm event is requested, process it with one of the methods provided
        Dim buff As StringBuilder = e.Log
        Select Case e.RequestedTetraMode
            Case CommEventRequestedEventArgs.TetraMode.IPC3
                'CommsBridge, comm event requested, serial
                StartReadingIPC3([Global].Configuration.ConfigurationDataPath + e.IPC3File, e.PortName)

            Case CommEventRequestedEventArgs.TetraMode.LitePort
                StartReadingLiteport([Global].Configuration.ConfigurationDataPath + "G5_Members.xml", e.PortName)

            Case CommEventRequestedEventArgs.TetraMode.XModem
                ShutDownIPC3Comms()
                Threading.Thread.Sleep(1000) 'Wait a moment for the Litport to stop spitting out data

                Dim binaryData As Byte() = IO.File.ReadAllBytes(e.BinaryFilePath)
                Dim downloadResult As XModemDownloadResult = Nothing
                downloadResult = Await PerformXMODEMDownload(binaryData, e.TimeoutSeconds, e.MenuOptions, e.PortName)
                ' The download catches its own errors, so Done is set even when it failed; a
                ' ReadAllBytes error above skips this line.
                e.Done = True

            Case CommEventRequestedEventArgs.TetraMode.SendIPC3Command
                ' For this mode e.PortName holds the command text, not a port name, and " " is
                ' passed as the separator to GetBytesFromString.
                Dim command As Byte() = TetraGlobals.GetBytesFromString(e.PortName, " ")
                IPC3Messager.SendMessage(command, True)
        End Select

    End Sub

    Public Structure SytanixSaltilloUnitInformation
        Public SerialNumber As String
        Public ModelNumber As String

        Public ProcessStatus As String
        Public CanRuntest As Boolean
    End Structure

    Public Async Function PerformXMODEMDownload(bytes As Byte(), TimeoutSeconds As Integer, MenuOptions() As String, Optional ForcePort As String = "") As Task(Of XModemDownloadResult)

        'Ensures neither the XModemDownloader nor the IPC3Messager are using the comm port we're about to use
        If XModemDownloader IsNot Nothing Then
            ShutDownXMODEM()
            Threading.Thread.Sleep(500)
        End If

        If IPC3Messager IsNot Nothing Then
            ShutDownIPC3Comms()
            Threading.Thread.Sleep(500)
        End If

        Dim downloadResult As XModemDownloadResult = Nothing
        Dim selectedPort As String = ""
        ' An empty ForcePort uses the configured number, e.g. 3 gives "COM3".
        If ForcePort = "" Then
            selectedPort = "COM" + AllBeltadorEnvironmentItems("XMODEMPortNumber").ToString
        Else
            selectedPort = ForcePort
        End If

        'You are the only one using it now... just in case.
        XModemDownloader = New BeltadorTetraCOMM.XModemDownloader(selectedPort)
        AddHandler XModemDownloader.Timeout, Sub()
                                                 AllBeltadorLog.AddLogItem("XMODEM Download Timed Out", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                                             End Sub
        AllBeltadorLog.AddLogItem("XMODEM Port Opened at " & selectedPort, LogItem.DataservEvents.Checkpoint, LogLevel.Info)

        Dim token As New Threading.CancellationTokenSource()

        'Set the XModemDownloader to automatically stop running if it runs over this time
        token.CancelAfter(TimeSpan.FromSeconds(TimeoutSeconds))

        Dim buff As StringBuilder = Nothing
        Try
            'Sends the file to the connected Litport and keeps the download's log in buff
            downloadResult = Await Task.Run(Function() XModemDownloader.DownloadFile(bytes, token.Token, MenuOptions), token.Token)
            buff = downloadResult.Logger

        Catch ex As Exception
            AllBeltadorLog.AddLogItem("PM Download Failed", LogItem.DataservEvents.FileOperationFailed, ex.Message, ex.StackTrace, LogLevel.Info)

        Finally
            ' Runs on success, error or cancel, so the port is always closed for the next user.
            ShutDownXMODEM()
        End Try

        Return downloadResult

    End Function

    Public Delegate Function EnumWindowProc(ByVal hWnd As IntPtr, ByVal parameter As IntPtr) As Boolean

End Module
