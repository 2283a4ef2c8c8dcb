' SplioImport against the stand-in and the sshd: merges, enrichment and the log upload.
<Collection("sftp")>
Public Class ImportTests
    ''' <summary>
    ''' These collect what the import passes to its log and status callbacks.
    ''' </summary>
    Private ReadOnly log As New List(Of String), status As New List(Of String)
    Private ReadOnly import As New SplioImport(AddressOf log.Add) With {.statusDisplay = AddressOf status.Add}

    ''' <summary>
    ''' Card 1 has no numInterne. Card 2's observation ends with " Import depuis Splio". Card 2 owns
    ''' a child, the detail row and the ticket, so merging it into card 1 must move them.
    ''' </summary>
    Public Sub New(sshd As Sshd)
        StartSftp(sshd)
        StartDatabase("INSERT INTO CarteFidel (numInterne, nbrArticles, nbrPassages, totMontant, observations) VALUES (NULL, 3, 2, 50.5, 'obs1'), ('C0002', 1, 1, 10, 'obs2 Import depuis Splio'), ('X3', 0, 0, 0, NULL);
            INSERT INTO CarteFidelEnfant (idFidel, genre, prenom, dateNaissance, lienParente) VALUES (1, 2, 'Mia', '2019-01-01', 2), (2, 1, 'Zoe', '2021-01-01', 1);
            INSERT INTO CarteFidelDetail (idCarteFidel) VALUES (2);
            INSERT INTO Caisse (id, idMag, date) VALUES (1, 1, GETDATE());
            INSERT INTO Ticket (id, idCaisse, idFidel, heure) VALUES (1, 1, 2, GETDATE());")
    End Sub

    ''' <summary>A contacts_final line: the card's fields, a child in the first slot, the two consents.</summary>
    Private Shared Function Contact(id As Integer, dateCreation As String) As String
        ' 42 empty fields, of which only the indices below are set. The Integer id is converted to
        ' text when stored.
        Dim f = Enumerable.Repeat("", 42).ToArray
        f(0) = id
        f(1) = $"new{id}@example.com"
        f(2) = "0699999999"
        ' The first enrichment test passes an empty date here to make its line fail.
        f(5) = dateCreation
        f(7) = "Mme"
        f(8) = "1985-03-14 00:00:00 UTC"
        f(14) = "FR"
        f(16) = "2026-12-16 08:00:00 UTC"
        f(20) = "Garçon"
        f(21) = "Leo"
        f(22) = "2020-05-04 00:00:00 UTC"
        f(23) = "Mère"
        f(40) = "True"
        f(41) = "False"
        Return String.Join(";", f)
    End Function

    ''' <summary>
    ''' Both files start with a header line; merges is the body of the master;duplicate file.
    ''' </summary>
    Private Sub PutFiles(merges As String, ParamArray contacts As String())
        PutFile("download/deduplicated_contacts_1.csv", "master;duplicate" & vbLf & merges)
        PutFile("download/contacts_final_1.csv", "header" & vbLf & String.Join(vbLf, contacts))
    End Sub

    <Fact>
    Public Sub StartImportMergesEnrichesArchivesAndUploadsTheLog()
        ' Card 2 is merged into card 1, then card 1 is enriched from the contact line.
        PutFiles("1;2", Contact(1, "2020-01-01 09:00:00 UTC"))
        Assert.True(import.StartImport())
        ' Card 1 takes numInterne C0002 from the duplicate, and email and mobile from the line.
        ' "Mme" becomes intitule 2, and "1985-03-14" becomes moisNaiss 314 and anneeNaiss 1985.
        ' The counters are summed: 3+1=4, 2+1=3 and 50.5+10=60.5.
        Assert.Equal("1 C0002 new1@example.com 0699999999 2 314 1985 FR 2020-01-01 09:00:00 2026-12-16 08:00:00 4 3 60.5 1 0", Sql("SELECT id || ' ' || numInterne || ' ' || email || ' ' || mobile || ' ' || intitule || ' ' || moisNaiss || ' ' || anneeNaiss || ' ' || pays || ' ' || dateCreation || ' ' || dateModif || ' ' || nbrArticles || ' ' || nbrPassages || ' ' || totMontant || ' ' || isOptOut || ' ' || isMailOptOut FROM CarteFidel WHERE id < 3"))
        ' The observations are joined with CR LF, and " Import depuis Splio" is dropped from card
        ' 2's text, leaving "obs2 ".
        Assert.Equal("obs1" & vbCrLf & "obs2 ", Sql("SELECT observations FROM CarteFidel WHERE id = 1"))
        ' The children are rewritten from the line. Mia and Zoe are gone, and Leo comes in with
        ' Garçon→1 and Mère→1.
        Assert.Equal("1 1 Leo 05/04/2020 1", Sql("SELECT idFidel || ' ' || genre || ' ' || prenom || ' ' || dateNaissance || ' ' || lienParente FROM CarteFidelEnfant"))
        ' The detail row and the ticket now point to master 1.
        Assert.Equal("1|1", Sql("SELECT idCarteFidel FROM CarteFidelDetail UNION ALL SELECT idFidel FROM Ticket"))
        ' Both downloaded files are moved into download/archives.
        Assert.Equal({"contacts_final_1.csv", "deduplicated_contacts_1.csv"}, Directory.GetFiles(Home & "/download/archives").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Contains("    Fusion du doublon 2 dans 1", File.ReadAllText(Directory.GetFiles(Home & "/download/logs").Single))
        Assert.Equal("----- Fin envoi log -----", log.Last)
        Assert.Contains("Archiving contacts_final_1.csv", status)
    End Sub

    <Fact>
    Public Sub MergesSkipADuplicateAlreadyGoneAndLogAMissingMaster()
        ' The second "1;2" finds card 2 already deleted. Master 99 does not exist, so card 3 is
        ' left alone.
        PutFiles("1;2" & vbLf & "1;2" & vbLf & "99;3")
        Assert.True(import.StartImport())
        Assert.Contains("    Doublon déjà traité et effacé: 2", log)
        Assert.Contains("    Erreur:Contact maître INTROUVABLE: 99", log)
        ' The counters are summed once only, despite the repeated pair.
        Assert.Equal("1 4 3 60.5|3 0 0 0", Sql("SELECT id || ' ' || nbrArticles || ' ' || nbrPassages || ' ' || totMontant FROM CarteFidel"))
    End Sub

    <Fact>
    Public Sub AMergeWhoseDuplicateCannotBeDeletedChangesNothing()
        ' With foreign keys on, the Avoir row referencing card 2 makes its deletion fail.
        Sql("PRAGMA foreign_keys = ON")
        Sql("CREATE TABLE dbo.Avoir (idFidel INT NOT NULL REFERENCES CarteFidel (id)); INSERT INTO Avoir VALUES (2)")
        PutFiles("1;2")
        Assert.False(import.StartImport())
        ' Nothing from the merge remains: card 2 is still there, and card 1's counters are
        ' unchanged.
        Assert.Equal("1 3 2 50.5|2 1 1 10", Sql("SELECT id || ' ' || nbrArticles || ' ' || nbrPassages || ' ' || totMontant FROM CarteFidel WHERE id < 3"))
        Assert.Equal("2|2", Sql("SELECT idCarteFidel FROM CarteFidelDetail UNION ALL SELECT idFidel FROM Ticket"))
        Assert.Equal("1 Mia|2 Zoe", Sql("SELECT idFidel || ' ' || prenom FROM CarteFidelEnfant ORDER BY idFidel"))
    End Sub

    <Fact>
    Public Sub EnrichmentLogsMissingCardsAndBadLinesAndRewritesOnlyExistingChildren()
        ' There are no merges. Card 77 does not exist, and card 2's line has an empty
        ' dateCreation.
        PutFiles("", Contact(77, "2020-01-01 09:00:00 UTC"), Contact(2, ""), Contact(1, "2020-01-01 09:00:00 UTC"), Contact(3, "2020-01-01 09:00:00 UTC"))
        Assert.False(import.StartImport())
        ' Line numbers count contact lines from 1, after the header.
        Assert.Contains("ERREUR ligne 1. Carte avec l'id 77 introuvable", log)
        Assert.Contains(log, Function(l) l.StartsWith("    ERREUR ligne 2 / idFidel 2: System.InvalidOperationException"))
        ' Cards 1 and 3 take the new emails. Card 3's numInterne X3 is no longer there. Card 2,
        ' whose line failed, keeps its values.
        Assert.Equal("1::new1@example.com|2:C0002:|3::new3@example.com", Sql("SELECT id || ':' || IFNULL(numInterne, '') || ':' || IFNULL(email, '') FROM CarteFidel"))
        ' Card 1's Mia is replaced by Leo. Card 2 keeps Zoe because its line failed. Card 3 had no
        ' children and gets none.
        Assert.Equal("1 Leo|2 Zoe", Sql("SELECT idFidel || ' ' || prenom FROM CarteFidelEnfant ORDER BY idFidel"))
    End Sub
End Class
