Namespace Global.IXVINOR_Waiter

    ''' <summary>
    ''' Fenêtre d'attente non modale affichée pendant un traitement long
    ''' </summary>
    Public Class clsWaiter
        Private mForm As System.Windows.Forms.Form

        ''' <summary>
        ''' Affiche la fenêtre avec le texte
        ''' </summary>
        ''' <param name="pPos">position : "CC" centrée à l'écran, sinon près du formulaire actif</param>
        Public Sub Show(ByVal pText As String, ByVal pPos As String)
            Close()
            mForm = New System.Windows.Forms.Form With {.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow, .ControlBox = False, .ShowInTaskbar = False, .TopMost = True, .Width = 320, .Height = 110, .Text = ""}
            mForm.StartPosition = If(pPos = "CC", System.Windows.Forms.FormStartPosition.CenterScreen, System.Windows.Forms.FormStartPosition.WindowsDefaultLocation)
            mForm.Controls.Add(New System.Windows.Forms.Label With {.Text = pText, .Dock = System.Windows.Forms.DockStyle.Fill, .TextAlign = System.Drawing.ContentAlignment.MiddleCenter})
            mForm.Show()
            System.Windows.Forms.Application.DoEvents()
        End Sub

        ''' <summary>Ferme la fenêtre ; sans effet si elle est déjà fermée</summary>
        Public Sub Close()
            If mForm Is Nothing Then Exit Sub
            mForm.Close()
            mForm.Dispose()
            mForm = Nothing
        End Sub
    End Class

End Namespace

Namespace Global.MG2S_Waiter

    ''' <summary>La fenêtre d'attente sous son ancien nom</summary>
    Public Class clsWaiter
        Inherits IXVINOR_Waiter.clsWaiter
    End Class

End Namespace
