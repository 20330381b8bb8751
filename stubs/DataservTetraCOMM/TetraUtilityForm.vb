' Stand-in for the maker's DataservTetraCOMM library (not available): the Tetra utility window, which asks the engine to start Tetra serial work through CommEventRequested.
Namespace Global.DataservTetraCOMM.Forms

    ''' <summary>
    ''' Lets the user pick a Tetra mode, a port and its file or command, and raises
    ''' CommEventRequested with them; the handler's log is shown below.
    ''' </summary>
    Public Class TetraUtilityForm
        Inherits Form

        Public Event CommEventRequested(sender As Object, e As CommEventRequestedEventArgs)

        Private ReadOnly cboMode As New ComboBox With {.Location = New Point(110, 12), .Width = 240, .DropDownStyle = ComboBoxStyle.DropDownList}
        Private ReadOnly txtPort As New TextBox With {.Location = New Point(110, 42), .Width = 240}
        Private ReadOnly txtArgument As New TextBox With {.Location = New Point(110, 72), .Width = 240}
        Private ReadOnly lblArgument As New Label With {.Location = New Point(12, 75), .AutoSize = True}
        Private ReadOnly txtLog As New TextBox With {.Location = New Point(12, 136), .Size = New Size(436, 150), .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical}

        Public Sub New()
            Text = "Tetra COMMS"
            ClientSize = New Size(460, 300)
            cboMode.Items.AddRange([Enum].GetNames(GetType(CommEventRequestedEventArgs.TetraMode)))
            AddHandler cboMode.SelectedIndexChanged, Sub() lblArgument.Text = ArgumentCaption()
            cboMode.SelectedIndex = 0
            Dim btnRequest As New Button With {.Text = "Request", .Location = New Point(270, 102), .Width = 80}
            AddHandler btnRequest.Click, AddressOf RequestEvent
            Controls.AddRange(New Control() {New Label With {.Text = "Mode", .Location = New Point(12, 15), .AutoSize = True}, cboMode,
                                             New Label With {.Text = "Port", .Location = New Point(12, 45), .AutoSize = True}, txtPort,
                                             lblArgument, txtArgument, btnRequest, txtLog})
        End Sub

        Private ReadOnly Property Mode As CommEventRequestedEventArgs.TetraMode
            Get
                Return DirectCast([Enum].Parse(GetType(CommEventRequestedEventArgs.TetraMode), CStr(cboMode.SelectedItem)), CommEventRequestedEventArgs.TetraMode)
            End Get
        End Property

        Private Function ArgumentCaption() As String
            Select Case Mode
                Case CommEventRequestedEventArgs.TetraMode.IPC3 : Return "IPC3 file"
                Case CommEventRequestedEventArgs.TetraMode.XModem : Return "Binary file"
                Case CommEventRequestedEventArgs.TetraMode.SendIPC3Command : Return "Command (hex)"
                Case Else : Return "(not used)"
            End Select
        End Function

        ''' <summary>
        ''' Takes the port from the environment item XMODEMPortNumber (as COMn) of the environment
        ''' DataSet and shows the window.
        ''' </summary>
        Public Sub ShowUtilities(environment As DataSet)
            Try
                Dim items = environment?.Tables("ENVIRONMENTITEM")
                If items IsNot Nothing Then
                    For Each row As DataRow In items.Rows
                        If String.Equals(CStr(row("Name")), "XMODEMPortNumber", StringComparison.OrdinalIgnoreCase) AndAlso Not row.IsNull("Value") Then
                            txtPort.Text = "COM" & CStr(row("Value"))
                        End If
                    Next
                End If
            Catch ex As Exception
                txtLog.AppendText("Environment not read: " & ex.Message & vbCrLf)
            End Try
            Show()
        End Sub

        Private Sub RequestEvent(sender As Object, e As EventArgs)
            Dim args As New CommEventRequestedEventArgs(Mode)
            If Mode = CommEventRequestedEventArgs.TetraMode.SendIPC3Command Then
                args.PortName = txtArgument.Text
            Else
                args.PortName = txtPort.Text
                args.IPC3File = txtArgument.Text
                args.BinaryFilePath = txtArgument.Text
            End If
            txtLog.AppendText("Requested " & Mode.ToString & vbCrLf)
            Try
                RaiseEvent CommEventRequested(Me, args)
            Catch ex As Exception
                txtLog.AppendText("Failed: " & ex.Message & vbCrLf)
            End Try
            If args.Log.Length > 0 Then txtLog.AppendText(args.Log.ToString & vbCrLf)
        End Sub

    End Class

End Namespace
