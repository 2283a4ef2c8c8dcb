' SplioGenerate against the stand-in and the sshd.
<Collection("sftp")>
Public Class GenerateTests
    ''' <summary>
    ''' Filled by the generation calls with their report text; the tests search it for counts,
    ''' totals and error messages.
    ''' </summary>
    Private result As String = ""
    ''' <summary>
    ''' Computed once when the test instance is built, and must match the yyyyMMdd stamp the
    ''' generator puts in every file name it writes or uploads.
    ''' </summary>
    Private ReadOnly day As String = Now.ToString("yyyyMMdd")

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with emptied SFTP folders, a
    ''' reset gConfig and a fresh database seeded here.
    ''' </summary>
    Public Sub New(sshd As Sshd)
        StartSftp(sshd)
        ' The seed sets up the cases below. Shops 1 and 259 have type 2 and shop 5 type 1. Card
        ' C0004's shop 908 is not in FournMag. Mia's birth date cannot be parsed. Till 1 is closed
        ' yesterday, till 2 is an open web till three days old, and till 3 is open today. Ticket 3
        ' has optionTicket 2, ticket 4 has idFidel 0, and ticket 5 is on till 3.
        StartDatabase("INSERT INTO FournMag (id, type, raison_sociale, pays) VALUES (1, 2, 'Lyon', 'fr'), (259, 2, 'Web', 'FR'), (5, 1, 'Fournisseur', 'FR');
            INSERT INTO Poste (id, idMag, isClosed) VALUES (1, 1, 0), (2, 259, 1);
            INSERT INTO CarteFidel (numInterne, idMag, intitule, nom, prenom, email, mobile, moisNaiss, anneeNaiss, enceinte, dateAccouchement, dateCreation)
                VALUES ('C0001', 1, 2, 'Dupont', 'Anne', 'anne@example.com', '0612345678', 314, 1985, 1, '2027-03-01 00:00:00', '2020-01-01 09:00:00');
            INSERT INTO CarteFidel (numInterne, idMag, email, mobile, isMailOptOut, dateModif, dateModifOptOutMail)
                VALUES ('C0002', 259, '', '0611111111', 1, GETDATE(), NULL), ('C0003', 1, 'old@example.com', '', 0, '2020-01-01 00:00:00', '2026-12-05 00:00:00');
            INSERT INTO CarteFidel (numInterne, idMag, email, pays) VALUES ('C0004', 908, 'piet@example.com', 'nl');
            INSERT INTO CarteFidelEnfant (idFidel, genre, prenom, dateNaissance, lienParente) VALUES (1, 1, 'Leo', '2020-05-04', 1), (1, 2, 'Mia', 'pas une date', 2);
            INSERT INTO Vendeur (id, nom, prenom) VALUES (1, 'Durand', 'Paul');
            INSERT INTO Caisse (id, idMag, date, closed) VALUES (1, 1, DATEADD(day, -1, GETDATE()), 1), (2, 259, DATEADD(day, -3, GETDATE()), 0), (3, 259, GETDATE(), 0);
            INSERT INTO Ticket (id, idCaisse, idVendeur, idFidel, optionTicket, heure, montant)
                VALUES (1, 1, 1, 1, 0, '2026-12-15 14:30:00', 120), (2, 2, 1, 2, 0, '2026-12-13 11:00:00', 60), (3, 1, 1, 1, 2, '2026-12-15 15:00:00', 10), (4, 1, 1, 0, 0, '2026-12-15 16:00:00', 10), (5, 3, 1, 1, 0, '2026-12-16 10:00:00', 10);
            INSERT INTO Categorie (id, nom) VALUES (1, 'Vêtements');
            INSERT INTO SousCategorie (id, nom) VALUES (1, 'Bodies');
            INSERT INTO Model (id, nom, marque, description, pVente, idCat, idSousCat) VALUES (1, 'Body coton', 'Marque', 'Body en coton', 60, 1, 1);
            INSERT INTO Article (id, idMod, codeB_EAN) VALUES (1, 1, '3000000000011'), (2, 1, '3000000000028');
            INSERT INTO TicketLigne (id, idTicket, idArticle, qte, pVente, remise, TVA)
                VALUES (1, 1, 1, 1, 60, 5, 20), (2, 1, 2, 2, 60, NULL, 20), (3, 2, 1, 1, 60, NULL, 20), (4, 3, 1, 1, 10, NULL, 20), (5, 5, 1, 1, 10, NULL, 20);")
    End Sub

    ''' <summary>
    ''' The sshd serves the local user's home, so files the generator uploaded can be read straight
    ''' from disk. The name pattern is valtavia_{scope}_syvoza_{day}.csv.
    ''' </summary>
    Private Function Uploaded(scope As String) As String()
        Return File.ReadAllLines($"{Home}/upload/valtavia_{scope}_syvoza_{day}.csv")
    End Function

    <Fact>
    Public Sub StartOneShotGenerationMapsEveryCard()
        ' The one-shot run only writes locally, under the temp SplioData folder, with "test" as
        ' the scope. It maps each card number to its card id.
        Assert.True(SplioGenerate.StartOneShotGeneration(result))
        Assert.Equal({"idUniqueContact;ID Syvoza", "C0001;1", "C0002;2", "C0003;3", "C0004;4"}, File.ReadAllLines(Path.Combine(Path.GetTempPath(), "SplioData", $"valtavia_test_syvoza_{day}.csv")))
        ' The count in the report is data rows only: four cards, with the header not counted.
        Assert.Contains("4 lignes", result)
    End Sub

    <Fact>
    Public Sub StartGenerationWritesAndUploadsTheFiveFiles()
        Assert.True(SplioGenerate.StartGeneration(result))
        Dim contacts = Uploaded("contacts")
        Assert.Equal(DefaultHeaders(0).FileHeader, contacts(0))
        ' The file holds the header plus cards 1, 2 and 4; card C0003 is not among the rows.
        Assert.Equal(4, contacts.Length)
        ' Several seed values show up converted here. intitule 2 is written as Mme. moisNaiss 314
        ' with anneeNaiss 1985 becomes 1985-03-14 00:00:00 UTC. The card has no country, so it
        ' takes shop 1's 'fr', written upper-cased as "FR".
        Assert.StartsWith("anne@example.com;1;0612345678;""Anne"";""Dupont"";2020-01-01 09:00:00 UTC;""FR"";""-2,-3,+0,+1"";Mme;1985-03-14 00:00:00 UTC;""BO"";", contacts(1))
        ' The child slots come after the date of birth. Leo (genre 1, lienParente 1) becomes
        ' Garçon and Mère. Mia (genre 2, lienParente 2) becomes Fille and Père, and her unparsable
        ' date falls back to 0001-01-01. The unused child slots trail as empty fields.
        Assert.EndsWith(";2027-03-01 00:00:00 UTC;Garçon;Leo;2020-05-04 00:00:00 UTC;Mère;Fille;Mia;0001-01-01 00:00:00 UTC;Père;;;;;;;;;;;;", contacts(1))
        ' Card 2 has an empty email and no names. Its email field is empty, while the name fields
        ' are written as empty quoted strings.
        Assert.StartsWith(";2;0611111111;"""";"""";", contacts(2))
        ' Card 2 belongs to shop 259, so it carries "EC" where shop 1's cards carry "BO". Its shop
        ' id 259 appears near the end of the line.
        Assert.Contains(";""-2,-3,-0,+1"";;;""EC"";"""";"""";"""";"""";"""";0;1;0;0;259;", contacts(2))
        Assert.StartsWith("piet@example.com;4;;"""";"""";", contacts(3))
        ' Card 4's shop 908 does not exist, yet the card is exported. Its own country 'nl' appears
        ' both upper-cased and as stored.
        Assert.Contains(";""NL"";""-2,-3,+0,+1"";;;""BO"";"""";"""";"""";"""";""nl"";0;1;0;1;908;", contacts(3))
        ' Only the type 2 shops are exported; shop 5 (type 1) is left out. The shop country is
        ' written as stored, so 'fr' and 'FR' both stay as they are.
        Assert.Equal({DefaultHeaders(1).FileHeader, "1;Lyon;0;;;;;fr;1", "259;Web;1;;;;;FR;0"}, Uploaded("stores"))
        ' There is one row per article EAN. The price is written with two decimals and a point,
        ' and the article id sits in the seventh column.
        Assert.Equal({DefaultHeaders(2).FileHeader, "3000000000011;""Body coton"";""Marque"";""Body en coton"";60.00;""Vêtements"";1;""Bodies""", "3000000000028;""Body coton"";""Marque"";""Body en coton"";60.00;""Vêtements"";2;""Bodies"""}, Uploaded("products"))
        ' Ticket 3 has bit 2 of optionTicket, ticket 4 no card, ticket 5 a till still open; the open web
        ' till 2, older than a day, is closed and exported.
        Dim orders = Uploaded("orders")
        ' The file holds the header plus tickets 1 and 2.
        Assert.Equal(3, orders.Length)
        ' IndexOf(";", 4) finds the semicolon ending the third field when the first two fields are
        ' one character each. For "2;2;259;…" it is found at index 7, which keeps "2;2;259;". The
        ' three fields are ticket id, card id and shop id.
        Assert.Equal({"1;1;1;", "2;2;259;"}, orders.Skip(1).Select(Function(l) l.Substring(0, l.IndexOf(";"c, 4) + 1)))
        ' The 20.00 equals 120 − 120 / 1.2 with TVA 20. Ticket 1's remise of 5 on its first line
        ' shows as 5.00.
        Assert.EndsWith(" 14:30:00 UTC;0;5.00;20.00;120.00;""BO""", orders(1))
        ' Here the 10.00 equals 60 − 60 / 1.2 for ticket 2's single line.
        Assert.EndsWith(" 11:00:00 UTC;0;0;10.00;60.00;""EC""", orders(2))
        Assert.Equal("11|21|30", Sql("SELECT id || closed FROM Caisse"))
        Assert.Equal({DefaultHeaders(4).FileHeader, "1;3000000000011;60.00;1;5.00;10.00;60.00;EUR;""BO"";1", "1;3000000000028;30.00;2;0;10.00;60.00;EUR;""BO"";2", "2;3000000000011;60.00;1;0;10.00;60.00;EUR;""EC"";3"}, Uploaded("ordersitems"))
        ' Each of the five uploaded files also lands in upload/archives.
        Assert.Equal(5, Directory.GetFiles(Home & "/upload/archives").Length)
    End Sub

    <Fact>
    Public Sub ACardWithNoCountryIsExportedWhateverItsShop()
        ' This removes both the card's own country and its shop's country.
        Sql("UPDATE CarteFidel SET pays = NULL WHERE id = 4; UPDATE FournMag SET pays = NULL WHERE id = 1")
        Assert.True(SplioGenerate.StartGeneration(result))
        ' Still header plus three cards, as in the full run.
        Assert.Equal(4, Uploaded("contacts").Length)
    End Sub

    <Fact>
    Public Sub HeadersWhoseColumnCountsDifferGiveNoContactsFile()
        ' Only the Contacts header is replaced, by one with two columns, while its field list is
        ' kept. The column counts no longer match.
        gConfig.headers = DefaultHeaders.Select(Function(h) If(h.OutputType = OutputFileType.Contacts, New HeaderConfig With {.OutputType = h.OutputType, .SyvozaFields = h.SyvozaFields, .FileHeader = "email;id"}, h)).ToList
        ' The mismatch makes the run return False, though the other files are still produced.
        Assert.False(SplioGenerate.StartGeneration(result))
        Assert.Contains("2 colonnes de sorties configurées. 45 colonnes Syvoza.", result)
        ' Split("_")(1) takes the scope out of valtavia_{scope}_syvoza_… names. GetFiles skips the
        ' archives folder, and contacts is the only scope missing.
        Assert.Equal({"orders", "ordersitems", "products", "stores"}, Directory.GetFiles(Home & "/upload").Select(Function(f) Path.GetFileName(f).Split("_"c)(1)).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub OptOutLinesApplyUnlessTheyFailOrALaterLocalChangeWins()
        ' Each line is email;x;date;id. "ANNE@…" still opts out card 1. "bad;line;…" has only
        ' three fields and fails. Card 3's local opt-out date, 2026-12-05, is later than the
        ' file's, so that line does not apply. Id 99 matches no card and fails.
        PutFile("optout/blacklist_valtavia_1.csv", "email;x;date;id" & vbLf & "ANNE@example.com;u;2026-12-01;1" & vbLf & "bad;line;2026-12-01" & vbLf &
                "old@example.com;u;2026-12-01;3" & vbLf & "x@example.com;u;2026-12-01;99" & vbLf)
        ' The failed lines make this run return False; the next run, with no opt-out file, returns
        ' True.
        Assert.False(SplioGenerate.StartGeneration(result))
        Assert.Contains("OPTOUT SUCCEEDED: 1", result)
        Assert.Contains("OPTOUT FAILED: 2", result)
        Assert.Contains("NOT UPDATED: 1", result)
        Assert.Contains("99 OptOut failed - idFidel not found", result)
        ' Card 1 gets isMailOptOut 1, and both of its dates take the file's 2026-12-01. Card 3
        ' keeps its values.
        Assert.Equal("1 1 2026-12-01 00:00:00 2026-12-01 00:00:00|3 0 2026-12-05 00:00:00 2020-01-01 00:00:00", Sql("SELECT id || ' ' || isMailOptOut || ' ' || dateModifOptOutMail || ' ' || dateModif FROM CarteFidel WHERE id IN (1, 3)"))
        ' The processed file is moved on the server into optout/traite.
        Assert.Equal({False, True}, {File.Exists(Home & "/optout/blacklist_valtavia_1.csv"), File.Exists(Home & "/optout/traite/blacklist_valtavia_1.csv")})
        ' The next run reads only what it downloads.
        Assert.True(SplioGenerate.StartGeneration(result))
        ' "Start integration" is absent, so no integration ran on this second pass.
        Assert.DoesNotContain("Start integration", result)
    End Sub
End Class
