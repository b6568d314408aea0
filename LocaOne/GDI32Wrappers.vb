''' <summary>
''' Régions de fenêtre pour frmMessageBulle, faites avec System.Drawing (GraphicsPath, Region).
''' Chaque région créée reçoit un handle ; DeleteObject la libère.
''' </summary>
Public NotInheritable Class GDI32Wrappers

    Private Shared mRegions As New Dictionary(Of IntPtr, Region)
    Private Shared mDernierHandle As Integer = 0

    ''' <summary>
    ''' Rectangle (x1, y1)-(x2, y2) aux coins arrondis par une ellipse de w sur h pixels.
    ''' </summary>
    Public Shared Function CreateRoundRectRgn(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal w As Integer, ByVal h As Integer) As IntPtr
        Dim lChemin As New Drawing2D.GraphicsPath
        w = Math.Min(w, x2 - x1)
        h = Math.Min(h, y2 - y1)
        If w <= 0 OrElse h <= 0 Then
            lChemin.AddRectangle(New Rectangle(x1, y1, x2 - x1, y2 - y1))
        Else
            lChemin.AddArc(x1, y1, w, h, 180, 90)
            lChemin.AddArc(x2 - w, y1, w, h, 270, 90)
            lChemin.AddArc(x2 - w, y2 - h, w, h, 0, 90)
            lChemin.AddArc(x1, y2 - h, w, h, 90, 90)
            lChemin.CloseFigure()
        End If
        SyncLock mRegions
            mDernierHandle += 1
            mRegions(New IntPtr(mDernierHandle)) = New Region(lChemin)
            Return New IntPtr(mDernierHandle)
        End SyncLock
    End Function

    Public Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
        SyncLock mRegions
            If Not mRegions.ContainsKey(hObject) Then Return False
            mRegions(hObject).Dispose()
            mRegions.Remove(hObject)
            Return True
        End SyncLock
    End Function

    Friend Shared Function GetRegion(ByVal hRgn As IntPtr) As Region
        SyncLock mRegions
            If mRegions.ContainsKey(hRgn) Then Return mRegions(hRgn)
            Return Nothing
        End SyncLock
    End Function
End Class
