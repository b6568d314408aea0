''' <summary>
''' Réglages de fenêtre demandés par frmMessageBulle (style étendu, transparence, forme), faits
''' avec les moyens de Windows Forms : l'opacité passe par Form.Opacity et la forme par
''' Control.Region. Le style étendu de chaque fenêtre est gardé ici, par handle.
''' </summary>
Public NotInheritable Class User32Wrappers

    Public Enum GWL As Integer
        ExStyle = -20
    End Enum

    Public Enum WS_EX As Integer
        Transparent = &H20
        Layered = &H80000
    End Enum

    Public Enum LWA As Integer
        ColorKey = 1
        Alpha = 2
    End Enum

    Private Shared mStyles As New Dictionary(Of IntPtr, Integer)

    Public Shared Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As GWL) As Integer
        Dim lStyle As Integer = 0
        mStyles.TryGetValue(hWnd, lStyle)
        Return lStyle
    End Function

    ''' <summary>
    ''' Range le nouveau style de la fenêtre et rend l'ancien.
    ''' </summary>
    Public Shared Function SetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As GWL, ByVal dwNewLong As Integer) As Integer
        Dim lAncien As Integer = GetWindowLong(hWnd, nIndex)
        mStyles(hWnd) = dwNewLong
        Return lAncien
    End Function

    ''' <summary>
    ''' bAlpha va de 0 (invisible) à 255 (opaque). Il ne s'applique qu'à une fenêtre de style
    ''' Layered, comme sous Windows.
    ''' </summary>
    Public Shared Function SetLayeredWindowAttributes(ByVal hWnd As IntPtr, ByVal crKey As Integer, ByVal bAlpha As Integer, ByVal dwFlags As LWA) As Boolean
        Dim lForm As Form = TryCast(Control.FromHandle(hWnd), Form)
        If lForm Is Nothing OrElse (GetWindowLong(hWnd, GWL.ExStyle) And WS_EX.Layered) = 0 Then Return False
        If (dwFlags And LWA.Alpha) <> 0 Then lForm.Opacity = Math.Max(0, Math.Min(255, bAlpha)) / 255
        Return True
    End Function

    ''' <summary>
    ''' Donne à la fenêtre la forme de la région hRgn (créée par GDI32Wrappers). La fenêtre en
    ''' garde sa propre copie, la région peut donc être supprimée ensuite.
    ''' </summary>
    Public Shared Function SetWindowRgn(ByVal hWnd As IntPtr, ByVal hRgn As IntPtr, ByVal bRedraw As Boolean) As Integer
        Dim lControl As Control = Control.FromHandle(hWnd)
        Dim lRegion As Region = GDI32Wrappers.GetRegion(hRgn)
        If lControl Is Nothing Then Return 0
        lControl.Region = If(lRegion Is Nothing, Nothing, lRegion.Clone())
        If bRedraw Then lControl.Invalidate()
        Return 1
    End Function
End Class
