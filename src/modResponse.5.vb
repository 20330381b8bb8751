Imports System.IO
Imports System.Text
Imports AlveZa.Components
Imports AlveZa.Components.Devices
Imports AlveZa.Components.Communications
Imports AlveZa.[Global]
Imports DataservPLC
Imports DataservGraphics
Imports System.Drawing.Imaging

Partial Friend Module modResponse

#Region "Respond Methods"

    ''' <summary>
    ''' Builds a barcode image from query-string settings and streams it back as a raw HTTP response
    ''' with a BMP body. It writes straight to the client's connection stream instead of using
    ''' RespondPlainXML, because the body is binary. Any missing or malformed parameter throws here,
    ''' and nothing in this method catches it, so the exception reaches the caller.
    ''' </summary>
    Private Sub RespondGetBarcode(ByVal myRequest As Request)

        ' REQUIRES PARAMETERS
        ' SYMBOLOGY [INT]
        ' BARCODETEXT [STRING]
        ' LABELTEXT [STRING]
        ' BARHEIGHT [INT]
        ' UNITPIXELSIZE [INT]
        ' FONTFAMILY [STRING]
        ' FONTSIZE [INT]
        ' FONTSTYLE [INT]
        ' FORECOLOR [INT]
        ' BACKCOLOR [INT]
        ' TEXTFORECOLOR [INT]
        ' TEXTBACKCOLOR [INT]
        ' TEXTLOCATION [INT]
        ' CHECKDIGIT [BOOLEAN]

        Dim iSymbology As Integer
        Dim sBarCodeText As String

        Dim sLabelText As String
        ' Used only by linear symbologies, but it is still parsed on every request, so BARHEIGHT
        ' must always be supplied as an integer.
        Dim iBarHeight As Integer 'for linear barcodes only
        Dim iUnitPixelSize As Integer

        Dim fFont As Drawing.Font
        Dim cForeColor As Drawing.Color
        Dim cBackColor As Drawing.Color
        Dim cTextForeColor As Drawing.Color
        Dim cTextBackColor As Drawing.Color
        Dim locTextLocation As GraphicsGlobal.TextLocations
        ' Only affects code39 output, yet CHECKDIGIT is still converted on every call.
        Dim bCheckDigit As Boolean 'for code39 barcodes only

        Dim barcodeImage As Drawing.Bitmap

        Dim tmpObj As Object
        Dim sTmp As String

        Dim bHeader As Byte()
        Dim localHeader As String

        tmpObj = myRequest.QueryString.Item("SYMBOLOGY")
        ' Integer.Parse throws FormatException for non-numeric text such as "abc", so the
        ' symbology must arrive as a plain integer.
        iSymbology = Integer.Parse(CType(tmpObj, String))
        sTmp = myRequest.QueryString.Item("BARCODETEXT").ToString
        sBarCodeText = sTmp

        sTmp = myRequest.QueryString.Item("LABELTEXT").ToString
        sLabelText = sTmp

        tmpObj = myRequest.QueryString.Item("BARHEIGHT")
        iBarHeight = Integer.Parse(CType(tmpObj, String))

        tmpObj = myRequest.QueryString.Item("UNITPIXELSIZE")
        iUnitPixelSize = Integer.Parse(CType(tmpObj, String))

        ' FONTSIZE is parsed as an Integer, so a fractional size like "10.5" fails. FONTSTYLE is
        ' cast to the FontStyle flags enum, so values combine: 3 means Bold (1) plus Italic (2).
        fFont = New Drawing.Font(myRequest.QueryString.Item("FONTFAMILY").ToString, Integer.Parse(CType(myRequest.QueryString.Item("FONTSIZE"), String)), CType(Integer.Parse(myRequest.QueryString.Item("FONTSTYLE").ToString), FontStyle))
        ' FromArgb with one integer treats it as packed ARGB, so the caller must send the alpha
        ' byte too; for example -16777216 (0xFF000000) is opaque black, while 0 is fully
        ' transparent black.
        cForeColor = Drawing.Color.FromArgb(CType(myRequest.QueryString.Item("FORECOLOR"), Integer))
        cBackColor = Drawing.Color.FromArgb(CType(myRequest.QueryString.Item("BACKCOLOR"), Integer))
        cTextForeColor = Drawing.Color.FromArgb(CType(myRequest.QueryString.Item("TEXTFORECOLOR"), Integer))
        cTextBackColor = Drawing.Color.FromArgb(CType(myRequest.QueryString.Item("TEXTBACKCOLOR"), Integer))
        ' The integer is cast directly to the TextLocations enum without a range check.
        locTextLocation = CType(CType(myRequest.QueryString.Item("TEXTLOCATION"), Integer), GraphicsGlobal.TextLocations)
        ' CBool accepts "True"/"False" text or numeric text, where any nonzero number is True.
        bCheckDigit = CBool(myRequest.QueryString.Item("CHECKDIGIT"))

        ' The symbology integer is cast to the factory's enum, and all parsed settings are passed
        ' in one call that returns a new Bitmap owned by this method.
        barcodeImage = (New DataservBarcodeFactory).GetBarcode(CType(iSymbology, DataservBarcodeFactory.BarcodeSymbology), sBarCodeText, sLabelText, iBarHeight, iUnitPixelSize, fFont, cForeColor, cBackColor, cTextForeColor, cTextBackColor, locTextLocation, bCheckDigit)

        ' No Content-Length is sent, so the client can only find the end of the image when the
        ' connection closes. That is why the header says Connection: close and the socket is shut
        ' down below.
        localHeader = ""
        'Send the header for the web response as per specs
        localHeader = "HTTP/1.1 200 OK" & vbCrLf
        localHeader = localHeader & "Server: DataServ Engine 3.0" & vbCrLf
        localHeader = localHeader & "Date: " & Now & vbCrLf
        localHeader = localHeader & "Content-Type: image/bmp" & vbCrLf
        localHeader = localHeader & "Accept-Ranges: none" & vbCrLf
        localHeader = localHeader & "Connection: close" & vbCrLf
        localHeader = localHeader & vbCrLf
        ' The header is plain ASCII, so its UTF-8 bytes are identical to ASCII.
        bHeader = System.Text.Encoding.UTF8.GetBytes(localHeader)
        ' The header must go out before the image because both share the same stream, and the
        ' blank line added above separates them.
        myRequest.Client.ConnectionStream.Write(bHeader, 0, bHeader.Length)

        ' The BMP encoding is written directly into the socket stream without being buffered
        ' first.
        barcodeImage.Save(myRequest.Client.ConnectionStream, Drawing.Imaging.ImageFormat.Bmp)
        ' The bitmap and font are disposed only after Save has finished, since Save still reads
        ' the bitmap.
        barcodeImage.Dispose()
        fFont.Dispose()

        ' Shutting down both directions marks the end of the body for the client, because the
        ' response has no length header.
        myRequest.Client.Socket.Shutdown(Net.Sockets.SocketShutdown.Both)
        ' This is set only after the whole body is written and the socket is shut down.
        myRequest.Satisfied = True

    End Sub

    ''' <summary>
    ''' Passes the Version value to IgnoreDSVersionUpdate and turns its Boolean result into one of
    ''' three text replies.
    ''' </summary>
    Private Sub RespondIgnoreDSVersionUpdate(ByVal myRequest As Request)
        Dim sVersion As Object
        Dim sResponse As String

        sVersion = myRequest.QueryString.Item("Version")

        If IgnoreDSVersionUpdate(CType(sVersion, String)) Then
            ' Only the literal "All" selects the all-updates message; any other value that
            ' succeeds reports that the current update was ignored.
            If sVersion = "All" Then
                sResponse = "All Version Updates Ignored"
            Else
                sResponse = "Current Version Update Ignored"
            End If
        Else
            sResponse = "Error Ignoring Update"
        End If

        RespondPlainXML(myRequest, sResponse)
    End Sub

    ''' <summary>
    ''' Runs UpdateSoftware on the request thread, so the reply is sent only after the update
    ''' attempt returns. A False result changes the reply from "OK" to "Error".
    ''' </summary>
    Private Sub RespondDoDSVersionUpdate(ByVal myRequest As Request)
        Dim sResponse As String = "OK"
        Dim bResult As Boolean

        bResult = UpdateSoftware()

        If bResult = False Then
            sResponse = "Error"
        End If

        RespondPlainXML(myRequest, sResponse)
    End Sub

    ''' <summary>
    ''' Handles the HMI reporting that it could not fetch the remote version. It logs the failure,
    ''' clears HasDSUpdate and stops the timer before replying OK, so the state is already reset
    ''' when the client gets the answer.
    ''' </summary>
    Private Sub RespondCancelDSUpdateTimer(ByVal myRequest As Request)
        AllDataservLog.AddLogItem("HMI Could not retrieve the remote version.", LogItem.DataservEvents.DSUpdateRemoteConnectionError, LogLevel.Info)
        HasDSUpdate = False
        StopTimer()

        Dim sResponse As String = "OK"
        RespondPlainXML(myRequest, sResponse)

    End Sub

    ''' <summary>
    ''' Dispatches on WRITESTYLE: CSV writes a whole tag group by position, KEYPAIR writes named
    ''' tags, and MOMENTARY pulses one digital tag. Any other value gets a bad-command reply.
    ''' </summary>
    Private Sub RespondWrite(ByVal myRequest As Request)

        Select Case CStr(myRequest.QueryString.Item("WRITESTYLE"))
            Case "CSV" 'Write whole taggroup with CSV of values
                Dim sTagGroup As String = CStr(myRequest.QueryString.Item("GROUPNAME"))
                RespondWriteTagGroup(myRequest, sTagGroup)
            Case "KEYPAIR" 'Write one or more tags by value
                ' Only the KEYPAIR path is wrapped, so an exception there becomes a bad-command
                ' reply carrying the exception message instead of propagating.
                Try
                    RespondWriteSpecificTags(myRequest)
                Catch ex As Exception
                    RespondBadCommand(myRequest, ex.Message)
                End Try

            Case "MOMENTARY" 'Toggle a digital tag
                Dim tMomentaryTag As Tags.Tag
                Dim mBoolVal As Boolean

                tMomentaryTag = RegularExpression.Parse(CStr(myRequest.QueryString.Item("TOGGLETAG")), Nothing)
                ' Takes the tag's current value and inverts it to get the pulse level.
                mBoolVal = Not (tMomentaryTag.Value)

                ' Produces a pulse of about one second. For example, if the tag is False, True is
                ' written, the thread sleeps 1000 ms, and then False is written back. The request
                ' thread is blocked for that second.
                WriteSpecificTag(tMomentaryTag.FullName, mBoolVal.ToString)

                mBoolVal = Not mBoolVal
                Threading.Thread.Sleep(1000)
                WriteSpecificTag(tMomentaryTag.FullName, mBoolVal.ToString)
                ' The success reply is sent after both writes, and neither WriteSpecificTag result
                ' is checked.
                RespondPlainXML(myRequest, "Tag Write Success")

            Case Else

                RespondBadCommand(myRequest, "Invalid Write Style Supplied")
                Exit Sub
        End Select

    End Sub

    ''' <summary>
    ''' Writes a comma-separated list of values into a tag group by position: the first value goes
    ''' to the first tag, and so on. The group's PLC is then given the whole group in one
    ''' SetTagGroup call.
    ''' </summary>
    Private Sub RespondWriteTagGroup(ByVal myRequest As Request, ByVal sTagGroup As String)

        ' Split has no quoting, so a value that contains a comma shifts every later value. For
        ' example, "1,2,3" gives three values, while an empty VALUES string gives one empty value.
        Dim sValues() As String = Split(CStr(myRequest.QueryString.Item("VALUES")), ",")
        Dim myPLC As PLC
        Dim tgWriting As Tags.TagGroup

        ' The group's GroupSource text is resolved to the PLC object that will receive the write.
        myPLC = CType(RegularExpression.Parse(AllDataservTaglist.TagGroups(sTagGroup).GroupSource, Nothing), PLC)
        ' A clone is written into so that assigning values does not change the shared group in
        ' AllDataservTaglist.
        tgWriting = CType(Functions.Clone(AllDataservTaglist.TagGroups(sTagGroup)), Tags.TagGroup)

        ' The counts must match exactly; for example, three values for a four-tag group is
        ' rejected before anything is written.
        If (sValues.Length <> tgWriting.Tags.Count) Then

            RespondBadCommand(myRequest, "Tag/Value Length Mismatch: " & sValues.Length & " values, " & tgWriting.Tags.Count & " tags.")
            Exit Sub
        End If

        Dim iResponse As Integer
        For iFor As Integer = 0 To sValues.Length - 1

            ' A value that cannot be cast is logged and skipped, so that tag keeps its cloned
            ' prior value and the rest of the group is still written.
            Try
                tgWriting.Tags.Get(iFor).Value = sValues(iFor)
            Catch ex As InvalidCastException
                ' log failed tag assignment
                AllDataservLog.AddLogItem("Failed to assign value '" & sValues(iFor) & "' to '" & tgWriting.Tags.Get(iFor).ToString & "'", LogItem.DataservEvents.TagValueAssignmentFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try

        Next

        ' SetTagGroup returns 0 for success; any other code is reported back and logged as a write
        ' failure.
        iResponse = myPLC.SetTagGroup(tgWriting)

        If iResponse = 0 Then
            RespondPlainXML(myRequest, "Taggroup '" & sTagGroup & "' Written Successfully")
            If IsVerboseLogging Then
                AllDataservLog.AddLogItem("Taggroup '" & sTagGroup & "' Written Successfully", LogItem.DataservEvents.PLCWriteSuccessful, LogLevel.Info)
            End If
        Else
            RespondBadCommand(myRequest, "Taggroup '" & sTagGroup & "' Failed to Write, Response Code " & iResponse.ToString)
            AllDataservLog.AddLogItem("Taggroup '" & sTagGroup & "' Write failed with code '" & iResponse.ToString & "'", LogItem.DataservEvents.PLCWriteFailed, LogLevel.Info)
        End If
    End Sub

    ''' <summary>
    ''' Treats each key of the cleaned query string as a tag name and its value as the new value.
    ''' Tags are grouped by the device behind their tag group, and GBIP tags are written
    ''' immediately. After every key is processed, each PLC gets one group write, and flowmeter and
    ''' Modbus tags are written one by one.
    ''' </summary>
    Private Sub RespondWriteSpecificTags(ByVal myRequest As Request)

        Dim bSuccess As Boolean = True
        Dim sErrorMessage As String = ""
        Dim tmpHashTable As Hashtable = myRequest.GetCleanQueryString
        Dim scTmpTag As Tags.Tag
        ' Each device list is paired by index with the temporary tag group list of the same kind
        ' below, so plcTmpPLCs(i) owns tgTmpPLCTagGroups(i). The device and its group are always
        ' added together to keep the indexes aligned.
        Dim plcTmpPLCs As New PLCCollection
        Dim gdTmpGbipDevices As New Device.GbipDeviceCollection
        Dim fFlowmeters As New Transport.FlowmeterCollection
        Dim mdTmpModbusDevices As New List(Of Transport.Modbus.ModbusDevice)

        Dim tgTmpPLCTagGroups As New Tags.TagGroupCollection
        Dim tgTmpGbipTagGroups As New Tags.TagGroupCollection
        Dim tgTmpFlowmeterTagGroups As New Tags.TagGroupCollection
        Dim tgTmpModbusTagGroups As New Tags.TagGroupCollection
        Dim tgProcessTagGroup As Tags.TagGroup = Nothing

        ' The Keys and Values of a Hashtable enumerate in the same order, so the same index pairs
        ' a key with its value. That order follows hashing, not the order of the request.
        For iFor As Integer = 0 To tmpHashTable.Keys.Count - 1

            Dim sTmpKey As String = CType(tmpHashTable.Keys(iFor), String)
            ' A key that does not resolve to a tag stops the loop, and the request fails before
            ' any PLC, flowmeter or Modbus write.
            Dim sTmpScTag As Object = RegularExpression.Parse(CType(tmpHashTable.Keys(iFor), String), Nothing)
            Dim tgWriteTagGroup As Tags.TagGroup

            ' check to see if the tag is a valid tag
            If sTmpScTag Is Nothing Then
                ' invalid tag key provided in request
                bSuccess = False
                sErrorMessage = "Invalid Tag Supplied '" & CType(tmpHashTable.Keys(iFor), String).ToString & "'"
                Exit For
            Else
                ' The resolved tag is cloned so that setting its value does not change the shared
                ' tag list.
                scTmpTag = CType(Functions.Clone(sTmpScTag), Tags.Tag)
            End If

            tgWriteTagGroup = AllDataservTaglist.TagGroups(scTmpTag.GroupName)

            ' The tag's group source decides which branch below collects the tag.
            Dim oSource As Object = RegularExpression.Parse(tgWriteTagGroup.GroupSource, Nothing)

            If Not (oSource Is Nothing) Then
                If TypeOf oSource Is PLC Then
                    Dim pTmpPLC As PLC = CType(oSource, PLC)
                    ' PLCs are deduplicated by Name, so several tags for one PLC share one
                    ' temporary group and one SetTagGroup call.
                    Dim pTmpExistingPLC = (From plc As PLC In plcTmpPLCs Where plc.Name = pTmpPLC.Name)

                    If pTmpExistingPLC.Count = 0 Then
                        plcTmpPLCs.Add(pTmpPLC)
                        ' Add returns the new group's index, which equals the PLC's index because
                        ' both lists grew together. The group's source is written as "PLC::"
                        ' followed by the PLC name.
                        Dim iIndex As Integer = tgTmpPLCTagGroups.Add(New Tags.TagGroup("Temp" & pTmpPLC.Name, "PLC::" & pTmpPLC.Name, 0, ""))
                        tgProcessTagGroup = tgTmpPLCTagGroups(iIndex)
                    Else
                        ' Looks up the position of the existing PLC by reference to pick its
                        ' matching temporary group.
                        For iPLCFor As Integer = 0 To plcTmpPLCs.Count - 1
                            If pTmpExistingPLC(0) Is plcTmpPLCs(iPLCFor) Then
                                tgProcessTagGroup = tgTmpPLCTagGroups(iPLCFor)
                                Exit For
                            End If
                        Next

                    End If
                ElseIf TypeOf oSource Is Device.AbstractGbipDevice Then
                    ' check to see it it is a gbip device
                    Dim tgGbipDevice As Device.AbstractGbipDevice = CType(oSource, Device.AbstractGbipDevice)
                    ' A GBIP tag is written immediately and then skips the shared add below. A
                    ' nonzero return aborts the loop, but GBIP writes already made stay in place.
                    scTmpTag.Value = tmpHashTable.Values(iFor)

                    Dim iReturnCode As Integer = tgGbipDevice.WriteTag(scTmpTag)
                    If iReturnCode = 0 Then
                        Continue For
                    Else
                        sErrorMessage = "Failed Writing Tag '" & scTmpTag.ToString & "'"
                        bSuccess = False
                        Exit For
                    End If
                ElseIf TypeOf oSource Is Transport.Flowmeter Then
                    Dim fFlowmeter As Transport.Flowmeter = CType(oSource, Transport.Flowmeter)
                    ' Flowmeters and Modbus devices are deduplicated with the = operator, not by
                    ' name as PLCs are.
                    Dim fTmpExistingFlowmeters = (From fltmp As Transport.Flowmeter In fFlowmeters Where fltmp = fFlowmeter)

                    If fTmpExistingFlowmeters.Count() = 0 Then
                        fFlowmeters.Add(fFlowmeter)
                        Dim iIndex As Integer = tgTmpFlowmeterTagGroups.Add(New Tags.TagGroup("Temp" & fFlowmeter.Display, "FLOWMETER::" & fFlowmeter.Display, 0, ""))
                        tgProcessTagGroup = tgTmpFlowmeterTagGroups(iIndex)
                    Else
                        For iFlowFor As Integer = 0 To fFlowmeters.Count - 1
                            If fTmpExistingFlowmeters(0) Is fFlowmeters(iFlowFor) Then
                                tgProcessTagGroup = tgTmpFlowmeterTagGroups(iFlowFor)
                                Exit For
                            End If
                        Next
                    End If
                ElseIf (TypeOf oSource Is Transport.Modbus.ModbusDevice) Then
                    Dim mTmpModbus As Transport.Modbus.ModbusDevice = CType(oSource, Transport.Modbus.ModbusDevice)
                    Dim mTmpExistingModbus = (From mtmp As Transport.Modbus.ModbusDevice In mdTmpModbusDevices Where mtmp = mTmpModbus)

                    If mTmpExistingModbus.Count = 0 Then
                        mdTmpModbusDevices.Add(mTmpModbus)
                        Dim iIndex As Integer = tgTmpModbusTagGroups.Add(New Tags.TagGroup("Temp" & mTmpModbus.Name, "MODBUS::" & mTmpModbus.Name, 0, ""))
                        tgProcessTagGroup = tgTmpModbusTagGroups(iIndex)
                    Else
                        For iModbusFor As Integer = 0 To mdTmpModbusDevices.Count - 1
                            If mTmpExistingModbus(0) Is mdTmpModbusDevices(iModbusFor) Then
                                tgProcessTagGroup = tgTmpModbusTagGroups(iModbusFor)
                                Exit For
                            End If
                        Next
                    End If

                End If

                ' Assigning the value can raise InvalidCastException; that fails the whole request
                ' before any batched write is sent.
                Try
                    scTmpTag.Value = tmpHashTable.Values(iFor)
                    tgProcessTagGroup.Tags.Add(scTmpTag)
                Catch ex As InvalidCastException
                    ' log failed tag assignment
                    sErrorMessage = "Failed to assign value '" & tmpHashTable.Values(iFor).ToString & "' to tag '" & scTmpTag.ToString & "'"
                    AllDataservLog.AddLogItem(sErrorMessage, LogItem.DataservEvents.TagValueAssignmentFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                    bSuccess = False
                    Exit For
                End Try
            Else
                ' log failed tag group retrieval
                Dim errorMsg As String = String.Format("Tag by Tag Write Failed. '{0}' returned Nothing from parse.", tmpHashTable.Keys(iFor))
                ' This path sends its own reply and leaves at once, so the final reply at the end
                ' of the method is not sent a second time.
                RespondBadCommand(myRequest, errorMsg)
                bSuccess = False
                AllDataservLog.AddLogItem(errorMsg, LogItem.DataservEvents.TagValueAssignmentFailed, LogLevel.Info)
                Exit Sub
            End If
        Next

        ' PLC groups are written only if every key was handled. The first PLC that returns nonzero
        ' stops the rest, and PLCs written before it keep their new values.
        If bSuccess Then

            Dim iResponseCode As Integer = 0
            ' write the group of temp tag groups
            For iTagFor As Integer = 0 To plcTmpPLCs.Count - 1

                iResponseCode = plcTmpPLCs(iTagFor).SetTagGroup(tgTmpPLCTagGroups(iTagFor))
                If iResponseCode <> 0 Then
                    bSuccess = False
                    sErrorMessage = "Failed Writing To PLC '" & plcTmpPLCs(iTagFor).Name & "', Aborting Write"
                    Exit For
                End If
            Next

        End If

        ' Flowmeter and Modbus tags are written individually only after all PLC writes succeeded,
        ' and their results are not checked.
        If bSuccess Then

            For iGbipFor As Integer = 0 To gdTmpGbipDevices.Count - 1
                For Each taggbip As Tags.Tag In tgTmpGbipTagGroups(iGbipFor).Tags.Values
                    gdTmpGbipDevices(iGbipFor).WriteTag(taggbip)
                Next
            Next

            For iFlowFor As Integer = 0 To fFlowmeters.Count - 1
                For Each tFlowmeterTag As Tags.Tag In tgTmpFlowmeterTagGroups(iFlowFor).Tags.Values
                    WriteSpecificTag(tFlowmeterTag)
                Next
            Next

            For iModbusFor As Integer = 0 To mdTmpModbusDevices.Count - 1
                For Each tmodbusTag As Tags.Tag In tgTmpModbusTagGroups(iModbusFor).Tags.Values
                    WriteSpecificTag(tmodbusTag)
                Next

            Next

        End If

        ' After the loop, scTmpTag holds the last key processed. Only if that tag's group is
        ' HYPOT, compared case-insensitively, is it also sent to Hypot, and this happens even when
        ' earlier steps failed.
        If Not Hypot Is Nothing Then
            If (Not scTmpTag Is Nothing AndAlso scTmpTag.GroupName.ToUpper = "HYPOT") Then
                Hypot.WriteTag(scTmpTag)
            End If
        End If

        ' Exactly one reply is sent here, which covers all outcomes except the early exit above.
        If bSuccess Then
            RespondPlainXML(myRequest, "Tag by Tag Write Successful.")
        Else
            RespondBadCommand(myRequest, "Tag by Tag Write Failed.  " & sErrorMessage)
            bSuccess = False
            AllDataservLog.AddLogItem("Tag by Tag Write Failed.  " & sErrorMessage, LogItem.DataservEvents.TagValueAssignmentFailed, LogLevel.Info)
        End If
    End Sub

    ''' <summary>
    ''' Routes a read request by TAGSCOPE. The value is upper-cased first, so "tag" and "TAG" are
    ''' treated the same.
    ''' </summary>
    Private Sub RespondRead(ByVal myRequest As Request)

        If IsVerboseLogging Then
            ' When verbose logging is on, the client's remote endpoint is recorded before
            ' dispatch.
            AllDataservLog.AddLogItem("Checking TAGSCOPE of read request from " & myRequest.Client.Socket.RemoteEndPoint.ToString, LogItem.DataservEvents.Checkpoint, 1, LogLevel.Info)
        End If

        Select Case myRequest.QueryString.Item("TAGSCOPE").ToUpper
            Case "TAGLIST"
                RespondReadTaglist(myRequest)
            Case "TAGGROUP"

                RespondReadTagGroup(myRequest)

            Case "TAG"
                RespondTag(myRequest)
            Case Else
                ' The original, un-upper-cased scope text is echoed back in the error message.
                RespondBadCommand(myRequest, "Unrecognized scope for read command, '" & myRequest.QueryString.Item("TAGSCOPE") & "'")
        End Select
    End Sub

#End Region

#Region "Shared functions"

    ''' <summary>
    ''' Encodes the bitmap as JPEG into the given stream with a caller-chosen quality, clamped to
    ''' the 1–100 range. For example, 150 becomes 100 and 0 becomes 1.
    ''' </summary>
    Public Sub Save(ByVal stream As MemoryStream, ByVal img As Bitmap, ByVal quality As Integer)

        'ensure the quality is within the correct 1-100 range
        If quality < 1 Then quality = 1
        If quality > 100 Then quality = 100

        'create an encoder parameter for the image quality
        Dim qualityParam As New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, CType(quality, Long))

        'get the jpeg codec
        Dim jpegCodecInfo As ImageCodecInfo = FindEncoderInfo("image/jpeg")

        'create a collection of all parameters that we will pass to the encoder
        Dim encoderParams As New EncoderParameters(1)
        'set the quality parameter for the codec
        encoderParams.Param = New EncoderParameter() {qualityParam}

        'save the image using the codec and parameters
        img.Save(stream, jpegCodecInfo, encoderParams)

    End Sub

    ''' <summary>
    ''' Returns the first installed encoder whose MimeType matches exactly, or Nothing when there is
    ''' no match.
    ''' </summary>
    Private Function FindEncoderInfo(ByVal mimeType As String) As ImageCodecInfo

        Return ImageCodecInfo.GetImageEncoders.FirstOrDefault(Function(encoder) encoder.MimeType = mimeType)
    End Function


    ''' <summary>
    ''' Redraws the image onto a new bitmap of the same size in 16-bit RGB555 format, which keeps 5
    ''' bits per channel (32 levels) and drops alpha. The caller owns the returned bitmap and must
    ''' dispose it; the Graphics object is disposed here by the Using block.
    ''' </summary>
    Public Function ConvertTo16bpp(ByVal img As Image) As Bitmap

        Dim bmp As New Bitmap(img.Width, img.Height, System.Drawing.Imaging.PixelFormat.Format16bppRgb555)

        Using gr As Graphics = Graphics.FromImage(bmp)

            gr.DrawImage(img, New Rectangle(0, 0, img.Width, img.Height))
        End Using

        Return bmp
    End Function

#End Region

End Module
