Imports System.IO
Imports System.Net
Imports System.Threading

''' <summary>
''' Lets the user pick a serial port, detect a connected unit that is running either its application
''' firmware or its bootloader, and replace that firmware from a local hex file or from a list
''' fetched over HTTP. Both update paths run the same chain: BootloaderConnect resets the unit and
''' reads BootloaderVersion and BootAddress, a hex reader fills CodeBuffer, ErasePic clears the
''' flash, and ProgramPic writes it block by block, with each step run only if the previous one
''' returned a positive result. The link switches between 230400 baud for the application protocol
''' and 250000 baud for bootloader packets, and the update failure paths try to set it back to
''' 230400. The Versions list filled by Button1_Click must stay in the same order as cbVersion's
''' items, because the chosen index picks the file to download.
''' </summary>
Public Class frmMain

    ''' <summary>
    ''' Fills the port list with an "Auto" entry followed by the ports the system reports, then
    ''' restores the saved choice, falling back to "Auto" when nothing has been saved.
    ''' </summary>
    Sub FindCommPorts()
        Dim s As String
        cbCommPort.Items.Add("Auto")
        For Each s In System.IO.Ports.SerialPort.GetPortNames
            cbCommPort.Items.Add(s)
        Next
        If Not (My.Settings.CommPort = "") Then
            cbCommPort.SelectedItem = My.Settings.CommPort
        Else
            cbCommPort.SelectedItem = "Auto"
        End If
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        FindCommPorts()
    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        Dim box As New AboutBox1
        box.ShowDialog(Me)
    End Sub

    Private Sub cbCommPort_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbCommPort.SelectedIndexChanged
        ' Selecting a port, including the selection FindCommPorts makes at start-up, writes it
        ' back to the setting that Button1_Click reads.
        My.Settings.CommPort = cbCommPort.SelectedItem
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Close()
    End Sub

    Private Sub frmMain_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Closes the serial link whenever the form closes, which also happens after a successful
        ' update.
        CommsClose()
    End Sub

    ''' <summary>
    ''' Computes a CRC-16 with polynomial &amp;H1021, most significant bit first, over CodeBuffer
    ''' from StartAddr up to but not including EndAddr, seeded with the low 16 bits of Initial. With
    ''' Initial &amp;HFFFF the ASCII bytes "123456789" give the well-known check value &amp;H29B1.
    ''' If StartAddr &gt;= EndAddr, the seed is returned unchanged.
    ''' </summary>
    Public Function CrcCalc(ByRef CodeBuffer() As Byte, ByVal Initial As Integer, ByVal StartAddr As Integer, ByVal EndAddr As Integer) As Integer
        Dim i As Integer
        Dim t As Integer
        Dim q As Integer

        q = Initial And &HFFFF
        For i = StartAddr To EndAddr - 1
            t = CodeBuffer(i)
            For j = 0 To 7
                ' Compares the CRC's top bit with the next data bit (bit 7 of t, shifted up to bit
                ' 15); when they differ, the shifted CRC is XORed with the polynomial.
                If ((q Xor (t << 8)) And &H8000) Then
                    q <<= 1
                    q = q Xor &H1021
                Else
                    q <<= 1
                End If
                ' Masks back to 16 bits after each shift so the Integer never grows past the CRC
                ' width.
                q = q And &HFFFF
                t <<= 1
                t = t And &HFF
            Next
        Next
        Return (q)
    End Function

    Public Sub ShowStatus(ByVal Msg As String)
        lblStatus.Text = Msg
        ' The erase and programming loops block the UI thread, so the status strip is repainted
        ' now rather than when the handler returns.
        StatusStrip1.Refresh()
    End Sub

    ''' <summary>
    ''' Sends erase command &amp;H10 with a four-byte tag, then repeats CommsGetFlashPacket(1000)
    ''' until a non-empty packet arrives or 60 seconds have passed since t0. Returns 1 if the first
    ''' reply byte is &amp;H91, -1 if nothing arrived, and -2 for any other reply, which is shown in
    ''' decimal.
    ''' </summary>
    Public Function ErasePic() As Integer
        Dim cbuf() As Byte
        Dim fbuf() As Byte
        Dim t0 As Date
        t0 = Now

        ReDim fbuf(3)
        fbuf(0) = Asc("P")
        fbuf(1) = Asc("R")
        fbuf(2) = Asc("I")
        fbuf(3) = Asc("M")
        CommsSendFlashPacket(&H10, fbuf)

        ShowStatus("Erasing")
        cbuf = CommsGetFlashPacket(1000)
        ' The elapsed time is checked only between reads, so the total wait can exceed 60 seconds
        ' by the length of one read.
        While ((cbuf.Length = 0) AndAlso (Now.Subtract(t0).TotalSeconds < 60))
            cbuf = CommsGetFlashPacket(1000)
        End While

        If ((cbuf.Length > 0) AndAlso (cbuf(0) = &H91)) Then
            ShowStatus("Erased OK")
        Else
            If cbuf.Length = 0 Then
                ShowStatus("Erase failed, no response")
                Return -1
            Else
                ShowStatus("Erase failed - Response = " + Format(cbuf(0)))
                Return -2
            End If
        End If
        Return 1
    End Function

    ''' <summary>
    ''' Writes CodeBuffer in 64-byte blocks starting at address 0, covering blocks that end at or
    ''' before BootAddress. Returns 1 on success and -2 if a block is refused. It returns 0 without
    ''' sending anything when the bootloader version is below &amp;H200, which callers treat as
    ''' failure because they test for a positive result.
    ''' </summary>
    Public Function ProgramPic() As Integer
        Dim i As Integer
        Dim j As Integer
        Dim packetCount As Integer
        ' Packet layout, 71 bytes: four tag bytes, a three-byte little-endian address at 4 to 6,
        ' and 64 data bytes at 7 to 70.
        Dim fbuf(70) As Byte
        Dim cbuf() As Byte
        Dim content As Boolean

        If (BootloaderVersion >= &H200) Then
            fbuf(0) = Asc("P")
            fbuf(1) = Asc("R")
            fbuf(2) = Asc("I")
            fbuf(3) = Asc("M")

            For i = 0 To BootAddress - 64 Step 64
                content = False
                For j = 0 To 63 Step 1
                    ' A block of all &HFF matches erased flash, so it is skipped instead of sent.
                    If (CodeBuffer(i + j) <> &HFF) Then content = True
                Next

                If (content) Then
                    Array.Copy(CodeBuffer, i, fbuf, 7, 64)
                    ' Example: block address &H12340 gives address bytes &H40, &H23, &H01.
                    fbuf(4) = i And &HFF
                    fbuf(5) = (i \ &H100) And &HFF
                    fbuf(6) = i >> 16

                    ' Each block is sent at most five times. On a reply of &HA0 a second packet is
                    ' read. The loop stops early on &HA1 or &HA2, but only &HA1 counts as
                    ' accepted, so &HA2, or five attempts with neither, ends in failure.
                    packetCount = 5
                    Do
                        ShowStatus("Programming " + Format(i, "X"))
                        CommsSendFlashPacket(&H20, fbuf)

                        ShowStatus("Waiting " + Format(i, "X"))
                        cbuf = CommsGetFlashPacket(1000)

                        If (cbuf.Length > 0) AndAlso ((cbuf(0) = &HA0) Or (cbuf(0) = &HA1)) Then
                            ShowStatus("Pausing " + Format(i, "X"))
                            If (cbuf(0) = &HA0) Then
                                cbuf = CommsGetFlashPacket(1000)
                            End If
                        End If
                        packetCount = packetCount - 1
                    Loop While ((packetCount > 0) AndAlso ((cbuf.Length = 0) OrElse Not ((cbuf(0) = &HA1) OrElse (cbuf(0) = &HA2))))

                    If (cbuf.Length = 0) OrElse (cbuf(0) <> &HA1) Then
                        MsgBox("Programming failed at " + Format(i, "X"))
                        ShowStatus("Ready")
                        Return (-2)
                    End If

                    ' Lets the window handle pending messages between blocks, since the whole
                    ' write runs on the UI thread.
                    Application.DoEvents()
                End If
            Next
            ' Command &H7F with an empty payload is sent once, after the last block.
            CommsSendFlashPacket(&H7F, New Byte(-1) {})
            ShowStatus("Ready")
            StatusStrip1.Refresh()
            Return (1)
        Else
            Return (0)
        End If
    End Function

    ''' <summary>
    ''' Sends record type 1 and builds the version from bytes 1 and 2 of the reply, low byte first;
    ''' bytes &amp;H05 and &amp;H12 give &amp;H1205. An empty reply leaves the result at 0, which
    ''' callers read as no application firmware answering.
    ''' </summary>
    Public Function GetVersion() As UShort
        Dim cmd() As Byte
        GetVersion = 0
        CommsTxRecord(1, 0, Nothing)
        cmd = CommsRxRecord()
        If (cmd.Length > 0) Then
            Dim Ver As UShort
            Ver = cmd(2)
            Ver = Ver << 8
            Ver += cmd(1)
            GetVersion = Ver
        End If
    End Function

    ''' <summary>
    ''' Sends command &amp;H0 and accepts only a reply of at least six bytes starting with &amp;H81.
    ''' Bytes 1 and 2 give the version and bytes 3 to 5 the 24-bit BootAddress, both low byte first.
    ''' BootloaderVersion is cleared first, so any other reply leaves it at 0, the value callers
    ''' test for.
    ''' </summary>
    Public Sub GetBootloaderVersion()
        Dim cmd() As Byte
        BootloaderVersion = 0
        CommsSendFlashPacket(&H0, New Byte(-1) {})
        cmd = CommsGetFlashPacket(1000)
        If (cmd.Length > 5) AndAlso (cmd(0) = &H81) Then
            BootloaderVersion = cmd(2) * &H100 + cmd(1)
            BootAddress = cmd(5) * &H10000 + cmd(4) * &H100 + cmd(3)
        End If
    End Sub

    ''' <summary>
    ''' Sends record type 2 at 230400 baud, waits one second, switches to 250000 baud and reads the
    ''' bootloader version. It returns False with 230400 restored if no bootloader answers or the
    ''' user declines the prompt. That prompt appears when the low 12 bits of the version exceed
    ''' &amp;H201; for example, &amp;H1202 gives &amp;H202. An exception returns False without
    ''' restoring the baud rate.
    ''' </summary>
    Public Function BootloaderConnect() As Boolean
        Try
            ShowStatus("Resetting")
            puComms.CommsPort.BaudRate = 230400
            CommsTxRecord(2, 2, New Byte(-1) {})

            ShowStatus("Connecting")
            ' Pumps pending messages so the status shows before the one-second pause.
            Application.DoEvents()
            Thread.Sleep(1000)
            puComms.CommsPort.BaudRate = 250000
            GetBootloaderVersion()
            If (BootloaderVersion = 0) Then
                MsgBox("No PRIME detected")
                ShowStatus("Ready")
                puComms.CommsPort.BaudRate = 230400
                Return False
            ElseIf (BootloaderVersion And &HFFF) > &H201 Then
                ' Only Yes continues; No and Cancel both abort.
                If (MsgBox("This version of PRIME Loader may not be compatible with this unit. Continue?", MsgBoxStyle.YesNoCancel) <> MsgBoxResult.Yes) Then
                    ShowStatus("Ready")
                    puComms.CommsPort.BaudRate = 230400
                    Return False
                End If
            End If
            ShowStatus("Bootloader V" + Format(BootloaderVersion, "X") + " detected")
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs connect, file choice, hex read, erase and program in order, and AndAlso stops at the
    ''' first non-positive result. A complete update closes the form, and with it the port.
    ''' Otherwise the baud rate goes back to 230400, and any error from that is ignored.
    ''' </summary>
    Private Sub UpdateFirmwareToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UpdateFirmwareToolStripMenuItem.Click
        If BootloaderConnect() Then
            With New OpenFileDialog()
                If .ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                    puComms.CommsPort.BaudRate = 250000

                    If (ReadHexFile(New StreamReader(.FileName)) > 0) AndAlso (ErasePic() > 0) Then
                        If (ProgramPic() > 0) Then
                            Close()
                            Exit Sub
                        End If
                    End If
                End If
            End With

            Try
                puComms.CommsPort.BaudRate = 230400
            Catch ex As Exception
            End Try
        End If

        ShowStatus("Ready")
    End Sub

    ''' <summary>
    ''' Returns the server's version list as text lines, skipping lines that start with an
    ''' apostrophe. The request times out after 5000 ms. On any error it shows a message and returns
    ''' the lines read so far, possibly none.
    ''' </summary>
    Public Function GetVersions() As ArrayList
        Dim Versions As New ArrayList
        Try
            Dim myUri As Uri = New Uri("http://www.firmware-host.example/Prime/Firmware/Versions.txt")
            Dim myWebRequest As HttpWebRequest = Net.HttpWebRequest.CreateDefault(myUri)
            myWebRequest.Timeout = 5000
            myWebRequest.Method = WebRequestMethods.Http.Get
            Dim myWebResponse As HttpWebResponse = myWebRequest.GetResponse()
            Dim sr As StreamReader = New StreamReader(myWebResponse.GetResponseStream())
            Dim t As String
            Do Until sr.EndOfStream
                t = sr.ReadLine
                If Not t.StartsWith("'") Then Versions.Add(t)
            Loop
            sr.Close()
        Catch ex As Exception
            MsgBox("Problem reading versions from server - " + ex.Message)
        End Try
        Return Versions
    End Function

    ''' <summary>
    ''' Returns the hex reader's result for the downloaded file, or 0 after a message box if the
    ''' request or the read throws.
    ''' </summary>
    Public Function ReadHexFileFromServer(ByVal Filename As String) As Integer
        Dim errornum As Integer = 0
        Try
            Dim myUri As Uri = New Uri("http://www.firmware-host.example/Prime/Firmware/" + Filename)
            Dim myWebRequest As HttpWebRequest = Net.HttpWebRequest.CreateDefault(myUri)
            myWebRequest.Timeout = 5000
            myWebRequest.Method = WebRequestMethods.Http.Get
            Dim myWebResponse As HttpWebResponse = myWebRequest.GetResponse()
            errornum = ReadHexFile(New StreamReader(myWebResponse.GetResponseStream), 0)
        Catch ex As Exception
            MsgBox("Problem reading firmware from server - " + ex.Message)
        End Try
        Return errornum
    End Function

    ''' <summary>
    ''' Finds a unit and lists the server firmware that suits it. In Auto mode each entry of the
    ''' port list is tried until one answers. A unit answers either to GetVersion, meaning
    ''' application firmware, or, after the switch to 250000 baud, to the bootloader query.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim version As UShort
        If (My.Settings.CommPort = "Auto") Then
            'go through all ports and try to find a prime
            For Each item In cbCommPort.Items
                CommsInit(CStr(item))
                If (CommPortOpen()) Then
                    version = GetVersion()
                    If (version > 0) Then
                        ShowStatus("Prime V" + Format(version, "X") + " detected")
                        Exit For
                    Else
                        puComms.CommsPort.BaudRate = 250000
                        GetBootloaderVersion()
                        version = BootloaderVersion
                        If (version > 0) Then
                            ' Keeping only the top nibble reduces a bootloader version to its
                            ' family, e.g. &H1201 becomes &H1000, so every same-family server
                            ' version except &H1000 itself counts as newer.
                            version = version And &HF000
                            Exit For
                        Else
                            ' The port is closed only when neither query answered, so after a
                            ' detection it stays open for the update.
                            CommsClose()
                        End If
                    End If
                End If
            Next
        Else
            CommsInit(My.Settings.CommPort)
            If (CommPortOpen()) Then
                version = GetVersion()
                If (version > 0) Then
                    ShowStatus("Prime V" + Format(version, "X") + " detected")
                Else
                    puComms.CommsPort.BaudRate = 250000
                    GetBootloaderVersion()
                    version = BootloaderVersion
                    If (version > 0) Then
                        version = version And &HF000
                    Else
                        CommsClose()
                    End If
                End If
            End If
        End If

        If (version > 0) Then
            Versions = GetVersions()
            ' Keeps same-family entries that are newer, or all same-family entries when
            ' ALLVersions is checked, and removes the rest. The version is read as hex from the
            ' text after "_", or else from the last four characters, so "fw_1205" and "x1205" both
            ' give &H1205. i advances only for kept entries, because Remove shifts the later
            ' entries down one place.
            Dim i As Integer = 0
            Dim ver As UShort
            Dim vStr As String
            Dim count As Integer = 0
            While i < Versions.Count
                vStr = Versions(i)
                If (vStr.Contains("_")) Then
                    ver = Val("&H" + vStr.Substring(vStr.IndexOf("_") + 1))
                ElseIf vStr.Length >= 4 Then
                    ver = Val("&H" + vStr.Substring(vStr.Length - 4))
                Else
                    ver = Val("&H" + vStr)
                End If

                If ((ver And &HF000) = (version And &HF000)) Then
                    ' count includes family matches that are then dropped as older, so the
                    ' messages below can tell "no compatible" apart from "no newer".
                    count += 1
                    If (ver > version) OrElse ALLVersions.Checked Then
                        i += 1
                    Else
                        Versions.Remove(vStr)
                    End If
                Else
                    Versions.Remove(vStr)
                End If
            End While

            ' cbVersion gets one label per remaining entry, in the same order, which
            ' cbVersion_SelectedIndexChanged relies on to map an index back to a file name.
            If (Versions.Count > 0) Then
                cbVersion.Items.Clear()
                For Each vItem In Versions
                    If vItem.Contains("_") Then
                        ver = Val("&H" & vItem.Substring(vItem.IndexOf("_") + 1))
                    ElseIf vItem.Length >= 4 Then
                        ver = Val("&H" & vItem.Substring(vItem.Length - 4))
                    Else
                        ver = Val("&H" & vItem)
                    End If
                    Dim vstr2 As String = Format(ver And &HFF, "X")
                    If vstr2.Length < 2 Then vstr2 = "0" + vstr2
                    ' The label shows bits 12 and 13 after the name, bits 8 to 11 as a decimal
                    ' major number, and the low byte as two hex digits, so &H1205 ends in "1
                    ' V2.05".
                    vstr2 = "Prime" + Format((ver >> 12) And &H3, "") + " V" + Format((ver >> 8) And &HF, "") + "." + vstr2
                    cbVersion.Items.Add(vstr2)
                Next
                lblDownload.Visible = True
                lblVersion.Visible = True
                cbVersion.Visible = True
            ElseIf (count = 0) Then
                MsgBox("No compatible firmware found")
            Else
                MsgBox("No newer firmware found")
            End If
        Else
            CommsClose()
            MsgBox("No Prime detected")
        End If
    End Sub

    Private Sub cbVersion_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cbVersion.SelectedIndexChanged
        ' An index of -1, as when nothing is selected after the list is cleared, is ignored. After
        ' confirmation, the chosen entry plus ".hex" is downloaded first. Only then is the unit
        ' reset into the bootloader, erased and programmed. Success closes the form, and any
        ' failure after a good download sets the baud rate back to 230400.
        If (cbVersion.SelectedIndex >= 0) AndAlso (MsgBox("Are you sure you want to download?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes) Then
            Dim Filename As String
            Filename = Versions(cbVersion.SelectedIndex) & ".hex"

            ShowStatus("Reading firmware")
            If (ReadHexFileFromServer(Filename) > 0) Then
                If (BootloaderConnect()) AndAlso (ErasePic() > 0) AndAlso (ProgramPic() > 0) Then
                    Close()
                    Exit Sub
                End If
                Try
                    puComms.CommsPort.BaudRate = 230400
                Catch ex As Exception
                End Try
            End If
            ShowStatus("Ready")
        End If
    End Sub
End Class
