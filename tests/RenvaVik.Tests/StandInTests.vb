' The routines of dcSplioDataContext and the errors, through the SQL Server stand-in.
Public Class StandInTests
    ''' <summary>
    ''' There is no sftp collection here, so only the database is started.
    ''' </summary>
    Public Sub New()
        StartDatabase("INSERT INTO CarteFidel (numInterne, email) VALUES ('C0001', 'a@example.com');
            INSERT INTO Critere (id, nom) VALUES (1, 'Bio'), (2, 'Coton'), (3, 'Laine');
            INSERT INTO Mod_Crit (idMod, idCrit) VALUES (1, 1), (1, 2), (2, 3);")
    End Sub

    <Fact>
    Public Sub AddFidelAddsANewCardAndFindsAKnownNumber()
        ' Both are filled by AddFidel through its ByRef parameters.
        Dim id As Integer?, found As Integer?
        Using ctx As New dcSplioDataContext(gCxString)
            ' C0002 is unknown, so a new card gets id 2 and found is 0.
            ctx.AddFidel(id, 259, 1, "Nom", "", "", "0600000000", "", "", "", "", "", 0, 0, "2026-12-01", "obs", "n@example.com", 0, 0, 0, "C0002", 0, found)
            Assert.Equal({2, 0}, {id, found})
            ctx.AddFidel(id, 259, 1, "Nom", "", "", "", "", "", "", "", "", 0, 0, "2026-12-01", "", "x@example.com", 0, 0, 0, "C0001", 0, found)
            Assert.Equal({1, 1}, {id, found})
        End Using
        ' A NULL inside the parenthesis makes it all NULL, so card 1 shows only its number and
        ' email.
        Assert.Equal("C0001 a@example.com|C0002 n@example.com 259 2026-12-01 00:00:00 obs", Sql("SELECT numInterne || ' ' || email || IFNULL(' ' || idMag || ' ' || dateCreation || ' ' || observations, '') FROM CarteFidel WHERE isOptOut = 0"))
    End Sub

    <Fact>
    Public Sub UpdateFidelAidSetsNumberAndMobile()
        Using ctx As New dcSplioDataContext(gCxString)
            ' This sets card 1's numInterne and mobile; its email stays as it was.
            ctx._SOLLENEX_UpdateFidel_AID(1, "N0001", "0611111111")
        End Using
        Assert.Equal("N0001 0611111111 a@example.com", Sql("SELECT numInterne || ' ' || mobile || ' ' || email FROM CarteFidel"))
    End Sub

    <Fact>
    Public Sub GetModCritNomsJoinsTheModelsCriteria()
        Using ctx As New dcSplioDataContext(gCxString)
            ' Model 1's criteria are joined with ", ". Laine belongs to model 2 and is left out.
            Assert.Equal("Bio, Coton", ctx.GetModCritNoms(1))
        End Using
    End Sub

    <Fact>
    Public Sub AFailingStatementReachesTheCallerWithTheDatabasesMessage()
        Using ctx As New dcSplioDataContext(gCxString)
            Dim ex = Assert.Throws(Of SqlClient.SqlException)(Sub() ctx.ExecuteCommand("UPDATE NoSuchTable SET x = 1"))
            Assert.Contains("no such table: NoSuchTable", ex.Message)
        End Using
    End Sub
End Class
