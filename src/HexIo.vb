''' <summary>
''' Loads an Intel HEX text stream into module-level buffers that callers read afterwards.
''' ReadHexFile fills the code image with &amp;HFF and resets its address range, then parses each
''' line that starts with a colon. Extended linear address records pick a 64 KB page, and data
''' records route each byte by that page into CodeBuffer, IdLoc or ConfigBytes. IdMin, IdMax,
''' ConfigMin and ConfigMax are only widened here, never reset. The stream is closed before either
''' return: 1 after an end-of-file record, 0 when the lines simply run out.
''' </summary>
Module HexIo
    Public PageAddress As Integer

    Public CodeBuffer(&H20000) As Byte
    Public CodeMin As Long, CodeMax As Long
    Public IdLoc(8) As Byte, IdMin As UShort, IdMax As UShort
    Public ConfigBytes(16) As Byte, ConfigMin As UShort, ConfigMax As UShort

    Public Function ReadHexFile(ByVal finput As System.IO.StreamReader, Optional ByVal LowAddr As UInt32 = 0) As Integer
        Dim InputBuffer As String

        Dim InstAddr As Integer
        Dim NumBytes As Integer
        Dim PageAddr As Integer
        Dim RecType As Integer
        Dim FullAddr As UInt32

        ' An inverted range makes the first data byte set both ends; with no data bytes the range
        ' stays &HFFFFFF to 0.
        CodeMin = &HFFFFFF
        CodeMax = &H0
        PageAddress = 0

        For InstAddr = 0 To &H1FFFF
            CodeBuffer(InstAddr) = &HFF
        Next

        While finput.EndOfStream = False
            InputBuffer = finput.ReadLine

            If InputBuffer.StartsWith(":") = True Then
                ' Fixed layout: count at chars 1-2, 16-bit address at 3-6, type at 7-8, data from
                ' char 9 at two hex digits per byte, so ":10010000" gives 16 bytes from &H0100,
                ' type 0.
                NumBytes = Val("&H" & InputBuffer.Substring(1, 2))
                PageAddr = Val("&H" & InputBuffer.Substring(3, 2))

                PageAddr = PageAddr * &H100
                PageAddr = PageAddr + Val("&H" & InputBuffer.Substring(5, 2))
                RecType = Val("&H" & InputBuffer.Substring(7, 2))

                If RecType = 0 Then
                    Dim InputCnt As Integer

                    For InputCnt = 0 To NumBytes - 1
                        If PageAddress < &H20 Then
                            FullAddr = PageAddress
                            FullAddr = FullAddr * &H10000
                            FullAddr = FullAddr + PageAddr
                            ' The range counts bytes below LowAddr too, though they are not
                            ' stored; page 1, offset &H0100 gives FullAddr &H10100.
                            If FullAddr < CodeMin Then CodeMin = FullAddr
                            If FullAddr > CodeMax Then CodeMax = FullAddr

                            If FullAddr >= LowAddr Then
                                CodeBuffer(PageAddress * &H10000 + PageAddr) = Val("&H" & InputBuffer.Substring(InputCnt * 2 + 9, 2))
                            End If
                        ElseIf PageAddress = &H20 Then
                            IdLoc(PageAddr) = Val("&H" & InputBuffer.Substring(InputCnt * 2 + 9, 2))
                            If PageAddr < IdMin Then IdMin = PageAddr
                            If PageAddr > IdMax Then IdMax = PageAddr
                        ElseIf PageAddress = &H30 Then
                            ConfigBytes(PageAddr) = Val("&H" & InputBuffer.Substring(InputCnt * 2 + 9, 2))
                            If PageAddr < ConfigMin Then ConfigMin = PageAddr
                            If PageAddr > ConfigMax Then ConfigMax = PageAddr
                        End If
                        PageAddr = PageAddr + 1
                    Next
                ElseIf RecType = 4 Then
                    ' The page comes from the record's first data word, so ":020000040001F9"
                    ' selects page 1.
                    PageAddress = Val("&H" & InputBuffer.Substring(9, 4))
                ElseIf RecType = 1 Then
                    finput.Close()
                    Return 1        'Assume this is the end of file marker.
                End If
            End If
        End While

        finput.Close()

        Return 0
    End Function
End Module
