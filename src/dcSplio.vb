' Maps a database through LINQ to SQL: a data context that opens the connection, exposes each
' mapped table and calls three database routines, plus the Article row class with its columns and
' links. The context builds every query from a table returned by GetTable, and each routine
' wrapper passes its own MethodInfo to ExecuteMethodCall, which reads the mapping attributes on
' that method to build the call. Article raises PropertyChanging before and PropertyChanged after
' each real value change, so the context's change tracker can record the original values before
' they are overwritten. Each foreign key id is kept in step with its matching reference (Model,
' couleur, Taille), and two child collections (StockMag, TicketLigne) use attach and detach
' callbacks to set or clear each child's Article.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Linq.Expressions
Imports System.Reflection


<System.Data.Linq.Mapping.DatabaseAttribute(Name:="Detail")>  _
 Partial  Public Class dcSplioDataContext
	Inherits System.Data.Linq.DataContext
	
	''' <summary>
	''' Shared, so every context built by a constructor that takes no mapping source reuses one
	''' mapping source, which reads the table, column and function mappings from the attributes in
	''' this file.
	''' </summary>
	Private Shared mappingSource As System.Data.Linq.Mapping.MappingSource = New AttributeMappingSource
	
  #Region "Extensibility Method Definitions"
  Partial Private Sub OnCreated()
  End Sub
  #End Region
	
	''' <summary>
	''' Reads the connection string from the DetailConnectionString application setting, so a
	''' missing or wrong setting only surfaces when the first query or call opens the connection.
	''' </summary>
	Public Sub New()
		MyBase.New(My.MySettings.Default.DetailConnectionString, mappingSource)
		' OnCreated is a partial hook that does nothing unless another part of this partial class
		' implements it; every constructor calls it last, once the base context is set up.
		OnCreated
	End Sub
	
	Public Sub New(ByVal connection As String)
		MyBase.New(connection, mappingSource)
		OnCreated
	End Sub
	
	Public Sub New(ByVal connection As System.Data.IDbConnection)
		MyBase.New(connection, mappingSource)
		OnCreated
	End Sub
	
	''' <summary>
	''' This parameter shadows the shared mappingSource field, so this overload and the next use the
	''' mapping source the caller supplies instead of the shared one.
	''' </summary>
	Public Sub New(ByVal connection As String, ByVal mappingSource As System.Data.Linq.Mapping.MappingSource)
		MyBase.New(connection, mappingSource)
		OnCreated
	End Sub
	
	Public Sub New(ByVal connection As System.Data.IDbConnection, ByVal mappingSource As System.Data.Linq.Mapping.MappingSource)
		MyBase.New(connection, mappingSource)
		OnCreated
	End Sub
	
	''' <summary>
	''' GetTable returns the table for one mapped row class; queries written against it run only
	''' when they are enumerated, and rows are written back only when SubmitChanges is called on
	''' this context.
	''' </summary>
	Public ReadOnly Property Article() As System.Data.Linq.Table(Of Article)
		Get
			Return Me.GetTable(Of Article)
		End Get
	End Property
	
	Public ReadOnly Property Model() As System.Data.Linq.Table(Of Model)
		Get
			Return Me.GetTable(Of Model)
		End Get
	End Property
	
	Public ReadOnly Property SousCategorie() As System.Data.Linq.Table(Of SousCategorie)
		Get
			Return Me.GetTable(Of SousCategorie)
		End Get
	End Property
	
	Public ReadOnly Property Categorie() As System.Data.Linq.Table(Of Categorie)
		Get
			Return Me.GetTable(Of Categorie)
		End Get
	End Property
	
	Public ReadOnly Property couleur() As System.Data.Linq.Table(Of couleur)
		Get
			Return Me.GetTable(Of couleur)
		End Get
	End Property
	
	Public ReadOnly Property Taille() As System.Data.Linq.Table(Of Taille)
		Get
			Return Me.GetTable(Of Taille)
		End Get
	End Property
	
	Public ReadOnly Property StockMag() As System.Data.Linq.Table(Of StockMag)
		Get
			Return Me.GetTable(Of StockMag)
		End Get
	End Property
	
	Public ReadOnly Property Ticket() As System.Data.Linq.Table(Of Ticket)
		Get
			Return Me.GetTable(Of Ticket)
		End Get
	End Property
	
	Public ReadOnly Property Caisse() As System.Data.Linq.Table(Of Caisse)
		Get
			Return Me.GetTable(Of Caisse)
		End Get
	End Property
	
	Public ReadOnly Property Vendeur() As System.Data.Linq.Table(Of Vendeur)
		Get
			Return Me.GetTable(Of Vendeur)
		End Get
	End Property
	
	Public ReadOnly Property TicketLigne() As System.Data.Linq.Table(Of TicketLigne)
		Get
			Return Me.GetTable(Of TicketLigne)
		End Get
	End Property
	
	Public ReadOnly Property TypeRemise() As System.Data.Linq.Table(Of TypeRemise)
		Get
			Return Me.GetTable(Of TypeRemise)
		End Get
	End Property
	
	Public ReadOnly Property Version() As System.Data.Linq.Table(Of Version)
		Get
			Return Me.GetTable(Of Version)
		End Get
	End Property
	
	Public ReadOnly Property Mod_Crit() As System.Data.Linq.Table(Of Mod_Crit)
		Get
			Return Me.GetTable(Of Mod_Crit)
		End Get
	End Property
	
	Public ReadOnly Property Critere() As System.Data.Linq.Table(Of Critere)
		Get
			Return Me.GetTable(Of Critere)
		End Get
	End Property
	
	Public ReadOnly Property CarteFidelDetail() As System.Data.Linq.Table(Of CarteFidelDetail)
		Get
			Return Me.GetTable(Of CarteFidelDetail)
		End Get
	End Property
	
	''' <summary>
	''' The property name is plural while the row class is Poste; queries use the property name,
	''' while the mapping uses the table named on the Poste class.
	''' </summary>
	Public ReadOnly Property Postes() As System.Data.Linq.Table(Of Poste)
		Get
			Return Me.GetTable(Of Poste)
		End Get
	End Property
	
	Public ReadOnly Property FournMags() As System.Data.Linq.Table(Of FournMag)
		Get
			Return Me.GetTable(Of FournMag)
		End Get
	End Property
	
	Public ReadOnly Property CarteFidel() As System.Data.Linq.Table(Of CarteFidel)
		Get
			Return Me.GetTable(Of CarteFidel)
		End Get
	End Property
	
	Public ReadOnly Property CarteFidelEnfant() As System.Data.Linq.Table(Of CarteFidelEnfant)
		Get
			Return Me.GetTable(Of CarteFidelEnfant)
		End Get
	End Property
	
	''' <summary>
	''' Composable, so the function can be used inside a LINQ query and translated into SQL; called
	''' directly, it runs on its own and its scalar result is cast to String, with a null idMod
	''' passed as a database null.
	''' </summary>
	<System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.GetModCritNoms", IsComposable:=true)>  _
	Public Function GetModCritNoms(<System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal idMod As System.Nullable(Of Integer)) As String
		Return CType(Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), idMod).ReturnValue,String)
	End Function
	
	''' <summary>
	''' The parameter order here must match the order the procedure expects, because
	''' ExecuteMethodCall builds the call from this method's parameter list and attributes.
	''' </summary>
	<System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.AddFidel")>  _
	Public Function AddFidel(<System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByRef id As System.Nullable(Of Integer),<System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal idMag As System.Nullable(Of Integer),<System.Data.Linq.Mapping.ParameterAttribute(DbType:="SmallInt")> ByVal intitule As System.Nullable(Of Short),<System.Data.Linq.Mapping.ParameterAttribute(DbType:="VarChar(20)")> ByVal nom As String,<System.Data.Linq.Mapping.ParameterAttribute(DbType:="VarChar(20)")> ByVal prenom As String,<System.Data.Linq.Mapping.ParameterAttribute(DbType:="VarChar(15)")> ByVal tel As String,<System.Data.Linq.Mapping.ParameterAttribute(DbType:="VarChar(15)")> ByVal mobile As String,<System.Data.Linq.Mapping.ParameterAttribute(DbType:="VarChar(50)")> ByVal adr As String,<System.Data.Linq.Mapping.ParameterAttribute(DbType:="VarChar(50)")> ByVal adr2 As String,<System.Data.Linq.Mapping.ParameterAttribute(DbType:="VarChar(10)")> ByVal cp As String,<System.Data.Linq.Mapping.ParameterAttribute(DbType:="VarChar(20)")> ByVal ville As String,<System.Data.Linq.Mapping.ParameterAttribute(DbType:="VarChar(20)")> ByVal pays As String,<System.Data.Linq.Mapping.ParameterAttribute(DbType:="SmallInt")> ByVal moisNaiss As System.Nullable(Of Short),<System.Data.Linq.Mapping.ParameterAttribute(DbType:="SmallInt")> ByVal anneeNaiss As System.Nullable(Of Short),<System.Data.Linq.Mapping.ParameterAttribute(DbType:="VarChar(10)")> ByVal dateCreation As String,<System.Data.Linq.Mapping.ParameterAttribute(DbType:="VarChar(500)")> ByVal obs As String,<System.Data.Linq.Mapping.ParameterAttribute(DbType:="VarChar(250)")> ByVal email As String,<System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal nbrPass As System.Nullable(Of Integer),<System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal nbrArt As System.Nullable(Of Integer),<System.Data.Linq.Mapping.ParameterAttribute(DbType:="Decimal(19,2)")> ByVal totMontant As System.Nullable(Of Decimal),<System.Data.Linq.Mapping.ParameterAttribute(DbType:="VarChar(50)")> ByVal numInterne As String,<System.Data.Linq.Mapping.ParameterAttribute(DbType:="Decimal(19,2)")> ByVal txFixe As System.Nullable(Of Decimal),<System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByRef found As System.Nullable(Of Integer)) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), id, idMag, intitule, nom, prenom, tel, mobile, adr, adr2, cp, ville, pays, moisNaiss, anneeNaiss, dateCreation, obs, email, nbrPass, nbrArt, totMontant, numInterne, txFixe, found)
		' GetParameterValue counts from zero over the parameter list: id is position 0 and found
		' is position 22, the last of 23 parameters, so adding or moving a parameter means
		' changing these indexes too.
		id = CType(result.GetParameterValue(0),System.Nullable(Of Integer))
		found = CType(result.GetParameterValue(22),System.Nullable(Of Integer))
		' Returns the procedure's integer return value; the values written back by the procedure
		' reach the caller only through the ByRef id and found arguments set just above.
		Return CType(result.ReturnValue,Integer)
	End Function
	
	''' <summary>
	''' The name is bracketed because it starts with an underscore; the wrapper returns only the
	''' procedure's integer return value, and its two text arguments are sent as VarChar(MAX).
	''' </summary>
	<System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.[_SOLLENEX_UpdateFidel_AID]")>  _
	Public Function _SOLLENEX_UpdateFidel_AID(<System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> ByVal id As System.Nullable(Of Integer),<System.Data.Linq.Mapping.ParameterAttribute(DbType:="VarChar(MAX)")> ByVal numInterne As String,<System.Data.Linq.Mapping.ParameterAttribute(DbType:="VarChar(MAX)")> ByVal mobile As String) As Integer
		Dim result As IExecuteResult = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), id, numInterne, mobile)
		Return CType(result.ReturnValue,Integer)
	End Function
End Class

<System.Data.Linq.Mapping.TableAttribute(Name:="dbo.Article")>  _
Partial Public Class Article
	Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged
	
	''' <summary>
	''' One shared PropertyChangingEventArgs with an empty property name is reused for every
	''' changing notice, so no argument object is created per change; only PropertyChanged carries
	''' the real property name.
	''' </summary>
	Private Shared emptyChangingEventArgs As PropertyChangingEventArgs = New PropertyChangingEventArgs(String.Empty)
	
	Private _id As Long
	
	Private _idMod As Integer
	
	Private _idCoul As Integer
	
	Private _idTail As Integer
	
	Private _idLong As System.Nullable(Of Integer)
	
	Private _dernierPA As Decimal
	
	Private _codeB_EAN As String
	
	Private _visible As System.Nullable(Of Boolean)
	
	''' <summary>
	''' Child rows linked by key: StockMag rows whose idArt equals this id, and TicketLigne rows
	''' whose idArticle equals it.
	''' </summary>
	Private _StockMag As EntitySet(Of StockMag)
	
	Private _TicketLigne As EntitySet(Of TicketLigne)
	
	''' <summary>
	''' Single references to the parent rows named by idMod, idCoul and idTail; each is loaded or
	''' assigned separately from its id field.
	''' </summary>
	Private _Model As EntityRef(Of Model)
	
	Private _couleur As EntityRef(Of couleur)
	
	Private _Taille As EntityRef(Of Taille)
	
  #Region "Extensibility Method Definitions"
  Partial Private Sub OnCreated()
  End Sub
  #End Region
	
	Public Sub New()
		MyBase.New
		' The attach and detach callbacks run when a row is added to or removed from the
		' collection, so the child's Article is set to or cleared from this article without the
		' caller doing it.
		Me._StockMag = New EntitySet(Of StockMag)(AddressOf Me.attach_StockMag, AddressOf Me.detach_StockMag)
		Me._TicketLigne = New EntitySet(Of TicketLigne)(AddressOf Me.attach_TicketLigne, AddressOf Me.detach_TicketLigne)
		Me._Model = New EntityRef(Of Model)()
		Me._couleur = New EntityRef(Of couleur)()
		Me._Taille = New EntityRef(Of Taille)()
		OnCreated
	End Sub
	
	''' <summary>
	''' The database generates this identity value, and AutoSync.OnInsert reads it back into _id
	''' after an insert, so a new Article holds 0 until SubmitChanges has run.
	''' </summary>
	<System.Data.Linq.Mapping.ColumnAttribute(Storage:="_id", AutoSync:=AutoSync.OnInsert, DbType:="BigInt NOT NULL IDENTITY", IsPrimaryKey:=true, IsDbGenerated:=true)>  _
	Public Property id() As Long
		Get
			Return Me._id
		End Get
		Set
			' Notifies only on a real change; SendPropertyChanging must come before the assignment
			' so the tracker can still see the old value.
			If ((Me._id = value)  _
						= false) Then
				Me.SendPropertyChanging
				Me._id = value
				Me.SendPropertyChanged("id")
			End If
		End Set
	End Property
	
	<System.Data.Linq.Mapping.ColumnAttribute(Storage:="_idMod", DbType:="Int NOT NULL")>  _
	Public Property idMod() As Integer
		Get
			Return Me._idMod
		End Get
		Set
			If ((Me._idMod = value)  _
						= false) Then
				' Once the Model reference has been loaded or assigned, changing the raw key would
				' let the key and the reference disagree, so this throws; change the link through
				' the Model property instead.
				If Me._Model.HasLoadedOrAssignedValue Then
					Throw New System.Data.Linq.ForeignKeyReferenceAlreadyHasValueException
				End If
				Me.SendPropertyChanging
				Me._idMod = value
				Me.SendPropertyChanged("idMod")
			End If
		End Set
	End Property
	
	<System.Data.Linq.Mapping.ColumnAttribute(Storage:="_idCoul", DbType:="Int NOT NULL")>  _
	Public Property idCoul() As Integer
		Get
			Return Me._idCoul
		End Get
		Set
			If ((Me._idCoul = value)  _
						= false) Then
				If Me._couleur.HasLoadedOrAssignedValue Then
					Throw New System.Data.Linq.ForeignKeyReferenceAlreadyHasValueException
				End If
				Me.SendPropertyChanging
				Me._idCoul = value
				Me.SendPropertyChanged("idCoul")
			End If
		End Set
	End Property
	
	<System.Data.Linq.Mapping.ColumnAttribute(Storage:="_idTail", DbType:="Int NOT NULL")>  _
	Public Property idTail() As Integer
		Get
			Return Me._idTail
		End Get
		Set
			If ((Me._idTail = value)  _
						= false) Then
				If Me._Taille.HasLoadedOrAssignedValue Then
					Throw New System.Data.Linq.ForeignKeyReferenceAlreadyHasValueException
				End If
				Me.SendPropertyChanging
				Me._idTail = value
				Me.SendPropertyChanged("idTail")
			End If
		End Set
	End Property
	
	<System.Data.Linq.Mapping.ColumnAttribute(Storage:="_idLong", DbType:="Int")>  _
	Public Property idLong() As System.Nullable(Of Integer)
		Get
			Return Me._idLong
		End Get
		Set
			' Nullable Equals treats two empty values as equal and an empty value as different
			' from any number, so changing Nothing to 0 raises the notices.
			If (Me._idLong.Equals(value) = false) Then
				Me.SendPropertyChanging
				Me._idLong = value
				Me.SendPropertyChanged("idLong")
			End If
		End Set
	End Property
	
	<System.Data.Linq.Mapping.ColumnAttribute(Storage:="_dernierPA", DbType:="Decimal(19,2) NOT NULL")>  _
	Public Property dernierPA() As Decimal
		Get
			Return Me._dernierPA
		End Get
		Set
			If ((Me._dernierPA = value)  _
						= false) Then
				Me.SendPropertyChanging
				Me._dernierPA = value
				Me.SendPropertyChanged("dernierPA")
			End If
		End Set
	End Property
	
	<System.Data.Linq.Mapping.ColumnAttribute(Storage:="_codeB_EAN", DbType:="VarChar(15)")>  _
	Public Property codeB_EAN() As String
		Get
			Return Me._codeB_EAN
		End Get
		Set
			' The shared String.Equals accepts Nothing on either side; Nothing and an empty string
			' count as different, so switching between them raises the notices.
			If (String.Equals(Me._codeB_EAN, value) = false) Then
				Me.SendPropertyChanging
				Me._codeB_EAN = value
				Me.SendPropertyChanged("codeB_EAN")
			End If
		End Set
	End Property
	
	<System.Data.Linq.Mapping.ColumnAttribute(Storage:="_visible", DbType:="Bit")>  _
	Public Property visible() As System.Nullable(Of Boolean)
		Get
			Return Me._visible
		End Get
		Set
			If (Me._visible.Equals(value) = false) Then
				Me.SendPropertyChanging
				Me._visible = value
				Me.SendPropertyChanged("visible")
			End If
		End Set
	End Property
	
	<System.Data.Linq.Mapping.AssociationAttribute(Name:="Article_StockMag", Storage:="_StockMag", ThisKey:="id", OtherKey:="idArt")>  _
	Public Property StockMag() As EntitySet(Of StockMag)
		Get
			Return Me._StockMag
		End Get
		Set
			' Assign replaces the contents of the existing collection rather than the collection
			' object, so the attach and detach callbacks still run for the rows that change.
			Me._StockMag.Assign(value)
		End Set
	End Property
	
	<System.Data.Linq.Mapping.AssociationAttribute(Name:="Article_TicketLigne", Storage:="_TicketLigne", ThisKey:="id", OtherKey:="idArticle")>  _
	Public Property TicketLigne() As EntitySet(Of TicketLigne)
		Get
			Return Me._TicketLigne
		End Get
		Set
			Me._TicketLigne.Assign(value)
		End Set
	End Property
	
	<System.Data.Linq.Mapping.AssociationAttribute(Name:="Model_Article", Storage:="_Model", ThisKey:="idMod", OtherKey:="id", IsForeignKey:=true)>  _
	Public Property Model() As Model
		Get
			Return Me._Model.Entity
		End Get
		Set
			Dim previousValue As Model = Me._Model.Entity
			' The second test makes the first assignment always run, even when value and the
			' unloaded reference are both Nothing, which marks the reference as assigned.
			If ((Object.Equals(previousValue, value) = false)  _
						OrElse (Me._Model.HasLoadedOrAssignedValue = false)) Then
				Me.SendPropertyChanging
				If (Not (previousValue) Is Nothing) Then
					' The reference is cleared before removing this article from the old model's
					' Article collection, so if that removal sets Model on this article again, the
					' setter finds no previous value and does nothing more.
					Me._Model.Entity = Nothing
					previousValue.Article.Remove(Me)
				End If
				Me._Model.Entity = value
				If (Not (value) Is Nothing) Then
					value.Article.Add(Me)
					' The key is copied from the new parent, so assigning a Model whose id is 7
					' sets _idMod to 7; the field is written directly, skipping the idMod setter's
					' check and its notices.
					Me._idMod = value.id
				Else
					' _idMod is a plain Integer, so Nothing stores 0 rather than a database null;
					' clearing Model therefore leaves a key of 0 in the row.
					Me._idMod = Nothing
				End If
				Me.SendPropertyChanged("Model")
			End If
		End Set
	End Property
	
	<System.Data.Linq.Mapping.AssociationAttribute(Name:="couleur_Article", Storage:="_couleur", ThisKey:="idCoul", OtherKey:="id", IsForeignKey:=true)>  _
	Public Property couleur() As couleur
		Get
			Return Me._couleur.Entity
		End Get
		Set
			Dim previousValue As couleur = Me._couleur.Entity
			If ((Object.Equals(previousValue, value) = false)  _
						OrElse (Me._couleur.HasLoadedOrAssignedValue = false)) Then
				Me.SendPropertyChanging
				If (Not (previousValue) Is Nothing) Then
					Me._couleur.Entity = Nothing
					previousValue.Article.Remove(Me)
				End If
				Me._couleur.Entity = value
				If (Not (value) Is Nothing) Then
					value.Article.Add(Me)
					' Same pattern as Model: a couleur with id 3 sets _idCoul to 3, and clearing
					' the reference stores 0.
					Me._idCoul = value.id
				Else
					Me._idCoul = Nothing
				End If
				Me.SendPropertyChanged("couleur")
			End If
		End Set
	End Property
	
	<System.Data.Linq.Mapping.AssociationAttribute(Name:="Taille_Article", Storage:="_Taille", ThisKey:="idTail", OtherKey:="id", IsForeignKey:=true)>  _
	Public Property Taille() As Taille
		Get
			Return Me._Taille.Entity
		End Get
		Set
			Dim previousValue As Taille = Me._Taille.Entity
			If ((Object.Equals(previousValue, value) = false)  _
						OrElse (Me._Taille.HasLoadedOrAssignedValue = false)) Then
				Me.SendPropertyChanging
				If (Not (previousValue) Is Nothing) Then
					Me._Taille.Entity = Nothing
					previousValue.Article.Remove(Me)
				End If
				Me._Taille.Entity = value
				If (Not (value) Is Nothing) Then
					value.Article.Add(Me)
					' Same pattern as Model: the key follows the assigned Taille, and clearing the
					' reference stores 0 in _idTail.
					Me._idTail = value.id
				Else
					Me._idTail = Nothing
				End If
				Me.SendPropertyChanged("Taille")
			End If
		End Set
	End Property
	
	Public Event PropertyChanging As PropertyChangingEventHandler Implements System.ComponentModel.INotifyPropertyChanging.PropertyChanging
	
	Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
	
	Protected Overridable Sub SendPropertyChanging()
		' PropertyChangingEvent is the event's hidden backing field; it is Nothing while no
		' handler is attached, so nothing is raised until something subscribes.
		If (Not (Me.PropertyChangingEvent) Is Nothing) Then
			RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
		End If
	End Sub
	
	Protected Overridable Sub SendPropertyChanged(ByVal propertyName As String)
		If (Not (Me.PropertyChangedEvent) Is Nothing) Then
			' A new PropertyChangedEventArgs is built for each change, carrying the property name
			' passed by the setter or association that changed.
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
		End If
	End Sub
	
	''' <summary>
	''' Called when a StockMag row is added to this article's collection: the article is first
	''' marked as changing, and then the row's Article property is pointed at this article.
	''' </summary>
	Private Sub attach_StockMag(ByVal entity As StockMag)
		Me.SendPropertyChanging
		entity.Article = Me
	End Sub
	
	''' <summary>
	''' Called when a StockMag row is removed from this article's collection: the row's Article
	''' property is set to Nothing, unlinking it from this article.
	''' </summary>
	Private Sub detach_StockMag(ByVal entity As StockMag)
		Me.SendPropertyChanging
		entity.Article = Nothing
	End Sub
	
	''' <summary>
	''' Same as attach_StockMag, for ticket lines added to the TicketLigne collection: the line's
	''' Article is pointed at this article.
	''' </summary>
	Private Sub attach_TicketLigne(ByVal entity As TicketLigne)
		Me.SendPropertyChanging
		entity.Article = Me
	End Sub
	
	''' <summary>
	''' Same as detach_StockMag, for ticket lines removed from the collection: the line's Article is
	''' set to Nothing.
	''' </summary>
	Private Sub detach_TicketLigne(ByVal entity As TicketLigne)
		Me.SendPropertyChanging
		entity.Article = Nothing
	End Sub
End Class
