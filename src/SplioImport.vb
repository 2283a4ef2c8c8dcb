' Downloads CSV exports from a remote folder through SplioFTP into a local temp folder, applies
' them to the CarteFidel tables, moves each processed file to a remote archives folder and uploads
' a run log. StartImport is the only public entry point. It empties the temp folder, then runs the
' merge pass, where deduplicated_contacts rows fold a duplicate card into a master. The enrichment
' pass follows, where contacts_final rows overwrite a card's details and children. Both passes
' handle files in sorted name order with one data context per row, so a failing row is logged and
' skipped without stopping the rest. All steps share tempDir, the success flag and the result text
' built by AddLogLine, which becomes the uploaded log.
Imports System.IO
Imports Syvoza.slFidele

Public Class SplioImport
    ''' <summary>
    ''' Progress sink for a UI; it defaults to a no-op so every statusDisplay call works even when
    ''' the caller never assigns it.
    ''' </summary>
    Public statusDisplay As Action(Of String) = New Action(Of String)(AddressOf DummyStatusDisplay)
    ''' <summary>
    ''' Timestamped log text built up by AddLogLine; StartImport writes it to a file and uploads it,
    ''' and it is never cleared between runs.
    ''' </summary>
    Public result As String = ""
    ''' <summary>
    ''' Optional per-line log callback; when Nothing, AddLogLine falls back to Debug.WriteLine.
    ''' </summary>
    Private logStr As Action(Of String)
    Private tempDir As String
    ''' <summary>
    ''' Any failed download, row, archive move or log upload sets this to False; StartImport resets
    ''' it to True and returns it.
    ''' </summary>
    Private success As Boolean = True

    Sub New(Optional logStr As Action(Of String) = Nothing)
        Me.logStr = logStr
    End Sub

    Public Function StartImport() As Boolean
        success = True

        ' Only the files directly in the temp folder are deleted, so each run starts with no
        ' leftover CSVs that the GetFiles patterns would pick up again.
        tempDir = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "SplioData")
        If Directory.Exists(tempDir) Then
            For Each f In Directory.GetFiles(tempDir)
                File.Delete(f)
            Next
        Else
            Directory.CreateDirectory(tempDir)
        End If

        AddLogLine("----- Début Fusion -----")
        ' Merges run before enrichment. A contacts_final row naming a duplicate id that was just
        ' merged away finds no card and is logged as not found.
        Fusions()
        AddLogLine("----- Fin Fusion -----")
        AddLogLine("----- Début enrichissement -----")
        Enrichissements()
        AddLogLine("----- Fin enrichissement -----")

        AddLogLine("----- Envoi log -----")
        ' The file is written before the upload lines below are logged, so the uploaded log ends
        ' with "Envoi log" and does not contain the upload outcome.
        Dim logFilename = Path.Combine(tempDir, String.Format("log_{0:yyyyMMdd_HHmmss}.txt", Date.Now))
        System.IO.File.WriteAllText(logFilename, result)
        statusDisplay(String.Format("Log file saved to {0}", logFilename))
        Dim err As String = ""
        If Not SplioFTP.Upload(logFilename, String.Format("{0}/logs", gConfig.SplioFTPDownloadDirectory), err) Then
            AddLogLine(String.Format("Erreur envoi log: {0}", err))
            success = False
        End If
        AddLogLine("----- Fin envoi log -----")

        Return success
    End Function

    Private Sub Fusions()
        statusDisplay("Downloading deduplicated_contacts_*.csv")
        Dim err As String = ""
        ' On a False return the err text is logged and the whole merge pass is skipped, with no
        ' files processed or archived.
        If Not SplioFTP.DownloadFiles(tempDir, gConfig.SplioFTPDownloadDirectory, "deduplicated_contacts_*.csv", err) Then
            AddLogLine(String.Format("Erreur téléchargement deduplicated_contacts: {0}", err))
            success = False
            Exit Sub
        End If

        Dim files = Directory.GetFiles(tempDir, "deduplicated_contacts_*.csv")
        AddLogLine(String.Format("Téléchargement deduplicated_contacts OK ({0}) fichiers", files.Length))

        ' GetFiles order is not guaranteed; sorting makes files run in name order, e.g. a file
        ' ending _20230101 before one ending _20230102, assuming date-stamped names.
        Array.Sort(files)
        For Each fn In files
            AddLogLine(String.Format("Traitement {0}", Path.GetFileName(fn)))
            FusionFile(fn)
            ' Only the short name is passed because the archive move works on the remote folder,
            ' not on the local copy.
            ArchiveFile(Path.GetFileName(fn))
        Next
    End Sub

    Private Sub FusionFile(filename As String)
        ' Counts physical lines including the header, so the progress shows data rows against a
        ' total one higher, e.g. "Read 100 lines / 101".
        Dim linesRead = CountFileLines(filename)
        Dim linesRead2 = 0
        Dim shortFilename = Path.GetFileName(filename)
        Using csvParser As New Microsoft.VisualBasic.FileIO.TextFieldParser(filename)
            csvParser.Delimiters = New String() {";"}
            csvParser.TextFieldType = FileIO.FieldType.Delimited
            csvParser.HasFieldsEnclosedInQuotes = True
            ' Skips the header row; column 0 is the master id and column 1 the duplicate id.
            csvParser.ReadLine()
            While Not csvParser.EndOfData
                Try
                    Dim idMaitre As Long
                    Dim idDoublon As Long
                    Dim fields = csvParser.ReadFields()
                    linesRead2 += 1
                    ' A non-numeric id throws here, and the Catch logs the row and marks the run
                    ' failed.
                    idMaitre = CLng(fields(0))
                    idDoublon = CLng(fields(1))
                    If linesRead2 Mod 100 = 0 Then
                        statusDisplay(String.Format("File {0}{1}  Read {2} lines / {3}", shortFilename, vbCrLf, linesRead2, linesRead))
                    End If

                    Using cx As New dcSplioDataContext(gCxString)
                        Dim doublon = (From c In cx.CarteFidel
                                       Where c.id = idDoublon
                                       Select c).FirstOrDefault
                        ' A missing duplicate means an earlier row or run already merged and
                        ' deleted it, so reprocessing the same file only logs these rows.
                        If doublon Is Nothing Then
                            AddLogLine(String.Format("    Doublon déjà traité et effacé: {0}", idDoublon))
                        Else
                            Dim maitre = (From c In cx.CarteFidel
                                          Where c.id = idMaitre
                                          Select c).FirstOrDefault()
                            If maitre Is Nothing Then
                                AddLogLine(String.Format("    Erreur:Contact maître INTROUVABLE: {0}", idMaitre))
                            Else
                                AddLogLine(String.Format("    Fusion du doublon {0} dans {1}", idDoublon, idMaitre))

                                ' Fusion du doublon dans le maitre
                                maitre.nbrArticles += doublon.nbrArticles
                                ' Counters are summed. For example, a master with 3 visits and a
                                ' duplicate with 2 ends with 5.
                                maitre.nbrPassages += doublon.nbrPassages
                                maitre.totMontant += doublon.totMontant
                                ' Observations are concatenated, with a CRLF separator only when
                                ' both sides are non-blank.
                                If Not String.IsNullOrWhiteSpace(doublon.observations) Then
                                    If Not String.IsNullOrWhiteSpace(maitre.observations) Then
                                        maitre.observations += vbCrLf
                                    End If
                                    maitre.observations += doublon.observations
                                End If
                                ' The duplicate's numInterne is copied only when the master has
                                ' none; a non-blank master value is kept.
                                If String.IsNullOrWhiteSpace(maitre.numInterne) And Not String.IsNullOrWhiteSpace(doublon.numInterne) Then
                                    maitre.numInterne = doublon.numInterne
                                End If
                                maitre.dateModif = Now()

                                ' Reaffectation des tickets et detail carte fidel du doublon vers le maitre.
                                ' The moves, the deletes and the totals are committed together, or not at all.
                                cx.Connection.Open()
                                ' Assigning cx.Transaction makes the later SubmitChanges, which
                                ' saves the master totals and deletes the duplicate, run inside
                                ' the same transaction as the raw commands.
                                cx.Transaction = cx.Connection.BeginTransaction()
                                ' Detail rows and tickets are repointed to the master before the
                                ' duplicate card is deleted by SubmitChanges; the {0}/{1}
                                ' placeholders are sent as parameters.
                                cx.ExecuteCommand("UPDATE dbo.CarteFidelDetail SET idCarteFidel = {0} WHERE idCarteFidel = {1}", idMaitre, idDoublon)
                                cx.ExecuteCommand("UPDATE dbo.Ticket SET idFidel = {0} WHERE idFidel = {1}", idMaitre, idDoublon)

                                ' The duplicate's children rows are deleted rather than moved; the
                                ' master keeps only its own.
                                cx.ExecuteCommand("DELETE FROM CarteFidelEnfant WHERE idFidel = {0}", idDoublon)
                                cx.CarteFidel.DeleteOnSubmit(doublon)
                                cx.SubmitChanges()
                                cx.Transaction.Commit()
                            End If
                        End If
                    End Using
                Catch ex As Exception
                    ' linesRead2 counts data rows from 1, so this number excludes the header line.
                    AddLogLine(String.Format("    ERREUR ligne {0}: {1}", linesRead2, ex))
                    success = False
                End Try
            End While
        End Using
    End Sub

    Private Sub Enrichissements()
        Dim err As String = ""
        statusDisplay("Downloading contacts_final_*.csv")
        If Not SplioFTP.DownloadFiles(tempDir, gConfig.SplioFTPDownloadDirectory, "contacts_final_*.csv", err) Then
            AddLogLine(String.Format("Erreur téléchargement contacts_final: {0}", err))
            success = False
            Exit Sub
        End If

        Dim files = Directory.GetFiles(tempDir, "contacts_final_*.csv")
        AddLogLine(String.Format("Téléchargement contacts_final OK ({0}) fichiers", files.Length))

        Array.Sort(files)
        For Each fn In files
            AddLogLine(String.Format("Traitement {0}", Path.GetFileName(fn)))
            EnrichissementFile(fn)
            ArchiveFile(Path.GetFileName(fn))
        Next
    End Sub

    Private Sub EnrichissementFile(filename As String)
        ' Declared outside the loop so the Catch can log it. If this row's id fails to parse, it
        ' still holds the previous row's id.
        Dim idFidel As Integer
        Dim linesRead = CountFileLines(filename)
        Dim shortFilename = Path.GetFileName(filename)
        Dim linesRead2 = 0
        ' Number of header lines to skip; linesRead2 starts at writeFieldline - 1, which is 0 for
        ' one header line, so the first data row counts as 1.
        Dim writeFieldline = 1
        Using csvParser As New Microsoft.VisualBasic.FileIO.TextFieldParser(filename)
            csvParser.Delimiters = New String() {";"}
            csvParser.TextFieldType = FileIO.FieldType.Delimited
            csvParser.HasFieldsEnclosedInQuotes = True
            For i = 0 To writeFieldline - 1
                csvParser.ReadLine()
            Next
            linesRead2 = writeFieldline - 1

            While Not csvParser.EndOfData
                Try
                    Dim fields = csvParser.ReadFields()
                    linesRead2 += 1
                    ' Columns are read by fixed position, 0 to 41, with 6 and 15 unused. A row
                    ' with fewer fields throws IndexOutOfRange and is logged as an error.
                    idFidel = CInt(fields(0))
                    Dim email = fields(1)
                    Dim mobile = fields(2)
                    Dim prenom = fields(3)
                    Dim nom = fields(4)
                    ' Creation and modification dates are required. An empty column gives Nothing,
                    ' and .Value then throws, failing the row.
                    Dim dateCreation As Date = StringToDateNullable(fields(5)).Value
                    Dim intitule = _GetCivilite(fields(7))
                    Dim dateNaissance = StringToDateNullable(fields(8))
                    Dim provenance = fields(9)
                    Dim adr = fields(10)
                    Dim adr2 = fields(11)
                    Dim cp = fields(12)
                    Dim ville = fields(13)
                    Dim pays = fields(14)
                    Dim dateModif As Date = StringToDateNullable(fields(16)).Value
                    Dim dateAccouchement = StringToDateNullable(fields(17))
                    Dim dateModifOptOutMail = StringToDateNullable(fields(18))
                    Dim dateModifOptOutSMS = StringToDateNullable(fields(19))

                    Dim genre1 = _GetGenre(fields(20))
                    Dim prenom1 = fields(21)
                    Dim dateNaissance1 = StringToDateNullable(fields(22))
                    Dim lien1 = _GetLien(fields(23))

                    Dim genre2 = _GetGenre(fields(24))
                    Dim prenom2 = fields(25)
                    Dim dateNaissance2 = StringToDateNullable(fields(26))
                    Dim lien2 = _GetLien(fields(27))

                    Dim genre3 = _GetGenre(fields(28))
                    Dim prenom3 = fields(29)
                    Dim dateNaissance3 = StringToDateNullable(fields(30))
                    Dim lien3 = _GetLien(fields(31))

                    Dim genre4 = _GetGenre(fields(32))
                    Dim prenom4 = fields(33)
                    Dim dateNaissance4 = StringToDateNullable(fields(34))
                    Dim lien4 = _GetLien(fields(35))

                    Dim genre5 = _GetGenre(fields(36))
                    Dim prenom5 = fields(37)
                    Dim dateNaissance5 = StringToDateNullable(fields(38))
                    Dim lien5 = _GetLien(fields(39))

                    ' The stored flags are the negation of the CBool-parsed columns 40 and 41.
                    ' CBool accepts "True"/"False" or numbers, where non-zero is True, and throws
                    ' otherwise.
                    Dim isMarketingAllowed = Not CBool(fields(40))
                    Dim isSMSAllowed = Not CBool(fields(41))

                    Using cx As New dcSplioDataContext(gCxString)
                        Dim fidel As CarteFidel = (From c As CarteFidel In cx.CarteFidel
                                                   Where c.id = idFidel).FirstOrDefault
                        If fidel Is Nothing Then
                            AddLogLine(String.Format("ERREUR ligne {0}. Carte avec l'id {1} introuvable", linesRead2, idFidel))
                            ' Skips to the next CSV row and disposes the context; the row is
                            ' logged but success is left unchanged.
                            Continue While
                        End If

                        fidel.email = email
                        fidel.mobile = mobile
                        fidel.prenom = prenom
                        fidel.nom = nom
                        fidel.dateCreation = dateCreation
                        fidel.intitule = intitule
                        If dateNaissance Is Nothing Then
                            fidel.anneeNaiss = Nothing
                            fidel.moisNaiss = Nothing
                        Else
                            fidel.anneeNaiss = CShort(dateNaissance.Value.Year)
                            ' Month and day are packed into one number, e.g. 14 March gives 3 *
                            ' 100 + 14 = 314, and the year goes to anneeNaiss.
                            fidel.moisNaiss = CShort(dateNaissance.Value.Month * 100 + dateNaissance.Value.Day)
                        End If
                        fidel.provenance = provenance
                        fidel.adr = adr
                        fidel.adr2 = adr2
                        fidel.cp = cp
                        fidel.ville = ville
                        fidel.pays = pays
                        fidel.dateModif = dateModif
                        fidel.dateAccouchement = dateAccouchement
                        ' A blank numInterne is left as is. A non-blank one is kept only if it
                        ' starts with c or n in either case, so "C123" stays and "4567" becomes
                        ' "".
                        If Not String.IsNullOrWhiteSpace(fidel.numInterne) AndAlso Not fidel.numInterne.ToLower.StartsWith("c") AndAlso Not fidel.numInterne.ToLower.StartsWith("n") Then fidel.numInterne = ""
                        ' Removes every occurrence of the marker text and leaves surrounding
                        ' whitespace.
                        If fidel.observations IsNot Nothing Then fidel.observations = fidel.observations.Replace("Import depuis Splio", "")
                        fidel.dateModifOptOutMail = dateModifOptOutMail
                        fidel.dateModifOptOutSMS = dateModifOptOutSMS

                        fidel.isMailOptOut = isMarketingAllowed
                        fidel.isOptOut = isSMSAllowed

                        Dim enfants = (From c In cx.CarteFidelEnfant Where c.idFidel = idFidel).ToList
                        ' Children are rewritten only when the card already has at least one child
                        ' row. Cards with none get no children from the file, even if slots are
                        ' filled.
                        If enfants.Count <> 0 Then
                            ' Effacement des premiers enfants
                            cx.CarteFidelEnfant.DeleteAllOnSubmit(enfants)
                            ' Ajout des enfants
                            If genre1 >= 0 Then
                                cx.CarteFidelEnfant.InsertOnSubmit(New CarteFidelEnfant With {.idFidel = idFidel, .genre = genre1, .prenom = prenom1,
                                                             .dateNaissance = dateNaissance1.Value.ToShortDateString,
                                                             .lienParente = lien1})
                            End If
                            If genre2 >= 0 Then
                                cx.CarteFidelEnfant.InsertOnSubmit(New CarteFidelEnfant With {.idFidel = idFidel, .genre = genre2, .prenom = prenom2,
                                                             .dateNaissance = dateNaissance2.Value.ToShortDateString,
                                                             .lienParente = lien2})
                            End If
                            If genre3 >= 0 Then
                                cx.CarteFidelEnfant.InsertOnSubmit(New CarteFidelEnfant With {.idFidel = idFidel, .genre = genre3, .prenom = prenom3,
                                                             .dateNaissance = dateNaissance3.Value.ToShortDateString,
                                                             .lienParente = lien3})
                            End If
                            If genre4 >= 0 Then
                                cx.CarteFidelEnfant.InsertOnSubmit(New CarteFidelEnfant With {.idFidel = idFidel, .genre = genre4, .prenom = prenom4,
                                                             .dateNaissance = dateNaissance4.Value.ToShortDateString,
                                                             .lienParente = lien4})
                            End If
                            If genre5 >= 0 Then
                                cx.CarteFidelEnfant.InsertOnSubmit(New CarteFidelEnfant With {.idFidel = idFidel, .genre = genre5, .prenom = prenom5,
                                                             .dateNaissance = dateNaissance5.Value.ToShortDateString,
                                                             .lienParente = lien5})
                            End If
                        End If

                        ' One SubmitChanges per row saves the card fields, the child deletions and
                        ' the insertions together.
                        cx.SubmitChanges()
                    End Using

                    ' Progress is reported and logged every 5000 data rows, e.g. at rows 5000 and
                    ' 10000, not at the end of the file.
                    If linesRead2 Mod 5000 = 0 Then
                        statusDisplay(String.Format("Fichier {0}{1}  {2} lignes / {3} sauvées", shortFilename, vbCrLf, linesRead2, linesRead))
                        AddLogLine(String.Format("Fichier {0}:  {1} lignes / {2} sauvées", shortFilename, linesRead2, linesRead))
                    End If
                Catch ex As Exception
                    AddLogLine(String.Format("    ERREUR ligne {0} / idFidel {1}: {2}", linesRead2, idFidel, ex))
                    success = False
                End Try
            End While
        End Using
    End Sub

    Private Function _GetCivilite(strCivil As String) As Short
        ' Looks up the key whose text equals the CSV value exactly, including case. An unmatched
        ' value returns 0, and the query runs once for Count and again for ret(0).
        Dim ret = From q In listIntitules
                  Where q.Value = strCivil
        Return If(ret.Count = 0, 0, ret(0).Key)
    End Function

    Private Function _GetGenre(strGenre As String) As Integer
        ' Empty text gives -1, which tells the caller to skip the child slot. Non-empty text with
        ' no match returns 0, which still creates a child.
        If strGenre.Length = 0 Then Return -1
        Dim ret = From q In defs.FidelEnfantGenres
                  Where q.Value = strGenre
        Return If(ret.Count = 0, 0, ret(0).Key)
    End Function

    Private Function _GetLien(strLien As String) As Integer
        ' Same convention as _GetGenre: -1 for empty, 0 for unmatched text, otherwise the key of
        ' the first matching entry.
        If strLien.Length = 0 Then Return -1
        Dim ret = From q In defs.FidelEnfantParentes
                  Where q.Value = strLien
        Return If(ret.Count = 0, 0, ret(0).Key)
    End Function

    Private Sub AddLogLine(line As String)
        ' The stored line gets the current time as a prefix, while the callback and Debug receive
        ' the bare text.
        result += String.Format("{0}: {1}{2}", Now(), line, vbCrLf)
        If logStr Is Nothing Then
            Debug.WriteLine(line)
        Else
            logStr(line)
        End If
    End Sub

    Private Sub DummyStatusDisplay(str As String)
    End Sub


    Private Function StringToDateNullable(str As String) As Date?
        ' An empty field maps to Nothing; a Nothing argument would throw NullReferenceException on
        ' Length instead.
        If str.Length = 0 Then
            Return Nothing
        End If
        ' The text must match DATE_FORMAT exactly or FormatException is thrown. With
        ' AssumeUniversal and no offset in the text, the value is read as UTC and returned as
        ' local time.
        Return Date.ParseExact(str, DATE_FORMAT, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal)
    End Function

    Private Function CountFileLines(filename As String) As Integer
        ' Reads the whole file once just to count lines before it is parsed again.
        Dim allLines = File.ReadAllLines(filename)
        Dim linesRead = allLines.Length
        AddLogLine(String.Format("    Nombre total de lignes: {0}", linesRead))
        statusDisplay(String.Format("File {0}{1}  Reading {2} lines", System.IO.Path.GetFileName(filename), vbCrLf, linesRead))
        Return linesRead
    End Function

    Private Sub ArchiveFile(filename As String)
        statusDisplay(String.Format("Archiving {0}", System.IO.Path.GetFileName(filename)))
        ' Remote paths are joined with "/", moving the file into an archives subfolder of the
        ' download folder. A failed move is logged and fails the run, but the next file is still
        ' processed.
        Dim fromFilename = String.Format("{0}/{1}", gConfig.SplioFTPDownloadDirectory, filename)
        Dim toFilename = String.Format("{0}/archives/{1}", gConfig.SplioFTPDownloadDirectory, filename)
        Dim errStr As String = ""
        If Not SplioFTP.Move(fromFilename, toFilename, errStr) Then
            AddLogLine(errStr)
            success = False
        End If
    End Sub

End Class
