''' <summary>
''' The daily alert run as the program's start calls it, in a new working directory each time, its
''' mails received by aiosmtpd. One class, so no two tests change the working directory at once.
''' </summary>
Public Class AlerteEmpruntsTests
    Implements IClassFixture(Of ServeurSmtp)

    ''' <summary>
    ''' One mail server serves every test in the class, so each test empties its mailbox before
    ''' checking what the run sent.
    ''' </summary>
    Private ReadOnly serveur As ServeurSmtp

    Public Sub New(serveur As ServeurSmtp)
        Me.serveur = serveur
    End Sub

    ''' <summary>
    ''' Each call moves into a new random temporary directory, so files such as lastsend.txt or a
    ''' PDF left by an earlier test cannot affect this one.
    ''' </summary>
    Private Sub Preparer(lignePort As String, blocage As String, ParamArray alertes() As String)
        Directory.SetCurrentDirectory(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName)
        CultureInfo.CurrentCulture = New CultureInfo("fr-CH")
        serveur.Vider()
        ' The padded, upper-case DUPONT key lets the first test check that names in alertes.txt
        ' still find their address when case and spacing differ.
        File.WriteAllText("config.ini", $"[Mails]
Host SMTP = 127.0.0.1
{lignePort}
smtp ssl=0
adresse emettrice=outillage@example.com
mot de passe=
[envoimail]
ouiounonclient={blocage}
[mailpersonnes]
  DUPONT   Jean =jean.dupont@example.com
Martin Claire=claire.martin@example.com
[signaturemail]
ligne1=Service outillage
ligne2=Atelier central", Encoding.GetEncoding(1252))
        File.WriteAllLines("alertes.txt", alertes, Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' The borrowing date is retard + 7 days back and the limit retard days back; for example,
    ''' retard 1 gives a limit of yesterday, and retard -3 gives a limit three days ahead.
    ''' </summary>
    Private Shared Function Ligne(personne As String, outil As String, retard As Integer) As String
        Return $"{personne} Outillage manuel {outil} 1 7 {Date.Today.AddDays(-retard - 7):dd.MM.yyyy} {Date.Today.AddDays(-retard):dd.MM.yyyy}"
    End Function

    <Fact>
    Public Sub LeTraitementEnvoieUneFoisParJourSesRetardsAChaquePersonneAyantUneAdresse()
        ' The title, header, separator, blank and too-short lines must not stop the run, and
        ' Bernard Paul has no address in config.ini.
        Preparer($"Port SMTP = {serveur.Port}", "non",
                 "Alerte emprunts du " & Date.Today.ToString("dd.MM.yyyy"),
                 "Personne Catégorie Outil Qté Durée Emprunt Limite",
                 "--------------------------------------------------",
                 "",
                 "Ligne trop courte",
                 Ligne("Dupont Jean", "Marteau", 1),
                 Ligne("Dupont  Jean", "Perceuse", 10),
                 Ligne("Dupont Jean", "Niveau", -3),
                 Ligne("Martin Claire", "Scie", 2),
                 Ligne("Bernard Paul", "Pince", 5))
        ' Four bytes are enough for the mail to carry an inline part whose content id is
        ' logoImage.
        File.WriteAllBytes("logo.png", {137, 80, 78, 71})

        AlerteEmprunts.Main()

        Dim courriers = serveur.Courriers()
        ' The addresses are sorted, so the order of sending does not matter, and Bernard Paul gets
        ' no mail.
        Assert.Equal({"claire.martin@example.com", "jean.dupont@example.com"}, courriers.Select(Function(c) c.To.ToString()).OrderBy(Function(a) a))
        Dim jean = courriers.Single(Function(c) c.To.ToString() = "jean.dupont@example.com")
        Dim positions = {">10 jours<", ">1 jour<", ">0 jours<", "Service outillage<br>", "Atelier central<br>"}.Select(Function(t) jean.HtmlBody.IndexOf(t)).ToList()
        Assert.DoesNotContain(-1, positions)
        ' Positions in ascending order mean the retard labels run from largest to smallest and
        ' come before the signature lines.
        Assert.Equal(positions.OrderBy(Function(p) p), positions)
        Assert.Contains(jean.BodyParts, Function(p) p.ContentId = "logoImage")
        Assert.Equal("Alerte_dupont_jean.pdf", jean.Attachments.Single().ContentDisposition.FileName)
        Assert.False(File.Exists("Alerte_bernard_paul.pdf"))
        ' After sending, lastsend.txt holds today's date in yyyy-MM-dd.
        Assert.Equal(Date.Today.ToString("yyyy-MM-dd"), File.ReadAllText("lastsend.txt"))

        ' A second run on the same day must send nothing.
        serveur.Vider()
        AlerteEmprunts.Main()
        Assert.Empty(serveur.Courriers())
    End Sub

    <Fact>
    Public Sub LeBlocageGlobalNEnvoieRien()
        ' With ouiounonclient=oui, no mail goes out and lastsend.txt is never written.
        Preparer($"Port SMTP = {serveur.Port}", "oui", Ligne("Martin Claire", "Scie", 2))

        AlerteEmprunts.Main()

        Assert.Empty(serveur.Courriers())
        Assert.False(File.Exists("lastsend.txt"))
    End Sub

    <Fact>
    Public Sub UnPortManquantOuUneDateMalFormeeArreteLeTraitementAvantLastsend()
        ' An empty port line fails before any send, and so does a limit of 32.13.
        Preparer("", "non", Ligne("Martin Claire", "Scie", 2))
        Assert.Throws(Of FormatException)(Sub() AlerteEmprunts.Main())
        Assert.False(File.Exists("lastsend.txt"))

        Preparer($"Port SMTP = {serveur.Port}", "non", "Martin Claire Outillage manuel Scie 1 7 01.12.2026 32.13.2026")
        Assert.Throws(Of FormatException)(Sub() AlerteEmprunts.Main())
        Assert.False(File.Exists("lastsend.txt"))
    End Sub

    <Fact>
    Public Sub LePdfPorteSonNumeroSurChaquePage()
        ' Fifty rows for one person are expected to fill exactly two PDF pages.
        Preparer($"Port SMTP = {serveur.Port}", "non", Enumerable.Range(1, 50).Select(Function(i) Ligne("Martin Claire", "Scie", i)).ToArray())

        AlerteEmprunts.Main()

        Dim pdf As New iTextSharp.text.pdf.PdfReader("Alerte_martin_claire.pdf")
        Assert.Equal(2, pdf.NumberOfPages)
        For page = 1 To 2
            Assert.Contains($"Page {page}", Encoding.ASCII.GetString(pdf.GetPageContent(page)))
        Next
    End Sub
End Class
