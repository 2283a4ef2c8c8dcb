' Blacklist, the three AID imports and NormalizeMobile10, with cards seeded in the stand-in.
Public Class DatabaseJobTests
    ''' <summary>
    ''' xUnit creates a new instance for every test method, so both strings start empty in each test
    ''' before Process receives them.
    ''' </summary>
    Private errors As String = "", result As String = ""

    <Fact>
    Public Sub BlacklistReenablesOptedOutCardsMissingFromTheList()
        ' All three cards start opted out. The assertion expects only jean's card back at 0; the
        ' other address and the empty one keep 1.
        StartDatabase("INSERT INTO CarteFidel (email, isMailOptOut) VALUES ('jean@example.com', 1), ('exclu@example.com', 1), ('', 1);")
        Assert.True(Blacklist.Process(errors, result))
        Assert.Equal("jean@example.com:0|exclu@example.com:1|:1", Sql("SELECT email || ':' || isMailOptOut FROM CarteFidel"))
        Assert.Equal("Blacklist - success", result)
    End Sub

    <Fact>
    Public Sub ImportAIDCreatesUpdatesAndCountsCards()
        ' The existing card shares jean's address. The expectations have it renumbered C1002 and
        ' given the mobile, so it is the one update beside the two created cards.
        StartDatabase("INSERT INTO CarteFidel (numInterne, email, mobile) VALUES ('C0001', 'jean@example.com', '');")
        Assert.True(ImportAID.Process(errors, result))
        Assert.Equal("C1002 0612345678 jean@example.com|C1001  nouveau@example.com|C1003  absent@example.com", Sql("SELECT numInterne || ' ' || mobile || ' ' || email FROM CarteFidel"))
        Assert.Contains("Ligne 4 : client syvoza 999 inexistant. Créé !", result)
        Assert.EndsWith("Import AID - 2 nouveaux clients ont été importes" & vbNewLine & "1 clients ont été mis à jour", result)
        Assert.Equal("numInterne;id syvoza;email;mobile", errors)
    End Sub

    <Fact>
    Public Sub ImportAIDSkipsKnownNumbersAndListsMailsThatDiffer()
        ' Here C0001 has another address and C1001 already exists. Only C1003 is expected to be
        ' created, and the C1002 line is expected in errors with its mobile lacking the leading
        ' zero.
        StartDatabase("INSERT INTO CarteFidel (numInterne, email) VALUES ('C0001', 'autre@example.com'), ('C1001', '');")
        Assert.True(ImportAID.Process(errors, result))
        Assert.Equal("numInterne;id syvoza;email;mobile" & Environment.NewLine & "C1002;1;jean@example.com;612345678", errors)
        Assert.Contains("Erreur correspondance mail ligne 3 : client syvoza 1", result)
        Assert.Contains("1 nouveaux clients", result)
        Assert.Equal("C0001|C1001|C1003", Sql("SELECT numInterne FROM CarteFidel"))
    End Sub

    <Fact>
    Public Sub ImportAID2ListsKnownNumbersAndAddsNewOnes()
        StartDatabase("INSERT INTO CarteFidel (numInterne) VALUES ('C0001');")
        Assert.True(ImportAID2.Process(errors, result))
        Assert.Contains("Import- Existant: C0001", result)
        Assert.EndsWith("1 nouveaux clients ont été importes", result)
        Assert.Equal("C0001|C2001 contact1@example.com Import depuis Splio", Sql("SELECT numInterne || IFNULL(' ' || email || ' ' || observations, '') FROM CarteFidel"))
    End Sub

    <Fact>
    Public Sub ImportAID3OptsOutOnEmptyOrZero()
        ' Expected afterwards: C0001 with mail opt-out only, C0002 and N0003 with opt-out only,
        ' and X untouched, which makes three modified cards.
        StartDatabase("INSERT INTO CarteFidel (numInterne) VALUES ('C0001'), ('C0002'), ('N0003'), ('X');")
        Assert.True(ImportAID3.Process(errors, result))
        Assert.Equal("C0001 0 1|C0002 1 0|N0003 1 0|X 0 0", Sql("SELECT numInterne || ' ' || isOptOut || ' ' || isMailOptOut FROM CarteFidel"))
        Assert.Equal("Import AID 3 - 3 clients ont été modifies", result)
    End Sub

    <Fact>
    Public Sub NormalizeMobile10NormalizesMobilesModifiedSinceTheDate()
        ' Only the first row is both modified after the cut-off and non-empty. The old row and the
        ' empty mobile are expected to keep no mobileNorm, so nbrItems is 1.
        StartDatabase("INSERT INTO CarteFidel (mobile, dateModif) VALUES ('+33 6 12-34.56.78', '2026-12-10 00:00:00'), ('06.11.22.33.44', '2020-01-01 00:00:00'), ('', '2026-12-10 00:00:00');")
        Dim nbrItems As Integer
        ' Start gives Nothing on success; the next test expects the error message instead of an
        ' exception.
        Assert.Null(NormalizeMobile10.Start(#12/1/2026#, nbrItems))
        Assert.Equal(1, nbrItems)
        Assert.Equal("0612345678||", Sql("SELECT IFNULL(mobileNorm, '') FROM CarteFidel"))
    End Sub

    <Fact>
    Public Sub NormalizeMobile10GivesTheErrorWhenTheDatabaseFails()
        ' Dropping the table makes the job's query fail, and the text checked is SQLite's message.
        StartDatabase("DROP TABLE CarteFidel;")
        Dim nbrItems As Integer
        Assert.Contains("no such table", NormalizeMobile10.Start(#12/1/2026#, nbrItems))
    End Sub
End Class
