''' <summary>
''' Holds one alert line with every column kept as text, including the duration. Its Load handler
''' has an empty body.
''' </summary>
Public Class lignealerte

    Public Property Personne As String
    Public Property Categorie As String
    Public Property Outil As String
    Public Property Quantite As String
    Public Property Duree As String
    Public Property Emprunt As String
    Public Property Limite As String

    Private Sub lignealerte_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub


End Class
