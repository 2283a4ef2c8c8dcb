-- Sample data for a run of the example (bash run.sh JOB with SEED=example/seed.sql): shops with tills,
-- cards with children, tickets with lines and sellers, articles with their model and categories.
INSERT INTO FournMag (id, type, raison_sociale, adresse, code_postal, ville, pays) VALUES (1, 2, 'Boutique Lyon', '1 rue A', '69001', 'Lyon', 'fr'), (259, 2, 'Web', NULL, NULL, NULL, 'FR'), (908, 2, 'Winkel', 'Straat 1', '1000', 'Amsterdam', 'NL'), (5, 1, 'Fournisseur', NULL, NULL, NULL, 'FR');
INSERT INTO Poste (id, idMag, isClosed) VALUES (1, 1, 0), (2, 259, 0), (3, 908, 1);
INSERT INTO CarteFidel (numInterne, idMag, intitule, nom, prenom, email, mobile, moisNaiss, anneeNaiss, enceinte, dateAccouchement, dateModif, dateCreation) VALUES ('C0001', 1, 2, 'Dupont', 'Anne', 'anne@example.com', '0612345678', 314, 1985, 1, '2027-03-01 00:00:00', GETDATE(), '2020-01-01 09:00:00');
INSERT INTO CarteFidel (numInterne, idMag, intitule, nom, prenom, email, mobile, pays, isOptOut, isMailOptOut, dateModif) VALUES ('C0002', 908, 1, 'Jansen', 'Piet', '', '0611111111', 'nl', 0, 1, GETDATE());
INSERT INTO CarteFidel (numInterne, idMag, email, isMailOptOut) VALUES ('C0003', 1, 'exclu@example.com', 1);
INSERT INTO CarteFidelEnfant (idFidel, genre, prenom, dateNaissance, lienParente) VALUES (1, 1, 'Leo', '2020-05-04', 1), (1, 2, 'Mia', 'pas une date', 2);
INSERT INTO Vendeur (id, nom, prenom) VALUES (1, 'Durand', 'Paul');
INSERT INTO Caisse (id, idMag, date, closed) VALUES (1, 1, DATEADD(day, -1, GETDATE()), 1), (2, 259, DATEADD(day, -3, GETDATE()), 0), (3, 259, GETDATE(), 0);
INSERT INTO Ticket (id, idCaisse, idVendeur, idFidel, optionTicket, heure, montant) VALUES (1, 1, 1, 1, 0, '2026-12-15 14:30:00', 120), (2, 2, 1, 2, 0, '2026-12-13 11:00:00', 60), (3, 1, 1, 1, 2, '2026-12-15 15:00:00', 10), (4, 1, 1, 0, 0, '2026-12-15 16:00:00', 10);
INSERT INTO Categorie (id, nom) VALUES (1, 'Vêtements');
INSERT INTO SousCategorie (id, nom) VALUES (1, 'Bodies');
INSERT INTO Model (id, nom, marque, description, pVente, idCat, idSousCat) VALUES (1, 'Body coton', 'Marque', 'Body en coton', 60, 1, 1);
INSERT INTO Article (id, idMod, codeB_EAN) VALUES (1, 1, '3000000000011'), (2, 1, '3000000000028');
INSERT INTO TicketLigne (id, idTicket, idArticle, qte, pVente, remise, TVA) VALUES (1, 1, 1, 1, 60, 5, 20), (2, 1, 2, 2, 60, NULL, 20), (3, 2, 1, 1, 60, NULL, 20), (4, 3, 1, 1, 10, NULL, 20);
INSERT INTO Critere (id, nom) VALUES (1, 'Bio'), (2, 'Coton');
INSERT INTO Mod_Crit (idMod, idCrit) VALUES (1, 1), (1, 2);
