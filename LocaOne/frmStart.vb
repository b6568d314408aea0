''' <summary>
''' Chien de garde de LocaOne : Main l'arme une fois connecté, DoQuit et DoUrgentQuit l'arrêtent.
''' À chaque tic il vérifie que SAP Business One répond encore ; sinon il ferme LocaOne par
''' DoUrgentQuit.
''' </summary>
Public NotInheritable Class frmStart

    Public Shared WithEvents TimerWatchDog As New System.Windows.Forms.Timer With {.Interval = 10000}

    Private Shared Sub TimerWatchDog_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerWatchDog.Tick
        Try
            ' Lire la liste des fenêtres ouvertes échoue quand le client ne répond plus.
            If SBOapp IsNot Nothing AndAlso SBOapp.Forms.Count >= 0 Then Exit Sub
        Catch ex As Exception
        End Try
        DoUrgentQuit("LocaOne : SAP Business One ne répond plus." & vbCrLf & "Fermeture de LocaOne...")
    End Sub
End Class
