''' <summary>
''' ArrayList of distinct values (the document series met while generating documents).
''' </summary>
Public Class MG2SCollectionArrayList
    Inherits ArrayList

    ''' <summary>
    ''' Adds pValeur only when the list does not hold it yet.
    ''' </summary>
    Public Sub AddDistinct(ByVal pValeur As Object)
        If Not Contains(pValeur) Then Add(pValeur)
    End Sub

End Class

''' <summary>
''' The same list under its newer name; it can be held in a MG2SCollectionArrayList field.
''' </summary>
Public Class IXVINORCollectionArrayList
    Inherits MG2SCollectionArrayList
End Class
