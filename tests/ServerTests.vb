''' <summary>
''' Tests frmMain's firmware download against the firmware server process started before each test.
''' StandIn.Server makes that process the default web proxy, so frmMain's requests reach it. The
''' Update helper also starts a PRIME unit on a port, selects that port in the form and clicks
''' Button1. It then reads which versions the form offers, which depends on the unit's firmware and
''' the ALLVersions box. Other tests load a hex file from the server into the shared CodeBuffer, or
''' count the dialogs a selection opens.
''' </summary>
Public Class ServerTests
    Private Server As StandIn
    Private Unit As StandIn

    <SetUp>
    Public Sub StartServer()
        Server = StandIn.Server()
    End Sub

    <TearDown>
    Public Sub StopStandIns()
        ' The unit exists only in tests that used Update, so it is checked for Nothing, while the
        ' server from SetUp is always disposed.
        If Unit IsNot Nothing Then Unit.Dispose()
        Unit = Nothing
        Server.Dispose()
    End Sub

    <Test>
    Public Sub GetVersionsSkipsCommentLines()
        Assert.That(New frmMain().GetVersions(), [Is].EqualTo({"Prime2_2104", "Prime2_2106", "Prime1107"}))
    End Sub

    ''' <summary>Presses Update with the unit on its port and returns the versions offered.</summary>
    Private Function Update(ByVal Firmware As String, ByVal AllVersions As Boolean) As Object()
        Dim link As String = Nothing, image As String = Nothing
        Unit = StandIn.Prime(Firmware, link, image)
        Dim form As New frmMain()
        form.Show()
        ' The unit's link path is added by hand so the form can select it as its comm port.
        form.cbCommPort.Items.Add(link)
        form.cbCommPort.SelectedItem = link
        form.ALLVersions.Checked = AllVersions
        form.Button1.PerformClick()
        ' The items are copied before Close, since the form is gone afterwards.
        Dim offered As Object() = form.cbVersion.Items.Cast(Of Object).ToArray()
        form.Close()
        Return offered
    End Function

    <Test>
    Public Sub UpdateOffersNewerVersionsOfTheUnitsFamily()
        ' A unit running 2105 is offered only the newer 1.06 of its family, not 1.04.
        Assert.That(Update("2105", False), [Is].EqualTo({"Prime2 V1.06"}))
    End Sub

    <Test>
    Public Sub UpdateOffersTheWholeFamilyWithAllVersions()
        Assert.That(Update("2105", True), [Is].EqualTo({"Prime2 V1.04", "Prime2 V1.06"}))
    End Sub

    <Test>
    Public Sub UpdateOffersTheWholeFamilyToAUnitInItsBootloader()
        ' A unit sitting in its bootloader reports no firmware version, so the whole family is
        ' offered, as with ALLVersions.
        Assert.That(Update("none", False), [Is].EqualTo({"Prime2 V1.04", "Prime2 V1.06"}))
    End Sub

    <Test>
    Public Sub OnlyAChosenVersionAsksToDownload()
        Dim form As New frmMain()
        form.cbVersion.Items.Add("Prime2 V1.06")
        ' Selecting a version opens one modal dialog; clearing the selection to -1 opens none.
        Assert.That(StandIn.DismissingDialogs(Sub() form.cbVersion.SelectedIndex = 0), [Is].EqualTo(1))
        Assert.That(StandIn.DismissingDialogs(Sub() form.cbVersion.SelectedIndex = -1), [Is].EqualTo(0))
    End Sub

    <Test>
    Public Sub ReadHexFileFromServerFillsTheCodeBuffer()
        Assert.That(New frmMain().ReadHexFileFromServer("Prime2_2104.hex"), [Is].EqualTo(1))
        Assert.That(CodeBuffer(&H40), [Is].EqualTo(Asc("V")))
        ' CodeBuffer(&HF) holding &HF shows this byte came from the served file instead of staying
        ' &HFF.
        Assert.That(CodeBuffer(&HF), [Is].EqualTo(&HF))
    End Sub

    <Test>
    Public Sub ReadHexFileFromServerGivesZeroForAMissingFile()
        Dim result As Integer = -1
        ' The failure opens a dialog, which DismissingDialogs closes so that the call can return
        ' its 0.
        StandIn.DismissingDialogs(Sub() result = New frmMain().ReadHexFileFromServer("Missing.hex"))
        Assert.That(result, [Is].EqualTo(0))
    End Sub
End Class
