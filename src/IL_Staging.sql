-- Staging tables for Load to SQL-Server: columns in the order of the DataSet tables that
-- Form1 copies by position (Partner = table 3, Adresse = 5, Personenbeziehung = 7).
CREATE TABLE __IL_Partner (PartnerNr nvarchar(255), Name nvarchar(255), Vorname nvarchar(255));
CREATE TABLE __IL_Adressen (PartnerNr nvarchar(255), Strasse nvarchar(255), PLZ nvarchar(255), Ort nvarchar(255));
CREATE TABLE __IL_Personenbeziehung (PartnerNr nvarchar(255), ZuPartnerNr nvarchar(255), Art nvarchar(255));
CREATE TABLE __IL_Partner_Adresse (PartnerNr nvarchar(255), Name nvarchar(255), Vorname nvarchar(255));
