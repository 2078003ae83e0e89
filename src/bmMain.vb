Option Strict Off
Option Explicit On

''' <summary>The start of the three programs.</summary>
Module bmMain

    ''' <summary>
    ''' The first argument is the program ID (AP220 when none, AP209, AP301), which App.EXEName
    ''' answers from here on. InitAP7Prog does the rest of the start; then the program's main
    ''' window runs.
    ''' </summary>
    Public Sub Main(ByVal psArgs() As String)
        App.EXEName = "AP220"
        If psArgs.Length > 0 AndAlso Trim(psArgs(0)) <> "" Then App.EXEName = UCase(Trim(psArgs(0)))
        InitAP7Prog(True)
        Select Case App.EXEName
            Case "AP209"
                Application.Run(My.Forms.fmAP209)
            Case "AP301"
                Application.Run(My.Forms.fmAP301)
            Case Else
                Application.Run(My.Forms.fmAP220)
        End Select
    End Sub

End Module
