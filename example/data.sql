-- Daten des Beispiels: das Standardformular Formulare/AV.PDF für Arbeitsverträge (AVM) und
-- der Mitarbeiter 42 der Filiale 7 mit seinem Foto; psql setzt :'bild' auf Bild.jpg in Base64.
DELETE FROM PM.tblPDFRepFields WHERE RepID = 'AVM';
DELETE FROM PM.tblPers WHERE persnr = 42 AND Fil = 7;

INSERT INTO PM.tblPers (persnr, Fil, Name, Befristet, Probezeit, Stunden, Lohn, Zuschlag, Bild)
VALUES (42, 7, 'Erika Muster', true, false, 38.5, 2450.5, 0.125, decode(:'bild', 'base64'));

INSERT INTO PM.tblPDFRepFields (RepID, RepFilename, DBTable, DBField, DBTyp, RepField)
SELECT 'AVM', 'AV.PDF', 'SELECT * FROM PM.tblPers WHERE (persnr=%lngID2%) AND (Fil=%lngID3%)', DBField, DBTyp, RepField
FROM (VALUES ('Name', NULL, 'Name'), ('Befristet', 'JN', 'Befristet'), ('Probezeit', 'YN', 'Probezeit'),
             ('Befristet', 'J', 'Befristet_J'), ('Probezeit', 'Y', 'Probezeit_Y'), ('Befristet', 'Ja-2', 'Vertragsart'),
             ('Stunden', 'F1', 'Stunden'), ('Lohn', 'F2', 'Lohn'), ('Zuschlag', 'P', 'Zuschlag')) AS Felder (DBField, DBTyp, RepField);

-- Ein fixes Feld: weder DBTable noch DBField, der Wert steht in DBTyp
INSERT INTO PM.tblPDFRepFields (RepID, RepFilename, DBTyp, RepField) VALUES ('AVM', 'AV.PDF', 'Berlin', 'Ort');
