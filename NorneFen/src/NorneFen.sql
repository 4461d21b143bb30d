-- NorneFen's data in the company database: its user tables ([@NAME] is table @NAME, keyed by Code)
-- and the user fields that no code of the add-on creates (CheckInstall_* adds its own at start
-- through the data API). Each user field is also described in CUFD, as the client does.

-- Extension NorneFen des contrats de service
CREATE TABLE [@IXVINOR_ContratService] (Code NVARCHAR(50) COLLATE NOCASE PRIMARY KEY, Name NVARCHAR(100) COLLATE NOCASE, [U_FrequQte] INTEGER, [U_FrequUnite] NVARCHAR(1) COLLATE NOCASE, [U_JourGen] INTEGER, [U_TypeDoc] NVARCHAR(1) COLLATE NOCASE, [U_Souche] INTEGER, [U_NumDevis] INTEGER, [U_AlerteTxt] NVARCHAR(254) COLLATE NOCASE, [U_AlerteDate] DATETEXT);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_ContratService', 0, 'FrequQte', 'FrequQte', 'N', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_ContratService', 1, 'FrequUnite', 'FrequUnite', 'A', 1);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_ContratService', 2, 'JourGen', 'JourGen', 'N', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_ContratService', 3, 'TypeDoc', 'TypeDoc', 'A', 1);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_ContratService', 4, 'Souche', 'Souche', 'N', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_ContratService', 5, 'NumDevis', 'NumDevis', 'N', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_ContratService', 6, 'AlerteTxt', 'AlerteTxt', 'A', 254);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_ContratService', 7, 'AlerteDate', 'AlerteDate', 'D', 0);

-- Chantiers des clients
CREATE TABLE [@IXVINOR_Chantiers] (Code NVARCHAR(50) COLLATE NOCASE PRIMARY KEY, Name NVARCHAR(100) COLLATE NOCASE, [U_CodeCli] NVARCHAR(15) COLLATE NOCASE, [U_Nom] NVARCHAR(100) COLLATE NOCASE, [U_Adr1] NVARCHAR(100) COLLATE NOCASE, [U_Adr2] NVARCHAR(100) COLLATE NOCASE, [U_Adr3] NVARCHAR(100) COLLATE NOCASE, [U_CP] NVARCHAR(20) COLLATE NOCASE, [U_Ville] NVARCHAR(100) COLLATE NOCASE, [U_Pays] NVARCHAR(3) COLLATE NOCASE);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_Chantiers', 0, 'CodeCli', 'CodeCli', 'A', 15);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_Chantiers', 1, 'Nom', 'Nom', 'A', 100);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_Chantiers', 2, 'Adr1', 'Adr1', 'A', 100);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_Chantiers', 3, 'Adr2', 'Adr2', 'A', 100);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_Chantiers', 4, 'Adr3', 'Adr3', 'A', 100);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_Chantiers', 5, 'CP', 'CP', 'A', 20);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_Chantiers', 6, 'Ville', 'Ville', 'A', 100);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_Chantiers', 7, 'Pays', 'Pays', 'A', 3);

-- Evènements des fiches déquipement
CREATE TABLE [@IXVINOR_NorneFen_EvtFE] (Code NVARCHAR(50) COLLATE NOCASE PRIMARY KEY, Name NVARCHAR(100) COLLATE NOCASE, [U_insID] INTEGER, [U_CardCode] NVARCHAR(15) COLLATE NOCASE, [U_ContractID] INTEGER, [U_Date] DATETEXT, [U_Heure] INTEGER, [U_Nature] INTEGER, [U_Date1] DATETEXT, [U_Date2] DATETEXT, [U_Libelle1] NVARCHAR(254) COLLATE NOCASE, [U_Libelle2] NVARCHAR(254) COLLATE NOCASE, [U_Libelle3] NVARCHAR(254) COLLATE NOCASE, [U_Libelle4] NVARCHAR(254) COLLATE NOCASE, [U_User] NVARCHAR(50) COLLATE NOCASE, [U_Computer] NVARCHAR(50) COLLATE NOCASE, [U_Annule] NVARCHAR(1) COLLATE NOCASE DEFAULT 'N', [U_AnComm] NVARCHAR(254) COLLATE NOCASE);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtFE', 0, 'insID', 'insID', 'N', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtFE', 1, 'CardCode', 'CardCode', 'A', 15);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtFE', 2, 'ContractID', 'ContractID', 'N', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtFE', 3, 'Date', 'Date', 'D', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtFE', 4, 'Heure', 'Heure', 'N', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtFE', 5, 'Nature', 'Nature', 'N', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtFE', 6, 'Date1', 'Date1', 'D', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtFE', 7, 'Date2', 'Date2', 'D', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtFE', 8, 'Libelle1', 'Libelle1', 'A', 254);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtFE', 9, 'Libelle2', 'Libelle2', 'A', 254);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtFE', 10, 'Libelle3', 'Libelle3', 'A', 254);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtFE', 11, 'Libelle4', 'Libelle4', 'A', 254);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtFE', 12, 'User', 'User', 'A', 50);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtFE', 13, 'Computer', 'Computer', 'A', 50);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize, Dflt) VALUES ('@IXVINOR_NorneFen_EvtFE', 14, 'Annule', 'Annule', 'A', 1, 'N');
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtFE', 15, 'AnComm', 'AnComm', 'A', 254);

-- Evènements des contrats de service
CREATE TABLE [@IXVINOR_NorneFen_EvtCS] (Code NVARCHAR(50) COLLATE NOCASE PRIMARY KEY, Name NVARCHAR(100) COLLATE NOCASE, [U_CardCode] NVARCHAR(15) COLLATE NOCASE, [U_ContractID] INTEGER, [U_Date] DATETEXT, [U_Heure] INTEGER, [U_Nature] INTEGER, [U_Date1] DATETEXT, [U_Date2] DATETEXT, [U_Libelle1] NVARCHAR(254) COLLATE NOCASE, [U_Libelle2] NVARCHAR(254) COLLATE NOCASE, [U_Libelle3] NVARCHAR(254) COLLATE NOCASE, [U_Libelle4] NVARCHAR(254) COLLATE NOCASE, [U_User] NVARCHAR(50) COLLATE NOCASE, [U_Computer] NVARCHAR(50) COLLATE NOCASE, [U_Annule] NVARCHAR(1) COLLATE NOCASE DEFAULT 'N', [U_AnComm] NVARCHAR(254) COLLATE NOCASE);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtCS', 0, 'CardCode', 'CardCode', 'A', 15);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtCS', 1, 'ContractID', 'ContractID', 'N', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtCS', 2, 'Date', 'Date', 'D', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtCS', 3, 'Heure', 'Heure', 'N', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtCS', 4, 'Nature', 'Nature', 'N', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtCS', 5, 'Date1', 'Date1', 'D', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtCS', 6, 'Date2', 'Date2', 'D', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtCS', 7, 'Libelle1', 'Libelle1', 'A', 254);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtCS', 8, 'Libelle2', 'Libelle2', 'A', 254);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtCS', 9, 'Libelle3', 'Libelle3', 'A', 254);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtCS', 10, 'Libelle4', 'Libelle4', 'A', 254);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtCS', 11, 'User', 'User', 'A', 50);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtCS', 12, 'Computer', 'Computer', 'A', 50);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize, Dflt) VALUES ('@IXVINOR_NorneFen_EvtCS', 13, 'Annule', 'Annule', 'A', 1, 'N');
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_EvtCS', 14, 'AnComm', 'AnComm', 'A', 254);

-- Paramètres NorneFen
CREATE TABLE [@IXVINOR_NorneFen_Params] (Code NVARCHAR(50) COLLATE NOCASE PRIMARY KEY, Name NVARCHAR(100) COLLATE NOCASE, [U_Souche] INTEGER, [U_SoucheE] INTEGER, [U_SoucheP] INTEGER, [U_ClientInt] NVARCHAR(15) COLLATE NOCASE, [U_GrpDelnk] INTEGER, [U_GrpFin] INTEGER, [U_ArtLocP] NVARCHAR(50) COLLATE NOCASE, [U_ArtPen] NVARCHAR(50) COLLATE NOCASE, [U_DossCont] NVARCHAR(254) COLLATE NOCASE, [U_DossCon2] NVARCHAR(254) COLLATE NOCASE, [U_DossAven] NVARCHAR(254) COLLATE NOCASE, [U_DossAve2] NVARCHAR(254) COLLATE NOCASE, [U_DfCdtPay] INTEGER, [U_DfModPay] NVARCHAR(15) COLLATE NOCASE);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_Params', 0, 'Souche', 'Souche', 'N', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_Params', 1, 'SoucheE', 'SoucheE', 'N', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_Params', 2, 'SoucheP', 'SoucheP', 'N', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_Params', 3, 'ClientInt', 'ClientInt', 'A', 15);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_Params', 4, 'GrpDelnk', 'GrpDelnk', 'N', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_Params', 5, 'GrpFin', 'GrpFin', 'N', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_Params', 6, 'ArtLocP', 'ArtLocP', 'A', 50);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_Params', 7, 'ArtPen', 'ArtPen', 'A', 50);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_Params', 8, 'DossCont', 'DossCont', 'A', 254);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_Params', 9, 'DossCon2', 'DossCon2', 'A', 254);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_Params', 10, 'DossAven', 'DossAven', 'A', 254);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_Params', 11, 'DossAve2', 'DossAve2', 'A', 254);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_Params', 12, 'DfCdtPay', 'DfCdtPay', 'N', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_NorneFen_Params', 13, 'DfModPay', 'DfModPay', 'A', 15);

-- Pièces jointes des opérations
CREATE TABLE [@IXVINOR_PJAnnulation] (Code NVARCHAR(50) COLLATE NOCASE PRIMARY KEY, Name NVARCHAR(100) COLLATE NOCASE, [U_IdOperation] NVARCHAR(50) COLLATE NOCASE, [U_Type] INTEGER, [U_IdElement] NVARCHAR(50) COLLATE NOCASE, [U_FileName] NVARCHAR(254) COLLATE NOCASE);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_PJAnnulation', 0, 'IdOperation', 'IdOperation', 'A', 50);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_PJAnnulation', 1, 'Type', 'Type', 'N', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_PJAnnulation', 2, 'IdElement', 'IdElement', 'A', 50);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@IXVINOR_PJAnnulation', 3, 'FileName', 'FileName', 'A', 254);

-- Agences internes
CREATE TABLE [@MG2S_AgencesInt] (Code NVARCHAR(50) COLLATE NOCASE PRIMARY KEY, Name NVARCHAR(100) COLLATE NOCASE);

-- Opérations enregistrées pour annulation
CREATE TABLE [@MG2S_DataAnnulation] (Code NVARCHAR(50) COLLATE NOCASE PRIMARY KEY, Name NVARCHAR(100) COLLATE NOCASE, [U_IdOperation] NVARCHAR(50) COLLATE NOCASE, [U_Type] INTEGER, [U_DateOperation] DATETEXT, [U_HeureOperation] INTEGER, [U_User] NVARCHAR(50) COLLATE NOCASE, [U_Poste] NVARCHAR(50) COLLATE NOCASE, [U_Annule] NVARCHAR(1) COLLATE NOCASE DEFAULT 'N', [U_DATA_XML] NTEXT, [U_Version_XML] NVARCHAR(20) COLLATE NOCASE);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@MG2S_DataAnnulation', 0, 'IdOperation', 'IdOperation', 'A', 50);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@MG2S_DataAnnulation', 1, 'Type', 'Type', 'N', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@MG2S_DataAnnulation', 2, 'DateOperation', 'DateOperation', 'D', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@MG2S_DataAnnulation', 3, 'HeureOperation', 'HeureOperation', 'N', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@MG2S_DataAnnulation', 4, 'User', 'User', 'A', 50);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@MG2S_DataAnnulation', 5, 'Poste', 'Poste', 'A', 50);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize, Dflt) VALUES ('@MG2S_DataAnnulation', 6, 'Annule', 'Annule', 'A', 1, 'N');
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@MG2S_DataAnnulation', 7, 'DATA_XML', 'DATA_XML', 'M', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@MG2S_DataAnnulation', 8, 'Version_XML', 'Version_XML', 'A', 20);

-- Engagements des fiches déquipement
CREATE TABLE [@MG2S_DealFE] (Code NVARCHAR(50) COLLATE NOCASE PRIMARY KEY, Name NVARCHAR(100) COLLATE NOCASE, [U_DureeInitiale] INTEGER, [U_DureeTotale] INTEGER);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@MG2S_DealFE', 0, 'DureeInitiale', 'DureeInitiale', 'N', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@MG2S_DealFE', 1, 'DureeTotale', 'DureeTotale', 'N', 0);

-- Eléments des opérations
CREATE TABLE [@MG2S_ElementsAnnule] (Code NVARCHAR(50) COLLATE NOCASE PRIMARY KEY, Name NVARCHAR(100) COLLATE NOCASE, [U_IdOperation] NVARCHAR(50) COLLATE NOCASE, [U_Type] INTEGER, [U_IdElement] NVARCHAR(50) COLLATE NOCASE);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@MG2S_ElementsAnnule', 0, 'IdOperation', 'IdOperation', 'A', 50);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@MG2S_ElementsAnnule', 1, 'Type', 'Type', 'N', 0);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@MG2S_ElementsAnnule', 2, 'IdElement', 'IdElement', 'A', 50);

-- Types dopération
CREATE TABLE [@MG2S_NORNEFEN_TYPOP] (Code NVARCHAR(50) COLLATE NOCASE PRIMARY KEY, Name NVARCHAR(100) COLLATE NOCASE, [U_ReqAct] NVARCHAR(1) COLLATE NOCASE, [U_ChkSujetAct] NVARCHAR(1) COLLATE NOCASE, [U_SujetAct] NVARCHAR(100) COLLATE NOCASE);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@MG2S_NORNEFEN_TYPOP', 0, 'ReqAct', 'ReqAct', 'A', 1);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@MG2S_NORNEFEN_TYPOP', 1, 'ChkSujetAct', 'ChkSujetAct', 'A', 1);
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('@MG2S_NORNEFEN_TYPOP', 2, 'SujetAct', 'SujetAct', 'A', 100);

-- Motifs de prolongation
CREATE TABLE [@MG2S_NorneFen_MotPrl] (Code NVARCHAR(50) COLLATE NOCASE PRIMARY KEY, Name NVARCHAR(100) COLLATE NOCASE);

-- Marchés
CREATE TABLE [@MARCHE] (Code NVARCHAR(50) COLLATE NOCASE PRIMARY KEY, Name NVARCHAR(100) COLLATE NOCASE);

-- User fields of the ERP's tables
ALTER TABLE [OINS] ADD COLUMN [U_MARCHE] NVARCHAR(30) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OINS', 0, 'MARCHE', 'MARCHE', 'A', 30);
ALTER TABLE [OINS] ADD COLUMN [U_STATUT_FIN] NVARCHAR(1) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OINS', 1, 'STATUT_FIN', 'STATUT_FIN', 'A', 1);
ALTER TABLE [OINS] ADD COLUMN [U_CABINE] NVARCHAR(30) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OINS', 2, 'CABINE', 'CABINE', 'A', 30);
ALTER TABLE [OINS] ADD COLUMN [U_ECOFLEX] NVARCHAR(30) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OINS', 3, 'ECOFLEX', 'ECOFLEX', 'A', 30);
ALTER TABLE [OINS] ADD COLUMN [U_AUTRES_OPTIONS] NVARCHAR(30) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OINS', 4, 'AUTRES_OPTIONS', 'AUTRES_OPTIONS', 'A', 30);
ALTER TABLE [OINS] ADD COLUMN [U_AUTRES_OPT_TXT] NVARCHAR(254) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OINS', 5, 'AUTRES_OPT_TXT', 'AUTRES_OPT_TXT', 'A', 254);
ALTER TABLE [OINS] ADD COLUMN [U_TARIF_SPECIAL] NVARCHAR(30) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OINS', 6, 'TARIF_SPECIAL', 'TARIF_SPECIAL', 'A', 30);
ALTER TABLE [OINS] ADD COLUMN [U_TARIF_SPEC_TXT] NVARCHAR(254) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OINS', 7, 'TARIF_SPEC_TXT', 'TARIF_SPEC_TXT', 'A', 254);
ALTER TABLE [OINS] ADD COLUMN [U_SANS_COND_SPEC] NVARCHAR(1) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OINS', 8, 'SANS_COND_SPEC', 'SANS_COND_SPEC', 'A', 1);
ALTER TABLE [OINS] ADD COLUMN [U_N_VISITE_1] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OINS', 9, 'N_VISITE_1', 'N_VISITE_1', 'D', 0);
ALTER TABLE [OINS] ADD COLUMN [U_N_VISITE_2] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OINS', 10, 'N_VISITE_2', 'N_VISITE_2', 'D', 0);
ALTER TABLE [OINS] ADD COLUMN [U_N_VISITE_3] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OINS', 11, 'N_VISITE_3', 'N_VISITE_3', 'D', 0);
ALTER TABLE [OINS] ADD COLUMN [U_N_VISITE_4] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OINS', 12, 'N_VISITE_4', 'N_VISITE_4', 'D', 0);
ALTER TABLE [OINS] ADD COLUMN [U_N1_VISITE_1] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OINS', 13, 'N1_VISITE_1', 'N1_VISITE_1', 'D', 0);
ALTER TABLE [OINS] ADD COLUMN [U_N1_VISITE_2] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OINS', 14, 'N1_VISITE_2', 'N1_VISITE_2', 'D', 0);
ALTER TABLE [OINS] ADD COLUMN [U_N1_VISITE_3] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OINS', 15, 'N1_VISITE_3', 'N1_VISITE_3', 'D', 0);
ALTER TABLE [OINS] ADD COLUMN [U_N1_VISITE_4] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OINS', 16, 'N1_VISITE_4', 'N1_VISITE_4', 'D', 0);
ALTER TABLE [OINS] ADD COLUMN [U_N2_VISITE_1] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OINS', 17, 'N2_VISITE_1', 'N2_VISITE_1', 'D', 0);
ALTER TABLE [OINS] ADD COLUMN [U_N2_VISITE_2] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OINS', 18, 'N2_VISITE_2', 'N2_VISITE_2', 'D', 0);
ALTER TABLE [OINS] ADD COLUMN [U_N2_VISITE_3] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OINS', 19, 'N2_VISITE_3', 'N2_VISITE_3', 'D', 0);
ALTER TABLE [OINS] ADD COLUMN [U_N2_VISITE_4] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OINS', 20, 'N2_VISITE_4', 'N2_VISITE_4', 'D', 0);
ALTER TABLE [OITM] ADD COLUMN [U_IXVINOR_ArtLoc] NVARCHAR(50) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OITM', 0, 'IXVINOR_ArtLoc', 'IXVINOR_ArtLoc', 'A', 50);
ALTER TABLE [OITM] ADD COLUMN [U_IXVINOR_ArtEnt] NVARCHAR(50) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OITM', 1, 'IXVINOR_ArtEnt', 'IXVINOR_ArtEnt', 'A', 50);
ALTER TABLE [OITM] ADD COLUMN [U_IXVINOR_ArtRac] NVARCHAR(50) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OITM', 2, 'IXVINOR_ArtRac', 'IXVINOR_ArtRac', 'A', 50);
ALTER TABLE [OCRD] ADD COLUMN [U_MG2S_ContratC] NVARCHAR(254) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCRD', 0, 'MG2S_ContratC', 'MG2S_ContratC', 'A', 254);
ALTER TABLE [OCRD] ADD COLUMN [U_IXVINOR_AuthPrel] NVARCHAR(254) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCRD', 1, 'IXVINOR_AuthPrel', 'IXVINOR_AuthPrel', 'A', 254);
ALTER TABLE [OCRD] ADD COLUMN [U_GIE_IBAN] NVARCHAR(50) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCRD', 2, 'GIE_IBAN', 'GIE_IBAN', 'A', 50);
ALTER TABLE [OCRD] ADD COLUMN [U_GIE_BIC] NVARCHAR(20) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCRD', 3, 'GIE_BIC', 'GIE_BIC', 'A', 20);
ALTER TABLE [OCRD] ADD COLUMN [U_GIE_RUM] NVARCHAR(35) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCRD', 4, 'GIE_RUM', 'GIE_RUM', 'A', 35);
ALTER TABLE [OCRD] ADD COLUMN [U_CT_COND_SPEC] NVARCHAR(254) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCRD', 5, 'CT_COND_SPEC', 'CT_COND_SPEC', 'A', 254);
ALTER TABLE [OCRD] ADD COLUMN [U_IXVINOR_CntCdtPay] INTEGER;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCRD', 6, 'IXVINOR_CntCdtPay', 'IXVINOR_CntCdtPay', 'N', 0);
ALTER TABLE [OCRD] ADD COLUMN [U_IXVINOR_CntModPay] NVARCHAR(15) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCRD', 7, 'IXVINOR_CntModPay', 'IXVINOR_CntModPay', 'A', 15);
ALTER TABLE [CRD1] ADD COLUMN [U_CONTACT] NVARCHAR(100) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('CRD1', 0, 'CONTACT', 'CONTACT', 'A', 100);
ALTER TABLE [OCTR] ADD COLUMN [U_IXVINOR_FINCTR] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 0, 'IXVINOR_FINCTR', 'IXVINOR_FINCTR', 'D', 0);
ALTER TABLE [OCTR] ADD COLUMN [U_IXVINOR_FININIT] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 1, 'IXVINOR_FININIT', 'IXVINOR_FININIT', 'D', 0);
ALTER TABLE [OCTR] ADD COLUMN [U_MG2S_HISTO] NTEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 2, 'MG2S_HISTO', 'MG2S_HISTO', 'M', 0);
ALTER TABLE [OCTR] ADD COLUMN [U_IXVINOR_SUIVIREN] NVARCHAR(10) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 3, 'IXVINOR_SUIVIREN', 'IXVINOR_SUIVIREN', 'A', 10);
ALTER TABLE [OCTR] ADD COLUMN [U_IXVINOR_CTRREN] INTEGER;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 4, 'IXVINOR_CTRREN', 'IXVINOR_CTRREN', 'N', 0);
ALTER TABLE [OCTR] ADD COLUMN [U_MG2S_TermEchu] NVARCHAR(1) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 5, 'MG2S_TermEchu', 'MG2S_TermEchu', 'A', 1);
ALTER TABLE [OCTR] ADD COLUMN [U_TypeLoc] NVARCHAR(1) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 6, 'TypeLoc', 'TypeLoc', 'A', 1);
ALTER TABLE [OCTR] ADD COLUMN [U_AUTO_PRELVT] NVARCHAR(1) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 7, 'AUTO_PRELVT', 'AUTO_PRELVT', 'A', 1);
ALTER TABLE [OCTR] ADD COLUMN [U_MG2S_DMDMAT] NVARCHAR(254) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 8, 'MG2S_DMDMAT', 'MG2S_DMDMAT', 'A', 254);
ALTER TABLE [OCTR] ADD COLUMN [U_MG2S_DMDREM] NVARCHAR(254) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 9, 'MG2S_DMDREM', 'MG2S_DMDREM', 'A', 254);
ALTER TABLE [OCTR] ADD COLUMN [U_MG2S_RIB_ID] INTEGER;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 10, 'MG2S_RIB_ID', 'MG2S_RIB_ID', 'N', 0);
ALTER TABLE [OCTR] ADD COLUMN [U_MG2S_RIB_NAME] NVARCHAR(250) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 11, 'MG2S_RIB_NAME', 'MG2S_RIB_NAME', 'A', 250);
ALTER TABLE [OCTR] ADD COLUMN [U_MG2S_RIB_BANK] NVARCHAR(30) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 12, 'MG2S_RIB_BANK', 'MG2S_RIB_BANK', 'A', 30);
ALTER TABLE [OCTR] ADD COLUMN [U_MG2S_RIB_BRCH] NVARCHAR(50) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 13, 'MG2S_RIB_BRCH', 'MG2S_RIB_BRCH', 'A', 50);
ALTER TABLE [OCTR] ADD COLUMN [U_MG2S_RIB_ACCT] NVARCHAR(50) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 14, 'MG2S_RIB_ACCT', 'MG2S_RIB_ACCT', 'A', 50);
ALTER TABLE [OCTR] ADD COLUMN [U_MG2S_RIB_KEY] NVARCHAR(2) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 15, 'MG2S_RIB_KEY', 'MG2S_RIB_KEY', 'A', 2);
ALTER TABLE [OCTR] ADD COLUMN [U_MG2S_RIB_BIC] NVARCHAR(50) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 16, 'MG2S_RIB_BIC', 'MG2S_RIB_BIC', 'A', 50);
ALTER TABLE [OCTR] ADD COLUMN [U_MG2S_RIB_IBAN] NVARCHAR(50) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 17, 'MG2S_RIB_IBAN', 'MG2S_RIB_IBAN', 'A', 50);
ALTER TABLE [OCTR] ADD COLUMN [U_MG2S_RUM_NO] NVARCHAR(35) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 18, 'MG2S_RUM_NO', 'MG2S_RUM_NO', 'A', 35);
ALTER TABLE [OCTR] ADD COLUMN [U_DOS_INCOMPLET] NVARCHAR(1) COLLATE NOCASE DEFAULT 'N';
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize, Dflt) VALUES ('OCTR', 19, 'DOS_INCOMPLET', 'DOS_INCOMPLET', 'A', 1, 'N');
ALTER TABLE [OCTR] ADD COLUMN [U_N_VISITE_1] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 20, 'N_VISITE_1', 'N_VISITE_1', 'D', 0);
ALTER TABLE [OCTR] ADD COLUMN [U_N_VISITE_2] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 21, 'N_VISITE_2', 'N_VISITE_2', 'D', 0);
ALTER TABLE [OCTR] ADD COLUMN [U_N_VISITE_3] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 22, 'N_VISITE_3', 'N_VISITE_3', 'D', 0);
ALTER TABLE [OCTR] ADD COLUMN [U_N_VISITE_4] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 23, 'N_VISITE_4', 'N_VISITE_4', 'D', 0);
ALTER TABLE [OCTR] ADD COLUMN [U_N1_VISITE_1] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 24, 'N1_VISITE_1', 'N1_VISITE_1', 'D', 0);
ALTER TABLE [OCTR] ADD COLUMN [U_N1_VISITE_2] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 25, 'N1_VISITE_2', 'N1_VISITE_2', 'D', 0);
ALTER TABLE [OCTR] ADD COLUMN [U_N1_VISITE_3] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 26, 'N1_VISITE_3', 'N1_VISITE_3', 'D', 0);
ALTER TABLE [OCTR] ADD COLUMN [U_N1_VISITE_4] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 27, 'N1_VISITE_4', 'N1_VISITE_4', 'D', 0);
ALTER TABLE [OCTR] ADD COLUMN [U_N2_VISITE_1] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 28, 'N2_VISITE_1', 'N2_VISITE_1', 'D', 0);
ALTER TABLE [OCTR] ADD COLUMN [U_N2_VISITE_2] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 29, 'N2_VISITE_2', 'N2_VISITE_2', 'D', 0);
ALTER TABLE [OCTR] ADD COLUMN [U_N2_VISITE_3] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 30, 'N2_VISITE_3', 'N2_VISITE_3', 'D', 0);
ALTER TABLE [OCTR] ADD COLUMN [U_N2_VISITE_4] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTR', 31, 'N2_VISITE_4', 'N2_VISITE_4', 'D', 0);
ALTER TABLE [OCTT] ADD COLUMN [U_IXVINOR_Souche] INTEGER;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTT', 0, 'IXVINOR_Souche', 'IXVINOR_Souche', 'N', 0);
ALTER TABLE [OCTT] ADD COLUMN [U_MG2S_FQte] INTEGER;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTT', 1, 'MG2S_FQte', 'MG2S_FQte', 'N', 0);
ALTER TABLE [OCTT] ADD COLUMN [U_MG2S_FUnite] NVARCHAR(1) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTT', 2, 'MG2S_FUnite', 'MG2S_FUnite', 'A', 1);
ALTER TABLE [OCTT] ADD COLUMN [U_MG2S_TypeDoc] NVARCHAR(1) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTT', 3, 'MG2S_TypeDoc', 'MG2S_TypeDoc', 'A', 1);
ALTER TABLE [OCTT] ADD COLUMN [U_TypeLoc] NVARCHAR(1) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OCTT', 4, 'TypeLoc', 'TypeLoc', 'A', 1);
ALTER TABLE [OQUT] ADD COLUMN [U_IXVINOR_ContractID] INTEGER;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OQUT', 0, 'IXVINOR_ContractID', 'IXVINOR_ContractID', 'N', 0);
ALTER TABLE [OQUT] ADD COLUMN [U_IXVINOR_Chantier] NVARCHAR(100) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OQUT', 1, 'IXVINOR_Chantier', 'IXVINOR_Chantier', 'A', 100);
ALTER TABLE [OQUT] ADD COLUMN [U_IXVINOR_PCLI_DST] NVARCHAR(15) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OQUT', 2, 'IXVINOR_PCLI_DST', 'IXVINOR_PCLI_DST', 'A', 15);
ALTER TABLE [OQUT] ADD COLUMN [U_IXVINOR_CCLI_DST] INTEGER;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OQUT', 3, 'IXVINOR_CCLI_DST', 'IXVINOR_CCLI_DST', 'N', 0);
ALTER TABLE [OQUT] ADD COLUMN [U_DEP_LIV] NVARCHAR(100) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OQUT', 4, 'DEP_LIV', 'DEP_LIV', 'A', 100);
ALTER TABLE [OQUT] ADD COLUMN [U_MARCHE] NVARCHAR(30) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OQUT', 5, 'MARCHE', 'MARCHE', 'A', 30);
ALTER TABLE [ORDR] ADD COLUMN [U_IXVINOR_ContractID] INTEGER;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('ORDR', 0, 'IXVINOR_ContractID', 'IXVINOR_ContractID', 'N', 0);
ALTER TABLE [ORDR] ADD COLUMN [U_MG2S_DebPer] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('ORDR', 1, 'MG2S_DebPer', 'MG2S_DebPer', 'D', 0);
ALTER TABLE [ORDR] ADD COLUMN [U_MG2S_FinPer] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('ORDR', 2, 'MG2S_FinPer', 'MG2S_FinPer', 'D', 0);
ALTER TABLE [ORDR] ADD COLUMN [U_IXVINOR_Chantier] NVARCHAR(100) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('ORDR', 3, 'IXVINOR_Chantier', 'IXVINOR_Chantier', 'A', 100);
ALTER TABLE [ORDR] ADD COLUMN [U_MARCHE] NVARCHAR(30) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('ORDR', 4, 'MARCHE', 'MARCHE', 'A', 30);
ALTER TABLE [ODLN] ADD COLUMN [U_IXVINOR_ContractID] INTEGER;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('ODLN', 0, 'IXVINOR_ContractID', 'IXVINOR_ContractID', 'N', 0);
ALTER TABLE [ODLN] ADD COLUMN [U_MG2S_DebPer] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('ODLN', 1, 'MG2S_DebPer', 'MG2S_DebPer', 'D', 0);
ALTER TABLE [ODLN] ADD COLUMN [U_MG2S_FinPer] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('ODLN', 2, 'MG2S_FinPer', 'MG2S_FinPer', 'D', 0);
ALTER TABLE [ODLN] ADD COLUMN [U_IXVINOR_Chantier] NVARCHAR(100) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('ODLN', 3, 'IXVINOR_Chantier', 'IXVINOR_Chantier', 'A', 100);
ALTER TABLE [ODLN] ADD COLUMN [U_MARCHE] NVARCHAR(30) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('ODLN', 4, 'MARCHE', 'MARCHE', 'A', 30);
ALTER TABLE [OINV] ADD COLUMN [U_IXVINOR_ContractID] INTEGER;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OINV', 0, 'IXVINOR_ContractID', 'IXVINOR_ContractID', 'N', 0);
ALTER TABLE [OINV] ADD COLUMN [U_MG2S_DebPer] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OINV', 1, 'MG2S_DebPer', 'MG2S_DebPer', 'D', 0);
ALTER TABLE [OINV] ADD COLUMN [U_MG2S_FinPer] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OINV', 2, 'MG2S_FinPer', 'MG2S_FinPer', 'D', 0);
ALTER TABLE [OINV] ADD COLUMN [U_IXVINOR_Chantier] NVARCHAR(100) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OINV', 3, 'IXVINOR_Chantier', 'IXVINOR_Chantier', 'A', 100);
ALTER TABLE [OINV] ADD COLUMN [U_MARCHE] NVARCHAR(30) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('OINV', 4, 'MARCHE', 'MARCHE', 'A', 30);
ALTER TABLE [ORIN] ADD COLUMN [U_IXVINOR_ContractID] INTEGER;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('ORIN', 0, 'IXVINOR_ContractID', 'IXVINOR_ContractID', 'N', 0);
ALTER TABLE [ORIN] ADD COLUMN [U_MG2S_DebPer] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('ORIN', 1, 'MG2S_DebPer', 'MG2S_DebPer', 'D', 0);
ALTER TABLE [ORIN] ADD COLUMN [U_MG2S_FinPer] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('ORIN', 2, 'MG2S_FinPer', 'MG2S_FinPer', 'D', 0);
ALTER TABLE [ORIN] ADD COLUMN [U_IXVINOR_Chantier] NVARCHAR(100) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('ORIN', 3, 'IXVINOR_Chantier', 'IXVINOR_Chantier', 'A', 100);
ALTER TABLE [ORIN] ADD COLUMN [U_MARCHE] NVARCHAR(30) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('ORIN', 4, 'MARCHE', 'MARCHE', 'A', 30);
ALTER TABLE [ODRF] ADD COLUMN [U_IXVINOR_ContractID] INTEGER;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('ODRF', 0, 'IXVINOR_ContractID', 'IXVINOR_ContractID', 'N', 0);
ALTER TABLE [ODRF] ADD COLUMN [U_MG2S_DebPer] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('ODRF', 1, 'MG2S_DebPer', 'MG2S_DebPer', 'D', 0);
ALTER TABLE [ODRF] ADD COLUMN [U_MG2S_FinPer] DATETEXT;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('ODRF', 2, 'MG2S_FinPer', 'MG2S_FinPer', 'D', 0);
ALTER TABLE [ODRF] ADD COLUMN [U_IXVINOR_Chantier] NVARCHAR(100) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('ODRF', 3, 'IXVINOR_Chantier', 'IXVINOR_Chantier', 'A', 100);
ALTER TABLE [ODRF] ADD COLUMN [U_MARCHE] NVARCHAR(30) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('ODRF', 4, 'MARCHE', 'MARCHE', 'A', 30);
ALTER TABLE [ODLN] ADD COLUMN [U_IXVINOR_MES] NVARCHAR(1) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('ODLN', 5, 'IXVINOR_MES', 'IXVINOR_MES', 'A', 1);
ALTER TABLE [QUT1] ADD COLUMN [U_IXVINOR_SERIAL] NVARCHAR(36) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('QUT1', 0, 'IXVINOR_SERIAL', 'IXVINOR_SERIAL', 'A', 36);
ALTER TABLE [RDR1] ADD COLUMN [U_IXVINOR_SERIAL] NVARCHAR(36) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('RDR1', 0, 'IXVINOR_SERIAL', 'IXVINOR_SERIAL', 'A', 36);
ALTER TABLE [DLN1] ADD COLUMN [U_IXVINOR_SERIAL] NVARCHAR(36) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('DLN1', 0, 'IXVINOR_SERIAL', 'IXVINOR_SERIAL', 'A', 36);
ALTER TABLE [INV1] ADD COLUMN [U_IXVINOR_SERIAL] NVARCHAR(36) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('INV1', 0, 'IXVINOR_SERIAL', 'IXVINOR_SERIAL', 'A', 36);
ALTER TABLE [RIN1] ADD COLUMN [U_IXVINOR_SERIAL] NVARCHAR(36) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('RIN1', 0, 'IXVINOR_SERIAL', 'IXVINOR_SERIAL', 'A', 36);
ALTER TABLE [DRF1] ADD COLUMN [U_IXVINOR_SERIAL] NVARCHAR(36) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('DRF1', 0, 'IXVINOR_SERIAL', 'IXVINOR_SERIAL', 'A', 36);
ALTER TABLE [PDN1] ADD COLUMN [U_IXVINOR_SERIAL] NVARCHAR(36) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('PDN1', 0, 'IXVINOR_SERIAL', 'IXVINOR_SERIAL', 'A', 36);
ALTER TABLE [PCH1] ADD COLUMN [U_IXVINOR_SERIAL] NVARCHAR(36) COLLATE NOCASE;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditSize) VALUES ('PCH1', 0, 'IXVINOR_SERIAL', 'IXVINOR_SERIAL', 'A', 36);


-- Requêtes enregistrées des listes (menus "Liste des matériels demandés en restitution" et
-- "Demandes de locations ponctuelles en attente"), catégorie MG2S_NorneFen
INSERT INTO OQCN (CatName) SELECT 'MG2S_NorneFen' WHERE NOT EXISTS (SELECT 1 FROM OQCN WHERE CatName='MG2S_NorneFen');
INSERT INTO OUQR (QCategory, QName, QString) SELECT CategoryId, 'Liste_DemandeRestitutions', 'SELECT OINS.insID AS ''FE'', OINS.itemCode AS ''Article'', OINS.itemName AS ''Description'', OINS.internalSN AS ''N° de série'', OINS.customer AS ''Code client'', OINS.custmrName AS ''Nom client'', OINS.instLction AS ''Lieu d''''installation'', (SELECT MAX(CTR1.ContractID) FROM CTR1 INNER JOIN OCTR ON OCTR.ContractID=CTR1.ContractID WHERE CTR1.InsID=OINS.insID AND OCTR.SrvcType=''R'' AND OCTR.Status=''A'') AS ''Contrat'', OINS.U_MG2S_RestDate AS ''Restitution prévue'', OINS.U_MG2S_RestInfos AS ''Informations'' FROM OINS WHERE OINS.U_IXVINOR_DmdRestitu=''Y'' ORDER BY OINS.U_MG2S_RestDate, OINS.insID' FROM OQCN WHERE CatName='MG2S_NorneFen';
INSERT INTO OUQR (QCategory, QName, QString) SELECT CategoryId, 'Liste_DemandeLP_EnAttente', 'SELECT OCTR.ContractID AS ''Demande'', OCTR.CstmrCode AS ''Code client'', OCTR.CstmrName AS ''Nom client'', REPLACE(OCTR.Remarks1, ''Chantier : '', '''') AS ''Chantier'', OCTR.CntrcTmplt AS ''Modèle de contrat'', OCTR.StartDate AS ''Début'', OCTR.EndDate AS ''Fin'', OCTR.U_MG2S_DMDMAT AS ''Matériel demandé'', OCTR.U_MG2S_DMDREM AS ''Remarques'' FROM OCTR WHERE OCTR.Status=''D'' AND (OCTR.U_TypeLoc=''C'' OR OCTR.U_TypeLoc=''P'') ORDER BY OCTR.StartDate, OCTR.ContractID' FROM OQCN WHERE CatName='MG2S_NorneFen';
