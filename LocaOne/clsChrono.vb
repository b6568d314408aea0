''' <summary>
''' Chronomètre des temps de traitement, écrit dans le journal pour l'optimisation.
''' </summary>
Public Class clsChrono
    Private mChrono As New Stopwatch
    Private mMillisecondes As Boolean

    ''' <summary>
    ''' pDemarrer lance la mesure tout de suite ; pMillisecondes ajoute les millisecondes au texte.
    ''' </summary>
    Public Sub New(ByVal pDemarrer As Boolean, ByVal pMillisecondes As Boolean)
        mMillisecondes = pMillisecondes
        If pDemarrer Then mChrono.Start()
    End Sub

    ''' <summary>
    ''' Temps écoulé depuis le départ, en hh:mm:ss (et .fff si demandé).
    ''' </summary>
    Public Overrides Function ToString() As String
        If mMillisecondes Then Return mChrono.Elapsed.ToString("hh\:mm\:ss\.fff")
        Return mChrono.Elapsed.ToString("hh\:mm\:ss")
    End Function
End Class
