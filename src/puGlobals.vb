''' <summary>
''' Declares three shared fields; the ArrayList stays Nothing until assigned.
''' </summary>
Module puGlobals
    Public Versions As ArrayList
    Public BootloaderVersion As Integer
    Public BootAddress As Integer
End Module
