Module puGlobals
    ''' <summary>
    ''' Holds Nothing until some code assigns a list.
    ''' </summary>
    Public Versions As ArrayList
End Module
