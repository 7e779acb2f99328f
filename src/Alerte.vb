''' <summary>
''' Holds one overdue loan: borrower, two-word category, tool, quantity, loan date and return
''' deadline.
''' </summary>
Public Class Alerte

    Public Property Personne As String
    Public Property Categorie As String
    Public Property Outil As String
    Public Property Quantite As Integer
    Public Property DateEmprunt As Date
    Public Property Limite As Date

End Class
