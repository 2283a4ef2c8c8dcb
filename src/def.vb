' Holds the program-wide settings: a date format, the database connection string, a configuration
' object, a civility lookup and a column layout for each output file type. DefaultHeaders pairs
' each OutputFileType with its internal field names and the matching header text. All members are
' shared module state, read by any code in the project.
Imports Syvoza.slTools

Public Module def

    ''' <summary>
    ''' HH gives a 24-hour clock. The letters UTC are not format specifiers and are copied as plain
    ''' text, so the format itself does not convert the time.
    ''' </summary>
    Public Const DATE_FORMAT As String = "yyyy-MM-dd HH:mm:ss UTC"
    ''' <summary>
    ''' Must hold a connection string before any importer's Process runs, since each of them opens
    ''' its dcSplioDataContext with it.
    ''' </summary>
    Public gCxString As String
    Public gConfig As New cConfig

    ''' <summary>
    ''' Maps civility codes 0 to 4 to their labels. Reading any other code through the indexer
    ''' throws KeyNotFoundException.
    ''' </summary>
    Public listIntitules As New Dictionary(Of Short, String) From {{0, ""}, {1, "Mr"}, {2, "Mme"}, {3, "Mlle"}, {4, "Société"}}

    ''' <summary>
    ''' In each layout, SyvozaFields and FileHeader list the same number of semicolon-separated
    ''' names (Contacts 45, Stores 9, OrderItems 10). Add or remove columns in both strings at the
    ''' same position.
    ''' </summary>
    Public DefaultHeaders As New List(Of HeaderConfig) From {
        New HeaderConfig With {.OutputType = OutputFileType.Contacts, .SyvozaFields = "email;id;mobile;prenom;nom;date créa;language;subscription;intitulé;date naissance;source;adr1;adr2;code postal;ville;pays;optin appel;optin sms;optin courrier;optin email;magasin creation;date maj;dateModifOptInMail;dateModifOptInSMS;dateAccouchement;enf1_genre;enf1_prenom;enf1_naiss;enf1_parente;enf2_genre;enf2_prenom;enf2_naiss;enf2_parente;enf3_genre;enf3_prenom;enf3_naiss;enf3_parente;enf4_genre;enf4_prenom;enf4_naiss;enf4_parente;enf5_genre;enf5_prenom;enf5_naiss;enf5_parente",
        .FileHeader = "email;ID Syvoza;cellphone;firstname;lastname;dateOfCreation;language;subscriptions;Civilité;Date de naissance;Source;Adresse 1;Adresse 2;Code Postal;Ville;Pays;Optin Appel;Optin SMS;Optin Courrier;Optin Email;Magasin de création;Date mise à jour;DATE MAJ Consentement Email;DATE MAJ Consentement SMS;Date prévue d’accouchement;Genre enfant 1;Prénom enfant 1;Date de naissance enfant 1;Lien de parenté enfant 1;Genre enfant 2;Prénom enfant 2;Date de naissance enfant 2;Lien de parenté enfant 2;Genre enfant 3;Prénom enfant 3;Date de naissance enfant 3;Lien de parenté enfant 3;Genre enfant 4;Prénom enfant 4;Date de naissance enfant 4;Lien de parenté enfant 4;Genre enfant 5;Prénom enfant 5;Date de naissance enfant 5;Lien de parenté enfant 5"},
        New HeaderConfig With {.OutputType = OutputFileType.Stores, .SyvozaFields = "id;raison_sociale;online;adr1;adr2;code postal;ville;pays;actif", .FileHeader = "store_id;name;online;Adresse ligne 1;Adresse ligne 2;Code Postal;Ville;Pays;Actif"},
        New HeaderConfig With {.OutputType = OutputFileType.Products, .SyvozaFields = "EAN;modele;brand;description;prix vente;categorie;id syvoza;sous categorie", .FileHeader = "product_id;name;brand;description;price;category;sku;Famille produit niveau 1"},
        New HeaderConfig With {.OutputType = OutputFileType.Orders, .SyvozaFields = "idTicket;idFidel;idMag;date;transport;remise;tva;total;source", .FileHeader = "order_id;customer_key;store_id;order_date;shipping_amount;discount_amount;tax_amount;total_amount;Source de création"},
        New HeaderConfig With {.OutputType = OutputFileType.OrderItems, .SyvozaFields = "idTicket;EAN;PVU;quantité;remise;TVA;total;currency;source;id", .FileHeader = "order_id;product_id;unit_price;quantity;discount_amount;tax_amount;total_line_amount;currency;Source de création;order_line_id"}
    }

    ''' <summary>
    ''' Members take Integer values 0 to 4 in declaration order, and DefaultHeaders has exactly one
    ''' entry for each. The Products layout lists 8 names and Orders lists 9, with the same count in
    ''' both of their strings.
    ''' </summary>
    Public Enum OutputFileType As Integer
        Contacts
        Stores
        Products
        Orders
        OrderItems
    End Enum
End Module
