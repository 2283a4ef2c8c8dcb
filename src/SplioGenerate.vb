' Exports loyalty-card data from the database into semicolon-separated UTF-8 CSV files in a
' temporary folder, and can send those files by FTP. StartGeneration runs every step in a fixed
' order: it first downloads blacklist files and applies them to the cards, then writes the
' contacts, stores, products, orders and order-items files. Each private writer returns True or
' False and fills a ByRef text, which the caller appends to its report with a timestamp. Only the
' files whose writer succeeded are uploaded. StartOneShotGeneration writes only the card-number
' mapping file and uploads nothing. All steps read the shared settings gConfig and the connection
' string gCxString.
Imports System.IO
Imports System.Text
Imports Syvoza.slFidele.defs

Public Class SplioGenerate

    ''' <summary>
    ''' Appends to the caller's result rather than replacing it. Returns False only when Fusion
    ''' fails, and never uploads the file it writes.
    ''' </summary>
    Public Shared Function StartOneShotGeneration(ByRef result As String) As Boolean

        Dim ftpResult As String = ""
        Dim ok As Boolean = True

        Dim workPath As String = Path.Combine(Path.GetTempPath(), "SplioData")
        If Not Directory.Exists(workPath) Then
            Directory.CreateDirectory(workPath)
        End If


        ' GetFileName("test") gives valtavia_test_syvoza_<yyyyMMdd>.csv in the SplioData temp
        ' folder.
        Dim fileName As String = Path.Combine(workPath, GetFileName("test"))
        If Not Fusion(fileName, ftpResult) Then ok = False
        ' ftpResult holds Fusion's line count or its exception message; nothing here goes through
        ' FTP.
        result &= String.Format("{0}: Fusion - {1}{2}{3}", Now, vbCrLf, ftpResult, vbCrLf)

        Return ok

    End Function

    ''' <summary>
    ''' Every step runs even after an earlier one fails. ok only ever moves from True to False, so a
    ''' single failure makes the whole run report False.
    ''' </summary>
    Public Shared Function StartGeneration(ByRef result As String) As Boolean

        Dim ftpResult As String = ""
        Dim ok As Boolean = True
        Dim files As New List(Of String)

        Dim workPath As String = Path.Combine(Path.GetTempPath(), "SplioData")
        If Not Directory.Exists(workPath) Then
            Directory.CreateDirectory(workPath)
        End If

        ' This plain assignment discards any text the caller passed in; every later step appends
        ' with &=.
        result = String.Format("{0}: Début génération.{1}{2}", Now, vbCrLf, vbCrLf)

        result &= String.Format("{0}: Début intégration OptOut.{1}", Now, vbCrLf)
        ' The opt-outs are applied before the contacts are read, so the flags in the contacts file
        ' include the blacklist files just processed.
        If Not ReadOptOut(workPath, ftpResult) Then ok = False
        result &= String.Format("{0}: OptOut résultat intégration: {1}{2}{3}{4}", Now, vbCrLf, vbCrLf, ftpResult, vbCrLf)

        Dim fileName As String
        fileName = Path.Combine(workPath, GetFileName("contacts"))
        Dim days As Integer
        ' With GenerateAllFidel the contacts window goes back 5000 days, about 13.7 years. Orders
        ' and order items still use DaysToGenerate.
        If gConfig.GenerateAllFidel Then days = 5000 Else days = gConfig.DaysToGenerate
        ' A file joins the upload list only when its writer returned True, so a failed step's file
        ' is never sent.
        If Contacts(fileName, days, ftpResult) Then files.Add(fileName) Else ok = False
        result &= String.Format("{0}: contacts résultat génération: {1}{2}{3}", Now, vbCrLf, ftpResult, vbCrLf)

        fileName = Path.Combine(workPath, GetFileName("stores"))
        If Stores(fileName, ftpResult) Then files.Add(fileName) Else ok = False
        result &= String.Format("{0}: stores résultat génération: {1}{2}{3}", Now, vbCrLf, ftpResult, vbCrLf)

        fileName = Path.Combine(workPath, GetFileName("products"))
        If Products(fileName, ftpResult) Then files.Add(fileName) Else ok = False
        result &= String.Format("{0}: products résultat génération: {1}{2}{3}", Now, vbCrLf, ftpResult, vbCrLf)

        fileName = Path.Combine(workPath, GetFileName("orders"))
        ' Orders must run before OrderItems. Orders closes the web tills that are a day old or
        ' older, and OrderItems takes lines only from closed tills, so both files cover the same
        ' tickets.
        If Orders(fileName, gConfig.DaysToGenerate, ftpResult) Then files.Add(fileName) Else ok = False
        result &= String.Format("{0}: orders résultat génération: {1}{2}{3}", Now, vbCrLf, ftpResult, vbCrLf)

        fileName = Path.Combine(workPath, GetFileName("ordersitems"))
        If OrderItems(fileName, gConfig.DaysToGenerate, ftpResult) Then files.Add(fileName) Else ok = False
        result &= String.Format("{0}: ordersitems résultat génération: {1}{2}{3}", Now, vbCrLf, ftpResult, vbCrLf)

        ' The transfer is skipped when it is switched off or when no writer succeeded. The same
        ' list is sent twice, once to the upload directory and once to its archives subfolder, and
        ' a failure of either upload marks the run as failed.
        If gConfig.FTPDoTransfer AndAlso files.Count <> 0 Then
            If Not SplioFTP.Upload(files, gConfig.SplioFTPUploadDirectory, ftpResult) Then ok = False
            If Not SplioFTP.Upload(files, String.Format("{0}/archives", gConfig.SplioFTPUploadDirectory), ftpResult) Then ok = False
            result &= String.Format("{0}: Transfer: {1}{2}{3}", Now, vbCrLf, ftpResult, vbCrLf)
        End If

        Return ok

    End Function

    ''' <summary>
    ''' Returns "" for a missing date, so the CSV cell stays empty, and DATE_FORMAT text otherwise.
    ''' </summary>
    Private Shared Function NDToString(aDate As Nullable(Of DateTime)) As String
        If aDate.HasValue Then
            Return aDate.Value.ToString(DATE_FORMAT)
        Else
            Return ""
        End If
    End Function

    Private Shared Function Contacts(fileName As String, days As Integer, ByRef result As String) As Boolean

        result = ""
        Dim tProd As New List(Of Integer) From {908, 909}

        ' First sits outside the Try, so if no Contacts header is configured, its exception
        ' reaches the caller instead of producing a False result.
        Dim fileHeaders As Integer = gConfig.headers.First(Function(x) x.OutputType = OutputFileType.Contacts).FileHeader.Split(";").Count
        Dim ordreHeaders As Integer = gConfig.headers.First(Function(x) x.OutputType = OutputFileType.Contacts).SyvozaFields.Split(";").Count

        ' Both configured strings must have the same number of ;-separated parts. For example,
        ' "a;b;c" against "x;y" gives 3 and 2, and the method returns False before opening the
        ' database. The row below is still built in a fixed order and does not read SyvozaFields.
        If fileHeaders <> ordreHeaders Then
            result &= "Erreur dans le nombre de colonnes de données de contacts reçues:" & vbCrLf
            result &= String.Format("{0} colonnes de sorties configurées. {1} colonnes Syvoza.", fileHeaders, ordreHeaders) & vbCrLf
            result &= vbCrLf
            result &= gConfig.headers.First(Function(x) x.OutputType = OutputFileType.Contacts).FileHeader & vbCrLf
            result &= gConfig.headers.First(Function(x) x.OutputType = OutputFileType.Contacts).SyvozaFields & vbCrLf
            Return False
        End If

        Try
            Using db As New dcSplioDataContext(gCxString)

                ' Maps each type-2 shop id to its country; the lookup below falls back on it when
                ' a card has no country.
                Dim cntries As Dictionary(Of Integer, String) = (From m In db.FournMags
                                                                 Where CInt(m.type) = 2
                                                                 Select id = m.id, pays = m.pays).ToDictionary(Function(x) x.id, Function(y) y.pays)

                ' Keeps cards modified since midnight `days` days ago that have an email, or that
                ' have isOptOut false and a mobile longer than one character. The query is
                ' deferred: it runs when the loop enumerates it, and fiches.Count runs a separate
                ' count query.
                Dim fiches = From f In db.CarteFidel
                             Where f.dateModif >= (Now.Date.AddDays(-days)) And
                             (f.email.Length <> 0 Or (Not f.isOptOut And f.mobile.Length > 1))
                             Select f

                ' Loads into memory, once, the children of every card modified in the window. This
                ' uses the date condition only, without the email or mobile test, and the loop
                ' filters the list per card.
                Dim enfants As List(Of CarteFidelEnfant) = (From e In db.CarteFidelEnfant Join f In db.CarteFidel On e.idFidel Equals f.id
                                                            Where f.dateModif >= (Now.Date.AddDays(-days))).Select(Function(z) z.e).ToList()

                Using stream As New StreamWriter(fileName, False, Encoding.UTF8)
                    stream.WriteLine(gConfig.headers.First(Function(x) x.OutputType = OutputFileType.Contacts).FileHeader)
                    Dim dateNaiss As DateTime
                    Dim dateAcc As String = ""
                    For Each f In fiches

                        ' A card with no country whose shop is not a type-2 shop, or has no country
                        ' either, gets "".
                        Dim cntry As String = If(If(String.IsNullOrEmpty(f.pays), If(cntries.ContainsKey(f.idMag), cntries(f.idMag), ""), f.pays), "").Trim.ToUpper
                        ' Cards whose shop id is 908 or 909 get language NL; all others get FR.
                        Dim langue As String = If(tProd.Contains(f.idMag), "NL", "FR")

                        Dim dateN As String
                        ' moisNaiss holds month × 100 + day, so 1207 gives month 12 and day 7.
                        ' Year 1900 is used when no year is stored. An impossible date falls back
                        ' to 1900-01-01. For example, 229 with no year fails because 1900 is not a
                        ' leap year, and 1332 fails on month 13.
                        If f.moisNaiss.HasValue Then
                            Dim moisN As Integer = f.moisNaiss.Value \ 100
                            Dim jourN As Integer = f.moisNaiss.Value Mod 100
                            Dim dt As DateTime
                            Try
                                dt = New DateTime(If(f.anneeNaiss.HasValue, f.anneeNaiss.Value, 1900), moisN, jourN)
                            Catch ex As Exception
                                dt = New DateTime(1900, 1, 1)
                            End Try
                            dateN = dt.ToString(DATE_FORMAT)
                        Else
                            dateN = ""
                        End If

                        ' Segments -2 and -3 are always excluded, and 0 and 1 take their sign from
                        ' the two opt-out flags. A card opted out of mail only gives
                        ' "-2,-3,-0,+1".
                        Dim typeMail = "-2,-3,"
                        typeMail &= If(f.isMailOptOut, "-0,", "+0,")
                        typeMail &= If(f.isOptOut, "-1", "+1")

                        ' dateAcc is declared outside the loop, so it is reset here for each card;
                        ' only cards with enceinte set carry a delivery date.
                        If f.enceinte Then dateAcc = NDToString(f.dateAccouchement) Else dateAcc = ""
                        ' Columns are written in a fixed order that must match the configured
                        ' FileHeader. Name and address fields are quoted, while ids, dates and
                        ' flags are not.
                        Dim ligne As String = String.Format("{0};{1};{2};""{3}"";""{4}"";", f.email, f.id, f.mobile, f.prenom, f.nom)
                        ligne &= String.Format("{0};""{1}"";""{2}"";{3};", NDToString(f.dateCreation), langue, typeMail, listIntitules(f.intitule))
                        ' The origin is EC when the card's shop is the configured web shop, and BO
                        ' otherwise.
                        ligne &= String.Format("{0};""{1}"";""{2}"";""{3}"";", dateN, If(f.idMag = gConfig.idMagWeb, "EC", "BO"), f.adr, f.adr2)
                        ligne &= String.Format("""{0}"";""{1}"";""{2}"";", f.cp, f.ville, f.pays)
                        ' Writes 1 when the card is not opted out, because Convert.ToInt32(True)
                        ' is 1.
                        ligne &= String.Format("0;{0};0;{1};", Convert.ToInt32(Not f.isOptOut), Convert.ToInt32(Not f.isMailOptOut))
                        ligne &= String.Format("{0};{1};{2};", f.idMag, NDToString(f.dateModif), NDToString(f.dateModifOptOutMail))
                        ligne &= String.Format("{0};{1}", NDToString(f.dateModifOptOutSMS), dateAcc)

                        ' i numbers the child slots, four columns each. With two children, i
                        ' reaches 3 and the padding loop adds slots 3 to 5 as empty columns,
                        ' giving five slots in all.
                        Dim i As Integer = 1
                        For Each e In enfants.Where(Function(x) x.idFidel = f.id)
                            ' An unparseable child birth date becomes Date.MinValue. Passed to
                            ' NDToString it has a value, so it is formatted rather than left
                            ' empty.
                            If Not DateTime.TryParse(e.dateNaissance, dateNaiss) Then dateNaiss = Date.MinValue
                            ligne &= String.Format(";{0};{1};{2};{3}", FidelEnfantGenres(e.genre), e.prenom, NDToString(dateNaiss), FidelEnfantParentes(e.lienParente))
                            i += 1
                        Next
                        For j As Integer = i To 5
                            ligne &= ";;;;"
                            i += 1
                        Next

                        stream.WriteLine(ligne)
                    Next
                End Using
                ' Reports the row count from a fresh count query, not from the rows written.
                result &= String.Format("{0} lignes{1}", fiches.Count, vbCrLf)
            End Using

            Return True
        Catch ex As Exception
            ' Any database, file or lookup error ends the whole file with False and the exception
            ' text.
            result &= ex.Message & vbCrLf
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes numInterne;id for every card with no filter, under a fixed header that is not read
    ''' from the configuration.
    ''' </summary>
    Private Shared Function Fusion(fileName As String, ByRef result As String) As Boolean
        Try
            Using db As New dcSplioDataContext(gCxString)
                Dim fiches = From f In db.CarteFidel Select f
                Using stream As New StreamWriter(fileName, False, Encoding.UTF8)
                    stream.WriteLine("idUniqueContact;ID Syvoza")
                    For Each f As CarteFidel In fiches
                        stream.WriteLine(String.Format("{0};{1}", f.numInterne, f.id))
                    Next
                End Using
                result &= String.Format("{0} lignes {1}", fiches.Count, vbCrLf)
            End Using
            Return True
        Catch ex As Exception
            result &= ex.Message & vbCrLf
            Return False
        End Try
    End Function

    Private Shared Function Stores(fileName As String, ByRef result As String) As Boolean

        Try
            Using db As New dcSplioDataContext(gCxString)
                ' Exports only type-2 shops, the same set used for the contacts country lookup.
                Dim magasins = From x In db.FournMags Where CInt(x.type) = 2
                Using stream As New StreamWriter(fileName, False, Encoding.UTF8)
                    stream.WriteLine(gConfig.headers.First(Function(x) x.OutputType = OutputFileType.Stores).FileHeader)
                    For Each m As FournMag In magasins
                        ' The third column is 1 for the web shop. The last is 1 when the shop's
                        ' first Postes entry is not closed; a shop with no Postes makes First
                        ' throw, and the whole file then fails in the Catch.
                        stream.WriteLine(String.Format("{0};{1};{2};{3};{4};{5};{6};{7};{8}", m.id, m.raison_sociale, Convert.ToInt32(m.id = gConfig.idMagWeb), m.adresse, m.adresse2, m.code_postal, m.ville, m.pays, Convert.ToInt32(Not m.Postes.First.isClosed)))
                    Next
                End Using
                ' Unlike Contacts and Orders, this overwrites result instead of appending to it.
                result = String.Format("{0} lignes{1}", magasins.Count, vbCrLf)
            End Using
            Return True
        Catch ex As Exception
            result = ex.Message & vbCrLf
            Return False
        End Try
    End Function

    Private Shared Function Orders(fileName As String, days As Integer, ByRef result As String) As Boolean

        result = ""
        Try
            Using db As New dcSplioDataContext(gCxString)
                ' Allows ten minutes per command for the ticket and line queries.
                db.CommandTimeout = 600
                ' Web-shop tills that are still open and dated at least 24 hours before now (a
                ' time cut, not midnight) are closed and saved. This happens before the ticket
                ' query, so their tickets are included in this same run.
                Dim closeWeb = From c In db.Caisse
                               Where c.idMag = gConfig.idMagWeb And c.closed = False And c.date <= Now.AddDays(-1)
                Dim closeCount As Integer = closeWeb.Count
                If closeCount <> 0 Then
                    For Each c As Caisse In closeWeb
                        c.closed = True
                    Next
                    db.SubmitChanges()
                    result = String.Format("{0} caisses internet ont été clôturées{1}", closeCount, vbCrLf)
                End If

                ' Keeps tickets from closed tills dated since midnight `days` days ago, with bit
                ' value 2 of optionTicket clear and a card attached. For example, optionTicket 3
                ' gives 3 And 2 = 2 and is excluded, while 5 gives 0 and is kept.
                Dim tickets = From t In db.Ticket
                              Join c In db.Caisse
                                On t.idCaisse Equals c.id
                              Where c.date >= Now.Date.AddDays(-days) And c.closed = True And (t.optionTicket And 2) = 0 And t.idFidel <> 0
                              Select id = t.id,
                              idFidel = t.idFidel,
                              idMag = c.idMag,
                              [date] = c.date,
                              heure = t.heure,
                              montant = t.montant,
                              Vendeur = String.Format("{0} {1}", t.Vendeur.nom, t.Vendeur.prenom)

                ' Loads every line of the window's tills into memory once, without the closed or
                ' option filters; only the lines matched to an exported ticket are used.
                Dim ligneTicket = (From l In db.TicketLigne
                                   Where l.Ticket.Caisse.date >= Now.Date.AddDays(-days)
                                   Select idTicket = l.idTicket,
                                   l.idArticle,
                                   l.remise,
                                   l.TVA,
                                   l.pVente).ToList()

                Using stream As New StreamWriter(fileName, False, Encoding.UTF8)
                    stream.WriteLine(gConfig.headers.First(Function(x) x.OutputType = OutputFileType.Orders).FileHeader)
                    For Each t In tickets
                        Dim remise As Decimal = Decimal.Zero
                        Dim montantHT As Decimal = Decimal.Zero
                        For Each l In ligneTicket.Where(Function(x) x.idTicket = t.id)
                            ' A missing discount adds nothing, so a ticket with no discounted
                            ' lines writes 0.
                            If l.remise.HasValue Then remise = remise + l.remise.Value
                            ' Adds pVente × TVA / 100 / (1 + TVA / 100), which is pVente × TVA /
                            ' (100 + TVA). For example, pVente 120 with TVA 20 adds 24 / 1.2 = 20,
                            ' the tax inside 120.
                            montantHT = montantHT + Decimal.Divide(Decimal.Divide(l.pVente * l.TVA, 100), 1 + l.TVA / 100)
                        Next
                        ' Joins the till's date and the ticket's time with a literal UTC suffix,
                        ' and writes a constant 0 in the fifth column. N2 uses the current
                        ' culture's group and decimal separators, so 1234.5 may come out as
                        ' "1,234.50" or "1 234,50".
                        stream.WriteLine(String.Format("{0};{1};{2};{3:yyyy-MM-dd} {4:HH:mm:ss} UTC;0;{5};{6:N2};{7};""{8}""", t.id, t.idFidel, t.idMag, t.date, t.heure, remise, montantHT, t.montant, If(t.idMag = gConfig.idMagWeb, "EC", "BO")))
                    Next
                End Using
                result &= String.Format("{0} lignes{1}", tickets.Count, vbCrLf)
            End Using
            Return True
        Catch ex As Exception
            result &= ex.Message & vbCrLf
            Return False
        End Try
    End Function

    Private Shared Function Products(fileName As String, ByRef result As String) As Boolean

        Try
            Using db As New dcSplioDataContext(gCxString)
                ' One row per article, with its model's name, brand, description and price and the
                ' names of the model's category and sub-category.
                Dim articles = From a In db.Article
                               Join m In db.Model On a.idMod Equals m.id
                               Join c In db.Categorie On m.idCat Equals c.id
                               Join s In db.SousCategorie On m.idSousCat Equals s.id
                               Select a.id, a.codeB_EAN, m.nom, m.marque, m.description, m.pVente, categorie = c.nom, sousCategorie = s.nom
                ' Inner joins drop articles without a matching model, category or sub-category.
                ' pVente is written unquoted with default formatting, and the article id goes in
                ' the seventh column.
                Using stream As New StreamWriter(fileName, False, Encoding.UTF8)
                    stream.WriteLine(gConfig.headers.First(Function(x) x.OutputType = OutputFileType.Products).FileHeader)
                    For Each a In articles
                        stream.WriteLine(String.Format("{0};""{1}"";""{2}"";""{3}"";{4};""{5}"";{6};""{7}""", a.codeB_EAN, a.nom, a.marque, a.description, a.pVente, a.categorie, a.id, a.sousCategorie))
                    Next
                End Using
                result = String.Format("{0} lignes{1}", articles.Count, vbCrLf)
            End Using
            Return True
        Catch ex As Exception
            result = ex.Message & vbCrLf
            Return False
        End Try
    End Function

    Private Shared Function OrderItems(fileName As String, days As Integer, ByRef result As String) As Boolean

        result = ""
        Try
            Using db As New dcSplioDataContext(gCxString)
                ' Uses the same ten-minute command timeout as Orders.
                db.CommandTimeout = 600
                ' The lines of the tickets that Orders exports: closed tills in the window, bit 2 of
                ' optionTicket clear and a card.
                Dim lignes = From l In db.TicketLigne
                             Where l.Ticket.Caisse.date >= Now.Date.AddDays(-days) And l.Ticket.Caisse.closed = True And (l.Ticket.optionTicket And 2) = 0 And l.Ticket.idFidel <> 0
                             Select l.id, l.idTicket, l.Article.codeB_EAN, l.qte, l.remise, l.TVA, l.pVente, l.Ticket.Caisse.idMag

                Using stream As New StreamWriter(fileName, False, Encoding.UTF8)
                    stream.WriteLine(gConfig.headers.First(Function(x) x.OutputType = OutputFileType.OrderItems).FileHeader)
                    For Each l In lignes
                        ' pVente is the line's amount with taxes, as Orders reads it: the line's tax is
                        ' worked out as there, and the unit price is pVente over the quantity.
                        Dim montantTVA As Decimal = Decimal.Divide(Decimal.Divide(l.pVente * l.TVA, 100), 1 + l.TVA / 100)
                        ' A zero quantity avoids division by zero by using the whole line amount.
                        ' Otherwise pVente 30 with qte 3 gives a unit price of 10.00.
                        Dim prixU As Decimal = If(l.qte = 0, l.pVente, Decimal.Divide(l.pVente, l.qte))
                        ' A missing discount is written as 0, the currency is always EUR, and the
                        ' line's own id is the last column.
                        stream.WriteLine(String.Format("{0};{1};{2:N2};{3};{4};{5:N2};{6};EUR;""{7}"";{8}", l.idTicket, l.codeB_EAN, prixU, l.qte, If(l.remise, Decimal.Zero), montantTVA, l.pVente, If(l.idMag = gConfig.idMagWeb, "EC", "BO"), l.id))
                    Next
                End Using
                result &= String.Format("{0} lignes{1}", lignes.Count, vbCrLf)
            End Using
            Return True
        Catch ex As Exception
            result &= ex.Message & vbCrLf
            Return False
        End Try
    End Function

    Private Shared Function GetFileName(scope As String) As String
        ' Gives valtavia_<scope>_syvoza_<yyyyMMdd>.csv. A second run on the same day overwrites
        ' the file.
        Return String.Format("valtavia_{0}_syvoza_{1:yyyyMMdd}.csv", scope, Now)
    End Function

    ''' <summary>
    ''' Downloads the remote files matching the blacklist pattern into the work folder and returns
    ''' False without touching the database if the download fails. Each data line is read as
    ''' email;…;yyyy-MM-dd;card id, and the second column is never read.
    ''' </summary>
    Private Shared Function ReadOptOut(directoryName As String, ByRef result As String) As Boolean

        result = ""

        Dim opOutFiles As String = "blacklist_valtavia_*.csv"
        Dim remote As String = gConfig.SplioFTPOptOutDir

        If SplioFTP.DownloadFiles(directoryName, remote, opOutFiles, result) Then
            Dim ok As Boolean = True
            Using db As New dcSplioDataContext(gCxString)
                ' The path list is taken once and sorted, so files in the same folder are handled
                ' in file-name order.
                For Each file As String In (From f In Directory.GetFiles(directoryName, opOutFiles) Order By f).ToList
                    Dim fName As String = New FileInfo(file).Name
                    result &= String.Format("{0} - Start integration of file: {1}{2}", Now, fName, vbCrLf)
                    Using stream As New StreamReader(file)
                        Dim idFidel As Integer
                        ' lineCount starts at 1 for the header. A header plus 3 data lines ends at
                        ' 4, so 3 lines are read. With 1 success and 1 failure, 1 line is reported
                        ' as not updated.
                        Dim lineCount As Integer = 1
                        Dim linesOk As Integer = 0
                        Dim linesKo As Integer = 0
                        ' The header line is skipped without any check.
                        stream.ReadLine()
                        While stream.Peek >= 0
                            lineCount += 1
                            Try
                                Dim line As String = stream.ReadLine
                                Dim items() As String = line.Split(";")
                                ' Reset for each line, so a line that fails before its id is
                                ' parsed reports 0 instead of the previous line's id.
                                idFidel = 0
                                If items.Length <> 4 Then Throw New Exception(String.Format("Line error - Expected 4 columns, {0} received", items.Length))
                                If items(3) = "" Then Throw New Exception("No idFidel for this line")
                                ' A non-numeric id makes CInt throw, and a date not in exactly
                                ' yyyy-MM-dd form makes ParseExact throw; both count as failed
                                ' lines.
                                idFidel = CInt(items(3))
                                Dim optOutDate As DateTime = DateTime.ParseExact(items(2), "yyyy-MM-dd", Nothing)
                                Dim fiche As CarteFidel = db.CarteFidel.Where(Function(cf) cf.id = idFidel).FirstOrDefault
                                If fiche Is Nothing Then Throw New Exception("idFidel not found")
                                ' A card whose last mail opt-out change is later than the file's
                                ' date is left alone and counted as neither success nor failure.
                                If Not fiche.dateModifOptOutMail.HasValue OrElse fiche.dateModifOptOutMail.Value.Date <= optOutDate.Date Then
                                    ' Emails are compared case-insensitively, and a mismatch fails
                                    ' the line without changing the card.
                                    If fiche.email.ToLower <> items(0).ToLower Then Throw New Exception(String.Format("Mail not corresponding - Splio: {0} Syvoza: {1}", items(0), fiche.email))
                                    ' This raw SQL runs at once, without SubmitChanges. It stamps
                                    ' both dateModifOptOutMail and dateModif with the file's date,
                                    ' not the run time.
                                    db.ExecuteCommand("UPDATE CarteFidel SET isMailOptOut = 1, dateModifOptOutMail={0}, dateModif={1} WHERE id = {2}", optOutDate.Date, optOutDate.Date, idFidel)
                                    linesOk += 1
                                End If
                            Catch ex As Exception
                                result &= String.Format("{0} - ({1}:{2}): {3} OptOut failed - {4}{5}", Now, fName, lineCount, idFidel, ex.Message, vbCrLf)
                                linesKo += 1
                                ok = False
                            End Try
                        End While
                        result &= String.Format("{0} - FILE: {1}{2}", Now, fName, vbCrLf)
                        result &= String.Format("{0} - LINES READ: {1}{2}", Now, lineCount - 1, vbCrLf)
                        result &= String.Format("{0} - OPTOUT SUCCEEDED: {1}{2}", Now, linesOk, vbCrLf)
                        result &= String.Format("{0} - OPTOUT FAILED: {1}{2}", Now, linesKo, vbCrLf)
                        result &= String.Format("{0} - NOT UPDATED: {1}{2}", Now, lineCount - 1 - linesKo - linesOk, vbCrLf)
                    End Using
                    ' The processed file is copied to the traite subfolder, and the remote
                    ' original is deleted only if that copy succeeded.
                    If SplioFTP.Upload(file, gConfig.SplioFTPOptOutDir & "/traite", result) Then
                        SplioFTP.Delete(fName, gConfig.SplioFTPOptOutDir, result)
                    End If
                    ' The local copy goes, so the next run reads only what it downloads.
                    IO.File.Delete(file)
                Next
            End Using
            Return ok
        Else
            Return False
        End If

    End Function

End Class
