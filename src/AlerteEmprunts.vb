' Emails each borrower a list of their overdue loans, at most once per calendar day. Main calls
' LancerTraitement. It stops if lastsend.txt already holds today's date or the
' envoimail/ouiounonclient INI value is "oui"; otherwise it runs EnvoyerAlertes and then records
' today's date. EnvoyerAlertes parses alertes.txt, reads addresses and signature lines from
' config.ini, sorts loans by deadline and groups them by normalized name. For each borrower with a
' known address it builds an HTML table and a matching PDF, then hands both to EnvoyerMailHTML.
' Norm and FixAccents are applied to names from both files so they compare equal.
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Text

Public Class AlerteEmprunts

    ''' <summary>
    ''' This is a relative path, so it resolves against the working directory. It holds only the
    ''' date of the last completed run, in yyyy-MM-dd form.
    ''' </summary>
    Private Const FICHIER_DERNIER_ENVOI As String = "lastsend.txt"

    ' --- Démarrage du programme : lance le traitement du jour ---
    Public Shared Sub Main()
        Call New AlerteEmprunts().LancerTraitement()
    End Sub

    ''' <summary>
    ''' The date is written only after EnvoyerAlertes returns. An exception during parsing or
    ''' sending leaves the file as it was, so the next run sends every mail again.
    ''' </summary>
    Public Sub LancerTraitement()

        ' === 0) Lecture du fichier de date du dernier envoi ===
        If File.Exists(FICHIER_DERNIER_ENVOI) Then
            ' Trim drops a trailing newline or spaces, so the text must equal the exact yyyy-MM-dd
            ' string written at the end of this method.
            Dim dejaEnvoye As String = File.ReadAllText(FICHIER_DERNIER_ENVOI).Trim

            If dejaEnvoye = Date.Today.ToString("yyyy-MM-dd") Then
                ' Les mails ont déjà été envoyés aujourd'hui → on arrête immédiatement
                Return
            End If
        End If

        ' === 0M) Vérification du blocage global envoimail/ouiounonclient ===
        Dim blocage As String = lireINI2("envoimail", "ouiounonclient")
        ' The comparison is exact and case-sensitive, so only the lowercase value oui blocks
        ' sending.
        If blocage = "oui" Then
            ' Blocage global actif → arrêt immédiat sans aucun envoi
            Exit Sub
        End If


        ' === 1) Lancement normal du processus ===
        EnvoyerAlertes()

        ' === 2) Mémorisation : mails envoyés aujourd'hui ===
        File.WriteAllText(FICHIER_DERNIER_ENVOI, Date.Today.ToString("yyyy-MM-dd"))
    End Sub
    ' --- Lance le traitement complet ---
    Public Sub EnvoyerAlertes()

        ' config.ini is opened twice: addresses are read as UTF-8 and signature lines as code page
        ' 1252.
        Dim alertes As List(Of Alerte) = LireAlertes("alertes.txt")
        Dim emails As Dictionary(Of String, String) = LireEmails("config.ini")
        Dim signature As List(Of String) = LireSignature("config.ini")

        ' OrderBy is stable and GroupBy keeps first-seen order. Borrowers therefore come out
        ' ordered by their earliest deadline, and each borrower's rows stay in deadline order.
        alertes = alertes.OrderBy(Function(x) x.Limite).ToList()

        ' --- Groupement par personne ---
        Dim groupes = alertes.GroupBy(Function(a) a.Personne)

        For Each grp In groupes

            ' Personne was already normalized by LireAlertes, so this matches LireEmails keys
            ' built by the same Norm. Example: a file line starting "Jean DUPONT" and an INI key
            ' "jean  dupont" both become "jean dupont". The greeting also shows this lowercase
            ' form.
            Dim personne As String = Norm(grp.Key)

            ' Borrowers without an address get neither a mail nor a PDF, because the PDF is built
            ' later in this loop.
            If Not emails.ContainsKey(personne) Then
                ' Aucun email → on ignore
                Continue For
            End If

            Dim dest As String = emails(personne)

            ' --- Mise en forme HTML ---
            Dim html As New StringBuilder()

            ' HTML mobile-friendly
            html.AppendLine("<html><body style='font-family:Arial;max-width:700px;margin:auto;'>")

            ' Logo (réduction)
            html.AppendLine("<img src='cid:logoImage' style='width:40px;margin-bottom:15px;'>")

            ' Salutation
            html.AppendLine($"<h3>Bonjour {grp.Key},</h3>")
            html.AppendLine("Voici la liste des matériels dont la date limite de retour est dépassée :<br><br>")

            ' Tableau compact
            html.AppendLine("<div style='overflow-x:auto;'>")
            html.AppendLine("<table cellpadding='6' cellspacing='0' style='border-collapse:collapse;border:1px solid #999;width:100%;'>")

            ' En-tête
            html.AppendLine("<tr style='background-color:#e0e0e0;font-weight:bold;'>")
            ' There are six columns, in the same order as the cells each row appends and as the
            ' PDF headers.
            html.AppendLine("<td>Catégorie</td><td>Outil</td><td>Qté</td><td>Emprunt</td><td>Limite</td><td>Retard</td>")
            html.AppendLine("</tr>")

            ' Boucle lignes
            Dim bg As Boolean = False
            For Each a In grp

                ' The first row is white, and rows then alternate with light gray because bg flips
                ' after each pick.
                Dim couleur As String = If(bg, "#f8f8f8", "#ffffff")

                bg = Not bg

                ' This counts whole days from the deadline to today, floored at 0. A deadline 3
                ' days ago gives 3; a deadline still ahead gives a negative value that becomes 0.
                ' Rows are not filtered, so a loan not yet due is listed as 0 jours.
                Dim retardJours As Integer = Math.Max((Date.Today - a.Limite).Days, 0)

                Dim affichageRetard As String

                ' Only exactly 1 takes the singular; 0 and every larger value use jours.
                If retardJours = 1 Then
                    affichageRetard = "<span style='color:red;font-weight:bold;'>1 jour</span>"
                Else
                    affichageRetard = $"<span style='color:red;font-weight:bold;'>{retardJours} jours</span>"
                End If

                html.AppendLine($"<tr style='background-color:{couleur};'>")
                html.AppendLine($"<td>{a.Categorie}</td>")
                html.AppendLine($"<td>{a.Outil}</td>")
                html.AppendLine($"<td>{a.Quantite}</td>")
                ' The dd.MM.yyyy specifier inside the interpolation prints day.month.year with
                ' two-digit day and month.
                html.AppendLine($"<td>{a.DateEmprunt:dd.MM.yyyy}</td>")
                html.AppendLine($"<td>{a.Limite:dd.MM.yyyy}</td>")
                html.AppendLine($"<td>{affichageRetard}</td>")
                html.AppendLine("</tr>")

            Next

            html.AppendLine("</table></div><br><br>")

            ' Message final
            html.AppendLine("Merci de rapporter ces matériels dans les plus brefs délais.<br>")
            html.AppendLine("Excellente journée.<br><br>")

            ' Signature sur plusieurs lignes
            For Each ligneSignature In signature
                ' Each value from [signaturemail] becomes its own line, in file order. Values are
                ' inserted unescaped, so they may carry HTML.
                html.AppendLine(ligneSignature & "<br>")
            Next

            html.AppendLine("</body></html>")

            ' --- PDF associé ---
            Dim pdfPath As String = GenererPDF(grp.Key, grp.ToList())

            ' --- Envoi ---
            EnvoyerMailHTML(dest, "Alerte emprunts", html.ToString, pdfPath)

        Next

    End Sub
    ''' <summary>
    ''' Writes a PDF with one table mirroring the mail rows into the working directory and returns
    ''' its relative file name for attachment. FileMode.Create recreates the file on every call, so
    ''' a later run overwrites the same borrower's earlier PDF.
    ''' </summary>
    Private Function GenererPDF(personne As String, alertes As List(Of Alerte)) As String

        ' personne is the normalized key, so "jean dupont" gives Alerte_jean_dupont.pdf.
        Dim nomfichier As String = $"Alerte_{personne.Replace(" ", "_")}.pdf"

        Dim doc As New iTextSharp.text.Document(iTextSharp.text.PageSize.A4)
        Dim writer As iTextSharp.text.pdf.PdfWriter = iTextSharp.text.pdf.PdfWriter.GetInstance(doc, New FileStream(nomfichier, FileMode.Create))

        ' It is registered before Open so the footer is drawn on the first page as well.
        writer.PageEvent = New NumPageEvent()

        doc.Open()

        ' Titre
        doc.Add(New iTextSharp.text.Paragraph($"Alerte emprunts – {personne}",
                iTextSharp.text.FontFactory.GetFont("Arial", 18, iTextSharp.text.Font.BOLD)))

        ' A single-space paragraph leaves a blank line between the title and the table.
        doc.Add(New iTextSharp.text.Paragraph(" "))

        ' Table PDF
        Dim table As New iTextSharp.text.pdf.PdfPTable(6)
        ' Cells fill rows left to right, so each loan must add exactly six cells, as the header
        ' loop and the fill loop do.
        table.WidthPercentage = 100

        Dim entetes() As String = {"Catégorie", "Outil", "Qté", "Emprunt", "Limite", "Retard"}

        For Each h In entetes
            Dim cell As New iTextSharp.text.pdf.PdfPCell(New iTextSharp.text.Phrase(h, iTextSharp.text.FontFactory.GetFont("Arial", 12, iTextSharp.text.Font.BOLD)))
            cell.BackgroundColor = iTextSharp.text.BaseColor.LightGray
            table.AddCell(cell)
        Next

        ' Remplissage
        For Each a In alertes
            ' --- Calcul du retard uniquement si la date limite est dépassée ---
            Dim retardJours As Integer = Math.Max((Date.Today - a.Limite).Days, 0)

            Dim affichageRetard As String

            ' As in the HTML, only a delay of exactly 1 uses the singular.
            If retardJours = 1 Then
                affichageRetard = "1 jour"
            Else
                affichageRetard = retardJours & " jours"
            End If

            ' --- Ligne standard sans couleur de fond ---
            Dim fontRetard As iTextSharp.text.Font =
            iTextSharp.text.FontFactory.GetFont("Arial",
            12,
            iTextSharp.text.Font.BOLD,
            iTextSharp.text.BaseColor.RED)

            ' AddCell with a plain string uses the default font; only the delay cell gets the red
            ' bold font.
            table.AddCell(a.Categorie)
            table.AddCell(a.Outil)
            table.AddCell(a.Quantite.ToString())
            table.AddCell(a.DateEmprunt.ToString("dd.MM.yyyy"))
            table.AddCell(a.Limite.ToString("dd.MM.yyyy"))
            table.AddCell(New iTextSharp.text.Phrase(affichageRetard, fontRetard))

        Next

        doc.Add(table)

        ' Closing finishes writing the PDF, and this must happen before EnvoyerMailHTML checks for
        ' and attaches the file.
        doc.Close()

        Return nomfichier

    End Function
    ' --- Envoi du mail ---
    Private Sub EnvoyerMailHTML(dest As String, sujet As String, html As String, pdfPath As String)

        ' Every SMTP setting is re-read from the [mails] section for each mail. An empty or
        ' non-numeric port makes Integer.Parse throw, which ends the run before the date file is
        ' written.
        Dim host = lireINI2("mails", "host smtp")
        Dim port = Integer.Parse(lireINI2("mails", "port smtp"))
        ' SSL is enabled only when the value is exactly 1.
        Dim ssl = (lireINI2("mails", "smtp ssl") = "1")
        Dim from = lireINI2("mails", "adresse emettrice")
        Dim pwd = lireINI2("mails", "mot de passe")

        Dim smtp As New SmtpClient(host)
        ' The sender address doubles as the login name.
        smtp.Credentials = New NetworkCredential(from, pwd)
        smtp.Port = port
        smtp.EnableSsl = ssl

        Dim m As New MailMessage()
        m.From = New MailAddress(from)
        m.To.Add(dest)
        m.Subject = sujet
        m.IsBodyHtml = True
        ' An empty Body, not Nothing, makes Mono write the HTML view as a MIME part beside the PDF.
        m.Body = ""

        ' --- Crée la body HTML ---
        Dim htmlView As AlternateView =
        AlternateView.CreateAlternateViewFromString(html, Nothing, System.Net.Mime.MediaTypeNames.Text.Html)

        ' --- Ajoute le logo si fichier présent ---
        If File.Exists("logo.png") Then
            Dim logo As New LinkedResource("logo.png")
            ' This ID must equal the cid:logoImage reference in the HTML for the image to show
            ' inline. Without logo.png the mail still goes out, but the reference has nothing to
            ' point to.
            logo.ContentId = "logoImage"
            htmlView.LinkedResources.Add(logo)
        End If

        m.AlternateViews.Add(htmlView)

        ' --- Ajout du PDF ---
        If File.Exists(pdfPath) Then
            ' The PDF is attached only if the file exists.
            m.Attachments.Add(New Attachment(pdfPath))
        End If

        ' A failure here propagates out of the borrower loop, so remaining borrowers get no mail
        ' and the date file is not written.
        smtp.Send(m)
        ' Releases the PDF and logo files and closes the SMTP connection.
        m.Dispose()
        smtp.Dispose()

    End Sub

    ''' <summary>
    ''' Each data line is split on single spaces into tokens. Tokens 0-1 are the name, 2-3 the
    ''' category, 4 the tool, 5 the quantity, 6 a skipped duration, and 7 and 8 the loan and
    ''' deadline dates. Lines with fewer than nine tokens are dropped and extra tokens are ignored.
    ''' The category must therefore be exactly two words and the tool one word, or the columns
    ''' shift.
    ''' </summary>
    Private Function LireAlertes(fichier As String) As List(Of Alerte)

        Dim lignes() As String = File.ReadAllLines(fichier, Encoding.UTF8)
        Dim liste As New List(Of Alerte)

        For Each l In lignes

            Dim t As String = l.Trim()
            If t = "" Then Continue For
            ' Lines starting with Alerte, Personne or a dash are treated as title, header and
            ' separator lines.
            If t.StartsWith("Alerte") Then Continue For
            If t.StartsWith("Personne") Then Continue For
            If t.StartsWith("-") Then Continue For

            ' --- Normalisation forte ---
            ' 1. Supprimer doubles espaces
            While t.Contains("  ")
                ' Repeated replacement collapses any run of spaces to one, so a split never yields
                ' empty tokens.
                t = t.Replace("  ", " ")
            End While

            ' 2. Découpage
            Dim parts = t.Split({" "c}).ToList()

            ' Format attendu :
            ' nom prénom catégorie (deux mots) matériel (un mot)
            ' + qnt durée emprunt limite (colonnes numériques / date)

            If parts.Count < 9 Then Continue For

            ' --- Personne ---
            Dim personne As String = Norm(FixAccents(parts(0) & " " & parts(1)))

            ' --- Catégorie (deux mots) ---
            Dim categorie As String = FixAccents(parts(2) & " " & parts(3))

            ' --- Outil (un seul mot) ---
            Dim outil As String = FixAccents(parts(4))

            ' Quantity and dates have no fallback, so a malformed value throws and aborts the
            ' whole run. Date.Parse follows the current culture's day/month order.
            Dim quantite As Integer = Integer.Parse(parts(5))
            Dim dateEmprunt As Date = Date.Parse(parts(7))
            Dim limite As Date = Date.Parse(parts(8))

            liste.Add(New Alerte With {
            .Personne = personne,
            .Categorie = categorie,
            .Outil = outil,
            .Quantite = quantite,
            .DateEmprunt = dateEmprunt,
            .Limite = limite
        })
        Next

        Return liste

    End Function
    ''' <summary>
    ''' Builds the comparison key used for grouping and address lookup. Nothing becomes "". Example:
    ''' "  Jean   DUPONT " becomes "jean dupont".
    ''' </summary>
    Private Function Norm(ByVal s As String) As String
        If s Is Nothing Then Return ""
        s = FixAccents(s)
        s = s.ToLower().Trim()
        While s.Contains("  ")
            s = s.Replace("  ", " ")
        End While
        Return s
    End Function

    ''' <summary>
    ''' Repairs text where accented letters were read as two-character sequences, plus a few words
    ''' whose lost letter shows as the U+FFFD replacement character. Null or empty input is returned
    ''' unchanged.
    ''' </summary>
    Private Function FixAccents(ByVal s As String) As String
        If String.IsNullOrEmpty(s) Then Return s

        Dim corrections As New Dictionary(Of String, String) From {
            {"Ã©", "é"}, {"Ã¨", "è"}, {"Ãª", "ê"}, {"Ã«", "ë"},
            {"Ã ", "à"}, {"Ã¡", "á"}, {"Ã¢", "â"}, {"Ã£", "ã"},
            {"Ã§", "ç"}, {"Ã¹", "ù"}, {"Ãº", "ú"}, {"Ã»", "û"},
            {"Ã¼", "ü"}, {"Ã´", "ô"}, {"Ã¶", "ö"}, {"Ã®", "î"},
            {"Ã¯", "ï"},
            {"n" & ChrW(65533), "n°"}, {"t" & ChrW(65533) & "l", "tél"}, {"T" & ChrW(65533) & "l", "Tél"},
            {"catÃ©gorie", "catégorie"},
            {"matÃ©riel", "matériel"},
            {"numÃ©ro", "numéro"}
        }

        ' The keys are applied one after another to the running string, so later keys see the
        ' results of earlier replacements.
        For Each cle In corrections.Keys
            s = s.Replace(cle, corrections(cle))
        Next

        ' Supprime tout caractère de remplacement restant
        s = s.Replace(ChrW(65533), "")

        Return s
    End Function
    ''' <summary>
    ''' Collects the value of every key=value line inside [signaturemail], in file order. The
    ''' section header is matched case-insensitively, and any trimmed line starting with "[" ends
    ''' the section.
    ''' </summary>
    Private Function LireSignature(fichier As String) As List(Of String)

        Dim liste As New List(Of String)

        ' On lit en ANSI (peu importe, on travaille en Unicode ensuite)
        Dim lignes() As String = File.ReadAllLines(fichier, Encoding.GetEncoding(1252))

        Dim zoneSignature As Boolean = False

        For Each l In lignes

            Dim t As String = l.Trim()

            ' Détection section
            If t.ToLower() = "[signaturemail]" Then
                zoneSignature = True
                Continue For
            End If

            ' Nouvelle section = fin signature
            If t.StartsWith("[") Then zoneSignature = False

            If zoneSignature AndAlso t.Contains("=") Then

                ' Index 1 is the text between the first and second "=", so a value containing "="
                ' is cut at that point.
                Dim v = t.Split("="c)(1).Trim()

                liste.Add(v)

            End If

        Next

        Return liste

    End Function
    ''' <summary>
    ''' Maps each normalized name under [mailpersonnes] to its address. When names collide after
    ''' Norm, the later line replaces the earlier one.
    ''' </summary>
    Private Function LireEmails(fichier As String) As Dictionary(Of String, String)

        Dim dico As New Dictionary(Of String, String)

        Dim lignes() As String = File.ReadAllLines(fichier, Encoding.UTF8)
        Dim zoneMail = False

        For Each l In lignes

            If l.Trim().ToLower() = "[mailpersonnes]" Then
                zoneMail = True
                Continue For
            End If

            ' Unlike the header test, this check uses the untrimmed line, so an indented "[" does
            ' not end the section.
            If l.StartsWith("[") Then zoneMail = False

            If zoneMail AndAlso l.Contains("=") Then

                Dim parts = l.Split("="c)
                Dim cle As String = Norm(parts(0).Trim())
                Dim val As String = FixAccents(parts(1).Trim())

                dico(cle) = val

            End If

        Next

        Return dico

    End Function

End Class
