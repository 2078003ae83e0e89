Option Strict Off
Option Explicit On

''' <summary>
''' Alphanumeric keypad (card numbers, VAT numbers, invoice numbers), used through its default
''' instance: frmANumKey.ShowInput2(value, prompt[, proposed value]) and
''' frmANumKey.ShowInput(new value, old value). The frmNumKey form with digit and letter keys;
''' the same buttons (cmdOK, cmdCancel, txtInput) and the same answers.
''' </summary>
Public Class frmANumKey
    Inherits frmNumKey

    Public Sub New()
        MyBase.New("1234567890QWERTYUIOPASDFGHJKL-ZXCVBNM=/←", 10)
    End Sub

    ''' <summary>True: psValue = the text typed; False: cancelled, psValue unchanged.</summary>
    Public Function ShowInput2(ByRef psValue As Object, ByVal psPrompt As String, Optional ByVal psDefault As String = "") As Boolean
        ShowInput2 = MyBase.ShowInput(psValue, psPrompt, psDefault)
    End Function

    ''' <summary>Asks for a new value in place of psOldValue, which is shown and proposed.</summary>
    Public Shadows Function ShowInput(ByRef psNewValue As Object, ByVal psOldValue As String) As Boolean
        ShowInput = MyBase.ShowInput(psNewValue, _T("原值:", "") & psOldValue, psOldValue)
    End Function

End Class
