Option Strict Off
Option Explicit On

''' <summary>
''' The VB6 App object: the program ID, the program's folder and its build date. A class, not a
''' Module: a Module would make its Path answer the unqualified Path.GetFileName(...) that the
''' code writes for System.IO.Path.
''' </summary>
Public NotInheritable Class App

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Program ID (AP220, AP209, AP301), set by Sub Main from its argument; until then the name
    ''' of the program file.
    ''' </summary>
    Public Shared Property EXEName As String = System.IO.Path.GetFileNameWithoutExtension(ExeFile())

    ''' <summary>Folder of the program file, without a trailing separator.</summary>
    Public Shared ReadOnly Property Path As String
        Get
            Return System.IO.Path.GetDirectoryName(ExeFile())
        End Get
    End Property

    ''' <summary>Date and time the program file was built, as yyyy/MM/dd HH:mm.</summary>
    Public Shared ReadOnly Property UpdateDate As String
        Get
            Return Format(System.IO.File.GetLastWriteTime(ExeFile()), "yyyy/MM/dd HH:mm")
        End Get
    End Property

    ''' <summary>The program file where it was started from (not a shadow copy).</summary>
    Private Shared Function ExeFile() As String
        Return New Uri(GetType(App).Assembly.CodeBase).LocalPath
    End Function

End Class
