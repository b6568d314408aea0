' Exception whose ShowInMsgBox flag, False unless passed, marks the message for a message box.
Option Explicit On

Public Class ExceptionAnnulation
    Inherits Exception
    Public ShowInMsgBox As Boolean
    Public Sub New(message As String, Optional ShowMsgBox As Boolean = False)
        MyBase.New(message)
        ShowInMsgBox = ShowMsgBox
    End Sub
End Class
