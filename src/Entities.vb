' The tables of dcSplioDataContext beside Article, each with its key and the columns and
' associations that the jobs use.

<Table(Name:="dbo.CarteFidel")>
Partial Public Class CarteFidel
    ''' <summary>
    ''' The IDENTITY key is IsDbGenerated, so LINQ to SQL leaves id out of the INSERT and reads the
    ''' generated value back after SubmitChanges. A value set before the insert is not sent. Storage
    ''' names the underscore-prefixed backing field that VB gives each auto-property, so the mapping
    ''' reads and writes that field directly.
    ''' </summary>
    <Column(Storage:="_id", DbType:="Int NOT NULL IDENTITY", IsPrimaryKey:=True, IsDbGenerated:=True)> Public Property id As Integer
    ''' <summary>
    ''' String columns whose DbType lacks NOT NULL can come back as Nothing, so readers of these
    ''' text fields must allow for it.
    ''' </summary>
    <Column(Storage:="_numInterne", DbType:="VarChar(50)")> Public Property numInterne As String
    <Column(Storage:="_idMag", DbType:="Int NOT NULL")> Public Property idMag As Integer
    ''' <summary>
    ''' SmallInt NOT NULL maps to Short, so only values from -32768 to 32767 fit and the column
    ''' never reads as Nothing.
    ''' </summary>
    <Column(Storage:="_intitule", DbType:="SmallInt NOT NULL")> Public Property intitule As Short
    <Column(Storage:="_nom", DbType:="VarChar(20)")> Public Property nom As String
    <Column(Storage:="_prenom", DbType:="VarChar(20)")> Public Property prenom As String
    <Column(Storage:="_email", DbType:="VarChar(250)")> Public Property email As String
    <Column(Storage:="_mobile", DbType:="VarChar(15)")> Public Property mobile As String
    ''' <summary>
    ''' mobileNorm has the same VarChar(15) width as mobile, so any normalised form written here
    ''' must fit in 15 characters.
    ''' </summary>
    <Column(Storage:="_mobileNorm", DbType:="VarChar(15)")> Public Property mobileNorm As String
    <Column(Storage:="_adr", DbType:="VarChar(50)")> Public Property adr As String
    <Column(Storage:="_adr2", DbType:="VarChar(50)")> Public Property adr2 As String
    <Column(Storage:="_cp", DbType:="VarChar(10)")> Public Property cp As String
    <Column(Storage:="_ville", DbType:="VarChar(20)")> Public Property ville As String
    <Column(Storage:="_pays", DbType:="VarChar(20)")> Public Property pays As String
    ''' <summary>
    ''' The nullable SmallInt maps to Short?, so a missing value reads as Nothing rather than 0.
    ''' </summary>
    <Column(Storage:="_moisNaiss", DbType:="SmallInt")> Public Property moisNaiss As Short?
    <Column(Storage:="_anneeNaiss", DbType:="SmallInt")> Public Property anneeNaiss As Short?
    ''' <summary>
    ''' SQL Server DateTime starts in 1753, so a Date left at its default value cannot be stored in
    ''' this NOT NULL column and the insert fails with an overflow.
    ''' </summary>
    <Column(Storage:="_dateCreation", DbType:="DateTime NOT NULL")> Public Property dateCreation As Date
    <Column(Storage:="_dateModif", DbType:="DateTime NOT NULL")> Public Property dateModif As Date
    <Column(Storage:="_observations", DbType:="VarChar(500)")> Public Property observations As String
    <Column(Storage:="_provenance", DbType:="VarChar(50)")> Public Property provenance As String
    <Column(Storage:="_nbrPassages", DbType:="Int NOT NULL")> Public Property nbrPassages As Integer
    <Column(Storage:="_nbrArticles", DbType:="Int NOT NULL")> Public Property nbrArticles As Integer
    ''' <summary>
    ''' Decimal(19,2) keeps two decimal places: a total of 12.345 is stored rounded to two places.
    ''' </summary>
    <Column(Storage:="_totMontant", DbType:="Decimal(19,2) NOT NULL")> Public Property totMontant As Decimal
    <Column(Storage:="_isOptOut", DbType:="Bit NOT NULL")> Public Property isOptOut As Boolean
    <Column(Storage:="_isMailOptOut", DbType:="Bit NOT NULL")> Public Property isMailOptOut As Boolean
    ''' <summary>
    ''' The nullable DateTime maps to Date?, so the column stays NULL until a date is assigned.
    ''' </summary>
    <Column(Storage:="_dateModifOptOutMail", DbType:="DateTime")> Public Property dateModifOptOutMail As Date?
    <Column(Storage:="_dateModifOptOutSMS", DbType:="DateTime")> Public Property dateModifOptOutSMS As Date?
    <Column(Storage:="_enceinte", DbType:="Bit NOT NULL")> Public Property enceinte As Boolean
    <Column(Storage:="_dateAccouchement", DbType:="DateTime")> Public Property dateAccouchement As Date?
End Class

<Table(Name:="dbo.CarteFidelEnfant")>
Partial Public Class CarteFidelEnfant
    ''' <summary>
    ''' This key is generated on insert in the same way as CarteFidel.id.
    ''' </summary>
    <Column(Storage:="_id", DbType:="Int NOT NULL IDENTITY", IsPrimaryKey:=True, IsDbGenerated:=True)> Public Property id As Integer
    ''' <summary>
    ''' Only the value of the key is mapped here; no association is declared, so queries join on
    ''' idFidel themselves.
    ''' </summary>
    <Column(Storage:="_idFidel", DbType:="Int NOT NULL")> Public Property idFidel As Integer
    <Column(Storage:="_genre", DbType:="Int NOT NULL")> Public Property genre As Integer
    <Column(Storage:="_prenom", DbType:="VarChar(50)")> Public Property prenom As String
    ''' <summary>
    ''' The column is VarChar(20), mapped to String, so the mapping parses no dates and whatever
    ''' text the writer stored is returned unchanged.
    ''' </summary>
    <Column(Storage:="_dateNaissance", DbType:="VarChar(20)")> Public Property dateNaissance As String
    <Column(Storage:="_lienParente", DbType:="Int NOT NULL")> Public Property lienParente As Integer
End Class

<Table(Name:="dbo.CarteFidelDetail")>
Partial Public Class CarteFidelDetail
    <Column(Storage:="_id", DbType:="Int NOT NULL IDENTITY", IsPrimaryKey:=True, IsDbGenerated:=True)> Public Property id As Integer
    <Column(Storage:="_idCarteFidel", DbType:="Int NOT NULL")> Public Property idCarteFidel As Integer
End Class

<Table(Name:="dbo.FournMag")>
Partial Public Class FournMag
    ''' <summary>
    ''' This key is not IsDbGenerated, so any code that inserts a row must set id itself.
    ''' </summary>
    <Column(Storage:="_id", DbType:="Int NOT NULL", IsPrimaryKey:=True)> Public Property id As Integer
    <Column(Storage:="_type", DbType:="SmallInt NOT NULL")> Public Property type As Short
    <Column(Storage:="_raison_sociale", DbType:="VarChar(50)")> Public Property raison_sociale As String
    <Column(Storage:="_adresse", DbType:="VarChar(50)")> Public Property adresse As String
    <Column(Storage:="_adresse2", DbType:="VarChar(50)")> Public Property adresse2 As String
    <Column(Storage:="_code_postal", DbType:="VarChar(10)")> Public Property code_postal As String
    <Column(Storage:="_ville", DbType:="VarChar(50)")> Public Property ville As String
    <Column(Storage:="_pays", DbType:="VarChar(20)")> Public Property pays As String
    ''' <summary>
    ''' This is the one-to-many side: it holds the Poste rows whose idMag equals this id. The
    ''' EntitySet is created with the object and filled from the database on first enumeration when
    ''' deferred loading is on.
    ''' </summary>
    <Association(Storage:="_Postes", ThisKey:="id", OtherKey:="idMag")> Public Property Postes As New EntitySet(Of Poste)
End Class

<Table(Name:="dbo.Poste")>
Partial Public Class Poste
    <Column(Storage:="_id", DbType:="Int NOT NULL", IsPrimaryKey:=True)> Public Property id As Integer
    <Column(Storage:="_idMag", DbType:="Int NOT NULL")> Public Property idMag As Integer
    <Column(Storage:="_isClosed", DbType:="Bit NOT NULL")> Public Property isClosed As Boolean
End Class

<Table(Name:="dbo.Caisse")>
Partial Public Class Caisse
    <Column(Storage:="_id", DbType:="Int NOT NULL", IsPrimaryKey:=True)> Public Property id As Integer
    <Column(Storage:="_idMag", DbType:="Int NOT NULL")> Public Property idMag As Integer
    ''' <summary>
    ''' The property is bracketed because Date is a VB keyword. The column name stays date.
    ''' </summary>
    <Column(Storage:="_date", DbType:="DateTime NOT NULL")> Public Property [date] As Date
    <Column(Storage:="_closed", DbType:="Bit NOT NULL")> Public Property closed As Boolean
End Class

<Table(Name:="dbo.Vendeur")>
Partial Public Class Vendeur
    <Column(Storage:="_id", DbType:="Int NOT NULL", IsPrimaryKey:=True)> Public Property id As Integer
    <Column(Storage:="_nom", DbType:="VarChar(20)")> Public Property nom As String
    <Column(Storage:="_prenom", DbType:="VarChar(20)")> Public Property prenom As String
End Class

<Table(Name:="dbo.Ticket")>
Partial Public Class Ticket
    ''' <summary>
    ''' EntityRef is a structure, so it needs no New. LINQ to SQL sets it when it loads a Ticket,
    ''' and the Caisse property then loads the related row on first read.
    ''' </summary>
    Private _Caisse As EntityRef(Of Caisse)
    Private _Vendeur As EntityRef(Of Vendeur)
    <Column(Storage:="_id", DbType:="Int NOT NULL", IsPrimaryKey:=True)> Public Property id As Integer
    ''' <summary>
    ''' idCaisse is ThisKey of the Caisse association below and must match a Caisse.id.
    ''' </summary>
    <Column(Storage:="_idCaisse", DbType:="Int NOT NULL")> Public Property idCaisse As Integer
    <Column(Storage:="_idVendeur", DbType:="Int NOT NULL")> Public Property idVendeur As Integer
    <Column(Storage:="_idFidel", DbType:="Int NOT NULL")> Public Property idFidel As Integer
    <Column(Storage:="_optionTicket", DbType:="Int NOT NULL")> Public Property optionTicket As Integer
    <Column(Storage:="_heure", DbType:="DateTime NOT NULL")> Public Property heure As Date
    <Column(Storage:="_montant", DbType:="Decimal(19,2) NOT NULL")> Public Property montant As Decimal

    ''' <summary>
    ''' IsForeignKey marks Ticket as the child side, pointing at the Caisse whose id equals
    ''' idCaisse. The setter only replaces the referenced entity; it does not write idCaisse.
    ''' </summary>
    <Association(Storage:="_Caisse", ThisKey:="idCaisse", OtherKey:="id", IsForeignKey:=True)>
    Public Property Caisse As Caisse
        Get
            Return _Caisse.Entity
        End Get
        Set(value As Caisse)
            _Caisse.Entity = value
        End Set
    End Property

    ''' <summary>
    ''' This association pairs idVendeur with Vendeur.id. The setter, like the one for Caisse,
    ''' leaves idVendeur as it is.
    ''' </summary>
    <Association(Storage:="_Vendeur", ThisKey:="idVendeur", OtherKey:="id", IsForeignKey:=True)>
    Public Property Vendeur As Vendeur
        Get
            Return _Vendeur.Entity
        End Get
        Set(value As Vendeur)
            _Vendeur.Entity = value
        End Set
    End Property
End Class

<Table(Name:="dbo.TicketLigne")>
Partial Public Class TicketLigne
    Private _Ticket As EntityRef(Of Ticket)
    Private _Article As EntityRef(Of Article)
    <Column(Storage:="_id", DbType:="Int NOT NULL", IsPrimaryKey:=True)> Public Property id As Integer
    <Column(Storage:="_idTicket", DbType:="Int NOT NULL")> Public Property idTicket As Integer
    ''' <summary>
    ''' BigInt NOT NULL maps to Long, and this value is ThisKey of the association to Article below.
    ''' </summary>
    <Column(Storage:="_idArticle", DbType:="BigInt NOT NULL")> Public Property idArticle As Long
    <Column(Storage:="_qte", DbType:="Int NOT NULL")> Public Property qte As Integer
    <Column(Storage:="_pVente", DbType:="Decimal(19,2) NOT NULL")> Public Property pVente As Decimal
    ''' <summary>
    ''' The nullable decimal reads as Nothing when the line has no value, not 0.
    ''' </summary>
    <Column(Storage:="_remise", DbType:="Decimal(19,2)")> Public Property remise As Decimal?
    <Column(Storage:="_TVA", DbType:="Decimal(19,2) NOT NULL")> Public Property TVA As Decimal

    ''' <summary>
    ''' This association points at the Ticket whose id equals idTicket. The setter changes only the
    ''' reference, not idTicket.
    ''' </summary>
    <Association(Storage:="_Ticket", ThisKey:="idTicket", OtherKey:="id", IsForeignKey:=True)>
    Public Property Ticket As Ticket
        Get
            Return _Ticket.Entity
        End Get
        Set(value As Ticket)
            _Ticket.Entity = value
        End Set
    End Property

    ''' <summary>
    ''' LINQ to SQL uses the Name to pair this end with an association of the same Name declared on
    ''' Article.
    ''' </summary>
    <Association(Name:="Article_TicketLigne", Storage:="_Article", ThisKey:="idArticle", OtherKey:="id", IsForeignKey:=True)>
    Public Property Article As Article
        Get
            Return _Article.Entity
        End Get
        Set(value As Article)
            _Article.Entity = value
        End Set
    End Property
End Class

<Table(Name:="dbo.StockMag")>
Partial Public Class StockMag
    Private _Article As EntityRef(Of Article)
    <Column(Storage:="_id", DbType:="Int NOT NULL", IsPrimaryKey:=True)> Public Property id As Integer
    ''' <summary>
    ''' idArt is the BigInt key of the Article_StockMag association below.
    ''' </summary>
    <Column(Storage:="_idArt", DbType:="BigInt NOT NULL")> Public Property idArt As Long

    ''' <summary>
    ''' The StockMag row points at the Article whose id equals idArt. The setter changes only the
    ''' reference, not idArt.
    ''' </summary>
    <Association(Name:="Article_StockMag", Storage:="_Article", ThisKey:="idArt", OtherKey:="id", IsForeignKey:=True)>
    Public Property Article As Article
        Get
            Return _Article.Entity
        End Get
        Set(value As Article)
            _Article.Entity = value
        End Set
    End Property
End Class

<Table(Name:="dbo.Model")>
Partial Public Class Model
    <Column(Storage:="_id", DbType:="Int NOT NULL", IsPrimaryKey:=True)> Public Property id As Integer
    <Column(Storage:="_nom", DbType:="VarChar(50)")> Public Property nom As String
    <Column(Storage:="_marque", DbType:="VarChar(50)")> Public Property marque As String
    <Column(Storage:="_description", DbType:="VarChar(250)")> Public Property description As String
    <Column(Storage:="_pVente", DbType:="Decimal(19,2) NOT NULL")> Public Property pVente As Decimal
    <Column(Storage:="_idCat", DbType:="Int NOT NULL")> Public Property idCat As Integer
    <Column(Storage:="_idSousCat", DbType:="Int NOT NULL")> Public Property idSousCat As Integer
    ''' <summary>
    ''' This set holds the Article rows whose idMod equals this id. The name Model_Article ties it
    ''' to the matching end on Article.
    ''' </summary>
    <Association(Name:="Model_Article", Storage:="_Article", ThisKey:="id", OtherKey:="idMod")> Public Property Article As New EntitySet(Of Article)
End Class

<Table(Name:="dbo.couleur")>
Partial Public Class couleur
    <Column(Storage:="_id", DbType:="Int NOT NULL", IsPrimaryKey:=True)> Public Property id As Integer
    ''' <summary>
    ''' This set holds the Article rows whose idCoul equals this id.
    ''' </summary>
    <Association(Name:="couleur_Article", Storage:="_Article", ThisKey:="id", OtherKey:="idCoul")> Public Property Article As New EntitySet(Of Article)
End Class

<Table(Name:="dbo.Taille")>
Partial Public Class Taille
    <Column(Storage:="_id", DbType:="Int NOT NULL", IsPrimaryKey:=True)> Public Property id As Integer
    ''' <summary>
    ''' This set holds the Article rows whose idTail equals this id.
    ''' </summary>
    <Association(Name:="Taille_Article", Storage:="_Article", ThisKey:="id", OtherKey:="idTail")> Public Property Article As New EntitySet(Of Article)
End Class

<Table(Name:="dbo.Categorie")>
Partial Public Class Categorie
    <Column(Storage:="_id", DbType:="Int NOT NULL", IsPrimaryKey:=True)> Public Property id As Integer
    <Column(Storage:="_nom", DbType:="VarChar(50)")> Public Property nom As String
End Class

<Table(Name:="dbo.SousCategorie")>
Partial Public Class SousCategorie
    <Column(Storage:="_id", DbType:="Int NOT NULL", IsPrimaryKey:=True)> Public Property id As Integer
    <Column(Storage:="_nom", DbType:="VarChar(50)")> Public Property nom As String
End Class

<Table(Name:="dbo.Critere")>
Partial Public Class Critere
    <Column(Storage:="_id", DbType:="Int NOT NULL", IsPrimaryKey:=True)> Public Property id As Integer
    <Column(Storage:="_nom", DbType:="VarChar(50)")> Public Property nom As String
End Class

<Table(Name:="dbo.Mod_Crit")>
Partial Public Class Mod_Crit
    ''' <summary>
    ''' Both columns are IsPrimaryKey, so a row is identified by the pair idMod and idCrit. LINQ to
    ''' SQL tracks, updates and deletes rows by both values.
    ''' </summary>
    <Column(Storage:="_idMod", DbType:="Int NOT NULL", IsPrimaryKey:=True)> Public Property idMod As Integer
    <Column(Storage:="_idCrit", DbType:="Int NOT NULL", IsPrimaryKey:=True)> Public Property idCrit As Integer
End Class

<Table(Name:="dbo.TypeRemise")>
Partial Public Class TypeRemise
    ''' <summary>
    ''' Only the key is mapped here, so queries on this table can read and compare nothing but id.
    ''' </summary>
    <Column(Storage:="_id", DbType:="Int NOT NULL", IsPrimaryKey:=True)> Public Property id As Integer
End Class

<Table(Name:="dbo.Version")>
Partial Public Class Version
    ''' <summary>
    ''' As with TypeRemise, only id is mapped, so nothing else of this table is read.
    ''' </summary>
    <Column(Storage:="_id", DbType:="Int NOT NULL", IsPrimaryKey:=True)> Public Property id As Integer
End Class
