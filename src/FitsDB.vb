Option Strict Off
Option Explicit On

''' <summary>Holder of the program's main connection.</summary>
Module FitsDB
    ''' <summary>Built by InitAP7Prog as New FitsConnection(gCnt, gCntStr).</summary>
    Public goFC As FitsConnection
End Module
