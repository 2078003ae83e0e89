Imports AP220

''' <summary>
''' The program's own start, run once for all tests against the test database (test.sh sets
''' AP7_DB=ap220_test): AP220's, or psProgID's (AP209, AP301) for a run of that program alone;
''' and the helpers the tests share.
''' </summary>
Public Module TestEnv
    Private mbStarted As Boolean

    Public Sub Start(Optional ByVal psProgID As String = "AP220")
        If mbStarted Then Return
        ' The runner moves into the folder of the test assembly: back to the working folder run/
        ' that test.sh chose, where the program's C:\... paths and its stand-ins' files are.
        IO.Directory.SetCurrentDirectory(IO.Path.Combine(App.Path, "..", "run"))
        App.EXEName = psProgID
        InitAP7Prog(True)
        mbStarted = True
    End Sub

    ''' <summary>Runs SQL with @p0, @p1, ... taken from pvValues.</summary>
    Public Function Sql(ByVal psSQL As String, ByVal ParamArray pvValues() As Object) As FitsRS
        Return goFC.Run(psSQL, 0, pvValues)
    End Function

    ''' <summary>
    ''' Answers the next modal window named psForm by clicking its button psButton, from a timer
    ''' on the calling thread (the modal loop of ShowDialog runs it).
    ''' </summary>
    Public Sub Answer(ByVal psForm As String, ByVal psButton As String)
        Dim loTimer As New Timer With {.Interval = 100}
        AddHandler loTimer.Tick, Sub()
                                     For Each loForm As Form In Application.OpenForms
                                         If loForm.Name = psForm AndAlso loForm.Visible Then
                                             loTimer.Stop()
                                             CType(loForm.Controls.Find(psButton, True)(0), Button).PerformClick()
                                             Exit For
                                         End If
                                     Next
                                 End Sub
        loTimer.Start()
    End Sub
End Module
