''' <summary>
''' Checks the CRC routine against a known check value and checks how ReadHexFile places Intel HEX
''' records. The records are read from in-memory text. The tests assert on the shared CodeBuffer,
''' IdLoc, ConfigBytes, CodeMin and CodeMax that ReadHexFile fills, and on its return code: 1 when
''' an end-of-file record is reached, 0 when none is reached.
''' </summary>
Public Class HexIoTests

    <Test>
    Public Sub CrcCalcGivesTheCcittCheckValue()
        Dim data() As Byte = Text.Encoding.ASCII.GetBytes("123456789")
        ' The ASCII bytes of "123456789" with the seed &HFFFF must give &H29B1, the well-known
        ' check value of CRC-16/CCITT with that seed.
        Assert.That(New frmMain().CrcCalc(data, &HFFFF, 0, 9), [Is].EqualTo(&H29B1))
    End Sub

    Private Shared Function Read(ByVal Hex As String, Optional ByVal LowAddr As UInt32 = 0) As Integer
        ' Wraps the text in a memory stream so ReadHexFile reads it like a file; LowAddr defaults
        ' to 0, so every address is kept.
        Return ReadHexFile(New StreamReader(New MemoryStream(Text.Encoding.ASCII.GetBytes(Hex))), LowAddr)
    End Function

    <Test>
    Public Sub ReadHexFilePlacesDataByAddressAndPage()
        Dim result As Integer = Read(":020010001234A8" & vbLf &
                                     ":020000040001F9" & vbLf &
                                     ":01000200AA53" & vbLf &
                                     ":020000040020DA" & vbLf &
                                     ":01000300BB41" & vbLf &
                                     ":020000040030CA" & vbLf &
                                     ":01000500CC2E" & vbLf &
                                     ":00000001FF" & vbLf &
                                     ":01000000EE11" & vbLf)
        Assert.That(result, [Is].EqualTo(1))
        Assert.That(CodeBuffer(&H10), [Is].EqualTo(&H12))
        Assert.That(CodeBuffer(&H11), [Is].EqualTo(&H34))
        Assert.That(CodeBuffer(&H10002), [Is].EqualTo(&HAA))
        ' Bytes that no record writes keep &HFF, as the neighbours of the two bytes at &H10 and
        ' &H11 show.
        Assert.That(CodeBuffer(&HF), [Is].EqualTo(&HFF))
        Assert.That(CodeBuffer(&H12), [Is].EqualTo(&HFF))
        Assert.That(CodeBuffer(0), [Is].EqualTo(&HFF), "nothing is read past the end-of-file record")
        ' Records under the pages set by the later extended address records go to IdLoc and
        ' ConfigBytes instead of CodeBuffer.
        Assert.That(IdLoc(3), [Is].EqualTo(&HBB))
        Assert.That(ConfigBytes(5), [Is].EqualTo(&HCC))
        ' CodeMin and CodeMax span only the code bytes, from &H10 to the &HAA at &H10002, so the
        ' ID and config records do not widen them.
        Assert.That(CodeMin, [Is].EqualTo(&H10))
        Assert.That(CodeMax, [Is].EqualTo(&H10002))
    End Sub

    <Test>
    Public Sub ReadHexFileStoresOnlyFullAddressesFromLowAddrUp()
        Read(":01000200AA53" & vbLf & ":020000040001F9" & vbLf & ":01000200AA53" & vbLf, &H1000)
        ' With LowAddr &H1000 the first record's full address of 2 is below the limit and is
        ' dropped. After the page record, the same record's full address is &H10002, so that copy
        ' is stored.
        Assert.That(CodeBuffer(2), [Is].EqualTo(&HFF))
        Assert.That(CodeBuffer(&H10002), [Is].EqualTo(&HAA))
    End Sub

    <Test>
    Public Sub ReadHexFileWithoutEndRecordReturnsZero()
        Assert.That(Read(":020010001234A8" & vbLf), [Is].EqualTo(0))
        ' Data read before the stream ends is still stored, even though the missing end record
        ' makes the result 0.
        Assert.That(CodeBuffer(&H11), [Is].EqualTo(&H34))
    End Sub
End Class
