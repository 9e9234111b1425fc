''' <summary>
''' Drives the serial link against a PRIME process started by StandIn.Prime. StartUnit opens the
''' port through CommsInit at the link path that Prime returns. Each test then calls the shared
''' comms routines or frmMain methods and checks what the unit printed, what the routines return, or
''' the flash image the unit writes. TearDown disposes the unit, which also closes the port, so
''' every test starts without an open link.
''' </summary>
Public Class SerialLinkTests
    Private Unit As StandIn
    Private Link As String
    Private Image As String

    Private Sub StartUnit(ByVal Firmware As String)
        ' Prime fills Link and Image by reference; Link must be set before CommsInit opens it.
        Unit = StandIn.Prime(Firmware, Link, Image)
        CommsInit(Link)
        Assert.That(CommPortOpen(), [Is].True)
    End Sub

    <TearDown>
    Public Sub StopUnit()
        If Unit IsNot Nothing Then Unit.Dispose()
        Unit = Nothing
    End Sub

    <Test>
    Public Sub RecordsAreFramedEscapedAndChecked()
        StartUnit("2105")
        CommsTxRecord(1, 0, Nothing)
        CommsTxRecord(5, &H1B2A, New Byte() {42})
        ' The StandIn constructor has already waited for the unit's first line, so that line is
        ' skipped and only the two records are compared.
        StandIn.WaitFor(Function() Unit.Lines.Count >= 3)
        Assert.That(Unit.Lines.Skip(1), [Is].EqualTo({"2a000100004c", "2a01051b6a1b5b1b6ad8"}))
    End Sub

    <Test>
    Public Sub GetVersionReadsTheFirmwareVersion()
        StartUnit("2105")
        Assert.That(New frmMain().GetVersion(), [Is].EqualTo(&H2105))
    End Sub

    ''' <summary>
    ''' No unit is started here, so the timeout stops the test if GetVersion waits for an answer
    ''' that never comes.
    ''' </summary>
    <Test, Timeout(10000)>
    Public Sub GetVersionIsZeroWithNoOpenPort()
        CommsClose()
        Assert.That(New frmMain().GetVersion(), [Is].EqualTo(0))
    End Sub

    <Test>
    Public Sub GetBootloaderVersionReadsVersionAndBootAddress()
        ' With firmware "none" the unit answers as its bootloader, reporting version &H2201 and
        ' boot address &H1F000.
        StartUnit("none")
        Call New frmMain().GetBootloaderVersion()
        Assert.That(BootloaderVersion, [Is].EqualTo(&H2201))
        Assert.That(BootAddress, [Is].EqualTo(&H1F000))
    End Sub

    <Test>
    Public Sub GetBootloaderVersionIsZeroWhenNothingAnswers()
        StartUnit("2105")
        ' Presetting 1 proves that GetBootloaderVersion writes 0 when the running firmware does
        ' not answer, instead of leaving the old value.
        BootloaderVersion = 1
        Call New frmMain().GetBootloaderVersion()
        Assert.That(BootloaderVersion, [Is].EqualTo(0))
    End Sub

    <Test>
    Public Sub ConnectEraseAndProgramWriteTheCodeBuffer()
        StartUnit("2105")
        Dim form As New frmMain()
        Assert.That(ReadHexFile(New StreamReader(Path.Combine(StandIn.Stubs, "firmware", "Prime", "Firmware", "Prime2_2106.hex"))), [Is].EqualTo(1))
        Assert.That(form.BootloaderConnect(), [Is].True)
        Assert.That(form.ErasePic(), [Is].EqualTo(1))
        Assert.That(form.ProgramPic(), [Is].EqualTo(1))
        ' The unit writes its flash to Image, so the test waits until the file holds the full
        ' &H20000 bytes before comparing.
        StandIn.WaitFor(Function() File.Exists(Image) AndAlso New FileInfo(Image).Length = &H20000)
        ' Only bytes below BootAddress are compared with the code buffer that was loaded from the
        ' hex file.
        Assert.That(File.ReadAllBytes(Image).Take(BootAddress), [Is].EqualTo(CodeBuffer.Take(BootAddress)))
        Assert.That(CodeBuffer(&H1000), [Is].EqualTo(Asc("V")))
    End Sub
End Class
