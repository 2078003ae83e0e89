' Stand-in for the ComponentOne Sizer (C1.Win.C1Sizer.C1SizerLight). It only keeps the settings
' the designers and forms give it; the forms keep the layout their designers set.
Imports System.ComponentModel

Namespace C1.Win.C1Sizer

    Public Class C1SizerLight
        Inherits Component
        Implements ISupportInitialize

        Private mvAutoResize As New Dictionary(Of Control, Boolean)

        Public Property Enabled As Boolean = True
        Public Property ResizeFonts As Boolean = True

        Public Sub New(ByVal poContainer As IContainer)
            poContainer.Add(Me)
        End Sub

        Public Sub SetAutoResize(ByVal poControl As Control, ByVal pbValue As Boolean)
            mvAutoResize(poControl) = pbValue
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
