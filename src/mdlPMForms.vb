Module mdlPMForms
   '''''''''''''''''''''''''''''''''''''''''''''''''
   'Deklarationen In Allgemein
   '''''''''''''''''''''''''''''''''''''''''''''''''
   Enum conPsy
      ''' <summary>
      ''' Members without an explicit value count up from the previous one, so conBez is 0 and the
      ''' list runs to conOTseparat at 49; each value is used as the first index into Psy.
      ''' </summary>
      conBez           'Kundenbezeichnung (Firma)
      conFiliale       'Filialzusatz
      conAdr           'Adresse
      conPLZ           'Postleitzahl
      conOrt           'Ort
      conBetrNr        'Betriebsnummer (BA)
      conZweigBetr     'Betriebsnummer (LNr 950 - DEÜV)
      conZweck         'Mehrwert? (Ja/Nein)
      conLAANr         'Betriebsnummer der LA-A (BA)
      conLAA           'Name der LA-A (BA)
      conTelefon       'Telefon
      conTelefax       'Telefax
      conPMPath        'Pfad der PM-Installation
      conLODASPath     'Pfad LODAS-Verzeichnis (?)
      conMWSt          'MwSt
      conMandant       'Mandantennummer
      conSN            'Seriennummer
      conVirgin        'Neuinstalllation
      conDataPath      'Pfad Datenbankdateien
      conWWTemplPath   'Pfad Word-Vorlagen
      conPMRPath       'Pfad Reportdateien Crystal
      conBGMitglNr     'BG-Mitgliedsnummer
      conLetzterMandant  'Letzter Mandant
      conWANPwd        'Datenbankpasswort
      conODBCLokal     'Lokale ODBC-Quelle
      conRePath        'Pfad Reportdateien Crystal
      conTmpPath       'Pfad Temp Windows Benutzer
      conMobil         'Geschäftliches Mobil
      conEmail         'Geschäftliche E-Mail-Adresse
      conVerzug1       'Fall 1 Mahnstufe
      conVerzug2       'Fall 2 Mahnstufe
      conMahnGeb       'Mahngebühren
      conAmtsholung    'Amtsholung
      conOVT           'Tage der Ortsveränderung
      conHW            'Tage des Hochwetters
      conVoksLohn      'Konto für Volks-/Goldbeträge
      conVoksFibu      'Volks-/Goldbeträge in der Fibu
      conFibuKasse     'Kasse in der FiBu
      conDebitFormel   'Debitorengestaltung
      conKHKOL         'St. Nr. Kostenstelle Konzentrator
      conUserCode      'Konstanter eigener Wert
      conBWAFix        'Ist BWA fix (True)?
      conBWANK         'Anzahl Nachkommastellen BWA
      conKalkFakt1     'Kalkulationsfaktor 1
      conKalkFakt2     'Kalkulationsfaktor 2
      conDatevBER      'Datev Montatsziffer Berechnungen
      conDatevMAN      'Datev Montatsziffer Mahnungen
      conSchwBProz     'Schwerbehindertenabgabe %
      conSchwBAG       'Schwerbehindertenabgabe AG
      conOTseparat     'Overheadzeiten separat behandeln?
      ''' <summary>
      ''' Jumps to 70, so 50 to 69 belong to no member here; conBGA2 and conBGA3 follow as 71 and
      ''' 72, conBetrSt as 73 and conArbeitstage as 74.
      ''' </summary>
      conBGA1 = 70     'Bereich 1 BGn (Define)
      conBGA2          'Bereich 2 BGn (Define)
      conBGA3          'Bereich 3 BGn (Define)
      conBetrSt        'Betriebsstätte
      conArbeitstage   'Arbeitstage
      ''' <summary>
      ''' Explicitly 76, so index 75 is skipped.
      ''' </summary>
      conStdDaten = 76 'Standarddaten setzen
      ''' <summary>
      ''' Restarts at 150; the Anfang/Ende pairs take consecutive values, e.g. conPNrAnfang 150 and
      ''' conPNrEnde 151, up to conKlNrEnde at 163.
      ''' </summary>
      conPNrAnfang = 150 'Projekte Anfang und Ende
      conPNrEnde
      conBNrAnfang     'Blätter Anfang und Ende
      conBNrEnde
      conANrAnfang     'Angebote Anfang und Ende
      conANrEnde
      conKNrAnfang     'Aufträge Anfang und Ende
      conKNrEnde
      conINrAnfang     'Rechnungen Anfang und Ende
      conINrEnde
      conRNrAnfang     'Mahnungen Anfang und Ende
      conRNrEnde
      conKlNrAnfang    'Klienten - Anfang und Ende
      conKlNrEnde
      ''' <summary>
      ''' Restarts at 170; counting on from here, conDokumente is 173 (read by fktAllGetFilename)
      ''' and the list ends at conWWTemplSrc with 197.
      ''' </summary>
      conKSt = 170     'Kostenstellen zeigen
      conStNr          'Steuernummer
      conTermineAlle   'Alle Benutzer (Termine)
      conDokumente     'Pfad Dokumentenmanagement
      conUhrzeiterfassung 'Minuten od. Stunden SOLL
      conProvision     'Werte für Provisionsberechnungen in Vorl.Arbeiten
      conProbezeit     'Probezeit in Monaten
      conUmlageverfahren  'Umlageverfahren aktiv oder nicht
      conZKtoModus
      conDokMgmtSVMeld
      conDokMgmtAÜV
      conSMTPSvr       'SMTP-Server
      conSMTPUsr       'SMTP-User
      conSMTPPWD       'SMTP-Passwort
      conStdK          'Standardkasse
      conStdU          'Standard-Umsatzsteuerschlüssel
      conStdF          'Standardfibukonto für Buchungen
      conReNrEx        'Lohnarten nicht abrechnen
      conGeschSt       'Geschäftsjahresstart (01 oder 10)
      conZKtoSepLA     'ZKtos für LA separat?
      conMinijobSteuerAN  'Minijob 2% Steuer Anteil AG
      conATZprodCodes  'ArbZ.-Codes für individuelle Produ./Unprod.
      conATZunprodCodes  'ArbZ.-Codes für individuelle Produ./Unprod.
      conUrlaubModus   'Urlaubsmodus (KAD / PSEUDO)
      conEntertaste    'Entertaste als Weiter-Taste
      conKontakteAlle  'Kontakte für Alle verfügbar
      conBLand         'Standard Ort
      ''' <summary>
      ''' 197 is the highest member value, so every member is a valid first index into Psy, whose
      ''' first dimension runs 0 to 299.
      ''' </summary>
      conWWTemplSrc    'Pfad der WW-Arbeitsvorlagen (temporär)
   End Enum
   '''''''''''''''''''''''''''''''''''''''''''''''''
   'Globale Variablen
   '''''''''''''''''''''''''''''''''''''''''''''''''
   Public Psy(299, 1) As String
   '''''''''''''''''''''''''''''''''''''''''''''''''
   'Programmversion
   '''''''''''''''''''''''''''''''''''''''''''''''''
   Public Const conPMVer = "Opti.PM® 5.60"
   '''''''''''''''''''''''''''''''''''''''''''''''''
   'Konstanten für SQL-Statements mit Option Strict
   '''''''''''''''''''''''''''''''''''''''''''''''''
   Public Const conSQLDelim1 = ", "
   ''' <summary>
   ''' These pieces join values into SQL text, e.g. "(" &amp; 5 &amp; conSQLDelim2 &amp; "abc" &amp;
   ''' conSQLDelim4 gives "(5, 'abc');" and conSQLDelim6 separates two quoted values.
   ''' </summary>
   Public Const conSQLDelim2 = ", '"
   Public Const conSQLDelim3 = "', "
   Public Const conSQLDelim4 = "');"
   Public Const conSQLDelim5 = ");"
   Public Const conSQLDelim6 = "', '"
   '''''''''''''''''''''''''''''''''''''''''''''''''
   'Enumerationen für ADO Recordsets
   '''''''''''''''''''''''''''''''''''''''''''''''''
   Enum enumObjectType
      ''' <summary>
      ''' The implicit values are 0, 1 and 2; they tell CheckDBNull which default to return for a
      ''' DBNull field.
      ''' </summary>
      StrType
      IntType
      DblType
   End Enum
   '-------------------------------------------------------------------------------
   'Sub     : CheckDBNull
   'Funktion: Testet Rückgabewerte aus ADO-Recordsets auf DBNull und ersetzt durch
   '          einen Defaultwert
   'Input   : Object
   'Output  :
   'Datum   : 10.05.05
   '-------------------------------------------------------------------------------
   Public Function CheckDBNull(ByVal obj As Object, _
                               Optional ByVal ObjectType As enumObjectType = enumObjectType.StrType) As Object

      ' Any value that is not DBNull, including Nothing, is returned unchanged whatever ObjectType
      ' says.
      CheckDBNull = obj

      ' And evaluates both sides, so IsDBNull runs on every branch test; only DBNull input is
      ' replaced, with "", an Integer 0 or a Double 0.0 boxed as Object.
      If ObjectType = enumObjectType.StrType And IsDBNull(obj) = True Then
         CheckDBNull = ""
      ElseIf ObjectType = enumObjectType.IntType And IsDBNull(obj) = True Then
         CheckDBNull = 0
      ElseIf ObjectType = enumObjectType.DblType And IsDBNull(obj) = True Then
         CheckDBNull = 0.0
      End If

   End Function
   '-------------------------------------------------------------------------------
   'Sub     : fktFeldWert
   'Funktion: Liest ein Feld eines ADO-Recordsets für eine Fehlermeldung; gibt es
   '          das Feld nicht, ist der Wert Nothing statt eines neuen Fehlers
   '-------------------------------------------------------------------------------
   Public Function fktFeldWert(ByVal rs As ADODB.Recordset, ByVal strFeld As String) As Object
      On Error Resume Next
      fktFeldWert = rs.Fields(strFeld).Value
   End Function
   '-----------------------------------------------------------------------------------------------
   'FUNKTION    : fktAllGetFilename
   'DATUM       : 30.08.2012
   'RÜCKGABE    : Object.Eigenschaft oder boolsch, wenn nach einer neuen Imageanlage mit überprüft wird
   'PARAMETER   : ID
   'AUFGABE     : Diese Rückgabeart ist für die generische Imageanlage notwendig,
   '            : um abzubilden, ob ein neuer Eintrag vorgenommen wurde oder nicht
   '-----------------------------------------------------------------------------------------------
   Public Function fktAllGetFilename(strTyp As String, strID1 As String, lngID2 As Long, _
                                     lngID3 As Long, lngID4 As Long, lngID5 As Long) As String
      ' dat is taken once so that day, month, year, hour, minute and second all come from the same
      ' instant and cannot roll over between the DatePart calls.
      Dim dat As Date
      Dim blnErr As Boolean, objErr As Object
      Dim strDir As String, strFile As String

      On Error GoTo Err_Handler

      ' blnErr starts as True and the shown code never sets it to False.
      blnErr = True
      dat = Now
      ' Verzeichnis bilden
      If Psy(conPsy.conDokumente, 1) = "" Then
         strDir = "C:\PM\DOKUMENTE"
      Else
         strDir = Psy(conPsy.conDokumente, 1)
      End If

      ' The type code picks the subfolder and which numeric IDs name it and the file; every file
      ' name ends in .ddMMyyyy.HHmmss.PDF from dat, so two calls within the same second with the
      ' same arguments return the same path.
      Select Case strTyp
         ' The folder joins the 8-digit lngID2 and the 6-digit lngID3 with a dot, e.g. 42 and 7
         ' give KUNDEN\00000042.000007\ANGEBOTE; the file name is ANGA, the first two
         ' characters of strID1, then 00000042.000007 and the timestamp.
         Case "ANGA"
            strDir = strDir & "\KUNDEN\" & Format(lngID2, StrDup(8, "0")) & "." & _
                     Format(lngID3, StrDup(6, "0")) & "\ANGEBOTE"
            ' The folder is created only when Dir reports it missing; CreateDirectory also creates
            ' any missing parent folders, so a fresh root works too.
            If Dir(strDir, vbDirectory) = "" Then
               Call System.IO.Directory.CreateDirectory(strDir)
            End If

            ' Left returns a shorter strID1 whole, and Format pads but never truncates, so IDs
            ' wider than 8 or 6 digits make longer names.
            strFile = strTyp & Left(strID1, 2) & Format(lngID2, StrDup(8, "0")) & "." & _
                      Format(lngID3, StrDup(6, "0")) & "." & _
                      Format(DatePart("d", dat), "00") & _
                      Format(DatePart("m", dat), "00") & _
                      Format(DatePart("yyyy", dat), "0000") & "." & _
                      Format(DatePart("h", dat), "00") & _
                      Format(DatePart("n", dat), "00") & _
                      Format(DatePart("s", dat), "00") & _
                      ".PDF"
         ' Here the customer folder has a dot between the IDs, e.g. 00000042.000007, while the
         ' file name is built from lngID4 and lngID5 rather than the folder IDs.
         Case "RECH"
            strDir = strDir & "\KUNDEN\" & Format(lngID2, StrDup(8, "0")) & "." & _
                     Format(lngID3, StrDup(6, "0")) & "\RECHNUNGEN"
            If Dir(strDir, vbDirectory) = "" Then
               Call System.IO.Directory.CreateDirectory(strDir)
            End If

            strFile = strTyp & Left(strID1, 2) & Format(lngID4, StrDup(8, "0")) & "." & _
                      Format(lngID5, StrDup(6, "0")) & "." & _
                      Format(DatePart("d", dat), "00") & _
                      Format(DatePart("m", dat), "00") & _
                      Format(DatePart("yyyy", dat), "0000") & "." & _
                      Format(DatePart("h", dat), "00") & _
                      Format(DatePart("n", dat), "00") & _
                      Format(DatePart("s", dat), "00") & _
                      ".PDF"
         ' Same layout as RECH, ending in the GUTSCHRIFTEN folder.
         Case "GUTS"
            strDir = strDir & "\KUNDEN\" & Format(lngID2, StrDup(8, "0")) & "." & _
                     Format(lngID3, StrDup(6, "0")) & "\GUTSCHRIFTEN"
            If Dir(strDir, vbDirectory) = "" Then
               Call System.IO.Directory.CreateDirectory(strDir)
            End If

            strFile = strTyp & Left(strID1, 2) & Format(lngID4, StrDup(8, "0")) & "." & _
                      Format(lngID5, StrDup(6, "0")) & "." & _
                      Format(DatePart("d", dat), "00") & _
                      Format(DatePart("m", dat), "00") & _
                      Format(DatePart("yyyy", dat), "0000") & "." & _
                      Format(DatePart("h", dat), "00") & _
                      Format(DatePart("n", dat), "00") & _
                      Format(DatePart("s", dat), "00") & _
                      ".PDF"
         ' The employee path puts the 6-digit lngID3 first and the 8-digit lngID2 below it, then a
         ' folder named after the type code; the file name leaves out strID1 and uses lngID4 and
         ' lngID5.
         Case "AÜV", "EAW"
            strDir = strDir & "\MITARBEITER\" & Format(lngID3, StrDup(6, "0")) & "\" & _
                     Format(lngID2, StrDup(8, "0")) & "\" & _
                     strTyp
            If Dir(strDir, vbDirectory) = "" Then
               Call System.IO.Directory.CreateDirectory(strDir)
            End If

            strFile = strTyp & _
                      Format(lngID4, StrDup(8, "0")) & "." & _
                      Format(lngID5, StrDup(6, "0")) & "." & _
                      Format(DatePart("d", dat), "00") & _
                      Format(DatePart("m", dat), "00") & _
                      Format(DatePart("yyyy", dat), "0000") & "." & _
                      Format(DatePart("h", dat), "00") & _
                      Format(DatePart("n", dat), "00") & _
                      Format(DatePart("s", dat), "00") & _
                      ".PDF"
         ' The folder is the same AÜV folder as above, but the file name starts with AÜV_M, so
         ' both kinds sit side by side yet stay distinguishable.
         Case "AÜV_M"
            strDir = strDir & "\MITARBEITER\" & Format(lngID3, StrDup(6, "0")) & "\" & _
                     Format(lngID2, StrDup(8, "0")) & "\" & _
                     "AÜV"
            If Dir(strDir, vbDirectory) = "" Then
               Call System.IO.Directory.CreateDirectory(strDir)
            End If

            strFile = strTyp & _
                      Format(lngID4, StrDup(8, "0")) & "." & _
                      Format(lngID5, StrDup(6, "0")) & "." & _
                      Format(DatePart("d", dat), "00") & _
                      Format(DatePart("m", dat), "00") & _
                      Format(DatePart("yyyy", dat), "0000") & "." & _
                      Format(DatePart("h", dat), "00") & _
                      Format(DatePart("n", dat), "00") & _
                      Format(DatePart("s", dat), "00") & _
                      ".PDF"
         ' The customer folder here formats lngID3 with 8 digits and lngID2 with 6, the reverse
         ' order of the RECH and GUTS cases, so callers must pass the IDs accordingly.
         Case "AÜV_K"
            strDir = strDir & "\KUNDEN\" & Format(lngID3, StrDup(8, "0")) & "." & _
                     Format(lngID2, StrDup(6, "0")) & "\" & _
                     "AÜV"
            If Dir(strDir, vbDirectory) = "" Then
               Call System.IO.Directory.CreateDirectory(strDir)
            End If

            strFile = strTyp & _
                      Format(lngID4, StrDup(8, "0")) & "." & _
                      Format(lngID5, StrDup(6, "0")) & "." & _
                      Format(DatePart("d", dat), "00") & _
                      Format(DatePart("m", dat), "00") & _
                      Format(DatePart("yyyy", dat), "0000") & "." & _
                      Format(DatePart("h", dat), "00") & _
                      Format(DatePart("n", dat), "00") & _
                      Format(DatePart("s", dat), "00") & _
                      ".PDF"
         ' AV and AVM share the ARBEITSVERTRÄGE folder; the type code at the start of the file
         ' name keeps them apart.
         Case "AV", "AVM"
            strDir = strDir & "\MITARBEITER\" & Format(lngID3, StrDup(6, "0")) & "\" & _
                     Format(lngID2, StrDup(8, "0")) & "\ARBEITSVERTRÄGE"
            If Dir(strDir, vbDirectory) = "" Then
               Call System.IO.Directory.CreateDirectory(strDir)
            End If

            strFile = strTyp & Left(strID1, 2) & Format(lngID2, StrDup(8, "0")) & "." & _
                      Format(lngID3, StrDup(6, "0")) & "." & _
                      Format(DatePart("d", dat), "00") & _
                      Format(DatePart("m", dat), "00") & _
                      Format(DatePart("yyyy", dat), "0000") & "." & _
                      Format(DatePart("h", dat), "00") & _
                      Format(DatePart("n", dat), "00") & _
                      Format(DatePart("s", dat), "00") & _
                      ".PDF"
         ' Same scheme under BEWERBER for applicants.
         Case "AVB"
            strDir = strDir & "\BEWERBER\" & Format(lngID3, StrDup(6, "0")) & "\" & _
                     Format(lngID2, StrDup(8, "0")) & "\ARBEITSVERTRÄGE"
            If Dir(strDir, vbDirectory) = "" Then
               Call System.IO.Directory.CreateDirectory(strDir)
            End If

            strFile = strTyp & Left(strID1, 2) & Format(lngID2, StrDup(8, "0")) & "." & _
                      Format(lngID3, StrDup(6, "0")) & "." & _
                      Format(DatePart("d", dat), "00") & _
                      Format(DatePart("m", dat), "00") & _
                      Format(DatePart("yyyy", dat), "0000") & "." & _
                      Format(DatePart("h", dat), "00") & _
                      Format(DatePart("n", dat), "00") & _
                      Format(DatePart("s", dat), "00") & _
                      ".PDF"
         ' Same scheme under KLIENTEN for clients.
         Case "AVK"
            strDir = strDir & "\KLIENTEN\" & Format(lngID3, StrDup(6, "0")) & "\" & _
                     Format(lngID2, StrDup(8, "0")) & "\ARBEITSVERTRÄGE"
            If Dir(strDir, vbDirectory) = "" Then
               Call System.IO.Directory.CreateDirectory(strDir)
            End If

            strFile = strTyp & Left(strID1, 2) & Format(lngID2, StrDup(8, "0")) & "." & _
                      Format(lngID3, StrDup(6, "0")) & "." & _
                      Format(DatePart("d", dat), "00") & _
                      Format(DatePart("m", dat), "00") & _
                      Format(DatePart("yyyy", dat), "0000") & "." & _
                      Format(DatePart("h", dat), "00") & _
                      Format(DatePart("n", dat), "00") & _
                      Format(DatePart("s", dat), "00") & _
                      ".PDF"
         ' Employee path ending in SVMELDUNGEN, file named from lngID2 and lngID3 like the AV
         ' case.
         Case "SVM"
            strDir = strDir & "\MITARBEITER\" & Format(lngID3, StrDup(6, "0")) & "\" & _
                     Format(lngID2, StrDup(8, "0")) & "\SVMELDUNGEN"
            If Dir(strDir, vbDirectory) = "" Then
               Call System.IO.Directory.CreateDirectory(strDir)
            End If

            strFile = strTyp & Left(strID1, 2) & Format(lngID2, StrDup(8, "0")) & "." & _
                      Format(lngID3, StrDup(6, "0")) & "." & _
                      Format(DatePart("d", dat), "00") & _
                      Format(DatePart("m", dat), "00") & _
                      Format(DatePart("yyyy", dat), "0000") & "." & _
                      Format(DatePart("h", dat), "00") & _
                      Format(DatePart("n", dat), "00") & _
                      Format(DatePart("s", dat), "00") & _
                      ".PDF"
         ' Employee path ending in ARBEITSBESCHEINIGUNGEN.
         Case "ABB"
            strDir = strDir & "\MITARBEITER\" & Format(lngID3, StrDup(6, "0")) & "\" & _
                     Format(lngID2, StrDup(8, "0")) & "\ARBEITSBESCHEINIGUNGEN"
            If Dir(strDir, vbDirectory) = "" Then
               Call System.IO.Directory.CreateDirectory(strDir)
            End If

            strFile = strTyp & Left(strID1, 2) & Format(lngID2, StrDup(8, "0")) & "." & _
                      Format(lngID3, StrDup(6, "0")) & "." & _
                      Format(DatePart("d", dat), "00") & _
                      Format(DatePart("m", dat), "00") & _
                      Format(DatePart("yyyy", dat), "0000") & "." & _
                      Format(DatePart("h", dat), "00") & _
                      Format(DatePart("n", dat), "00") & _
                      Format(DatePart("s", dat), "00") & _
                      ".PDF"
         ' Employee path ending in MITARBEITERAUSWEISE.
         Case "MAA"
            strDir = strDir & "\MITARBEITER\" & Format(lngID3, StrDup(6, "0")) & "\" & _
                     Format(lngID2, StrDup(8, "0")) & "\MITARBEITERAUSWEISE"
            If Dir(strDir, vbDirectory) = "" Then
               Call System.IO.Directory.CreateDirectory(strDir)
            End If

            strFile = strTyp & Left(strID1, 2) & Format(lngID2, StrDup(8, "0")) & "." & _
                      Format(lngID3, StrDup(6, "0")) & "." & _
                      Format(DatePart("d", dat), "00") & _
                      Format(DatePart("m", dat), "00") & _
                      Format(DatePart("yyyy", dat), "0000") & "." & _
                      Format(DatePart("h", dat), "00") & _
                      Format(DatePart("n", dat), "00") & _
                      Format(DatePart("s", dat), "00") & _
                      ".PDF"
         ' Every unlisted code, including an empty one, goes straight into SONSTIGES below the
         ' root with no ID subfolders.
         Case Else
            strDir = strDir & "\" & "SONSTIGES"
            If Dir(strDir, vbDirectory) = "" Then
               Call System.IO.Directory.CreateDirectory(strDir)
            End If

            strFile = strTyp & Left(strID1, 2) & Format(lngID2, StrDup(8, "0")) & "." & _
                      Format(lngID3, StrDup(6, "0")) & "." & _
                      Format(DatePart("d", dat), "00") & _
                      Format(DatePart("m", dat), "00") & _
                      Format(DatePart("yyyy", dat), "0000") & "." & _
                      Format(DatePart("h", dat), "00") & _
                      Format(DatePart("n", dat), "00") & _
                      Format(DatePart("s", dat), "00") & _
                      ".PDF"
      End Select

      If blnErr = True Then
         'Dateinamen generieren und übergeben
         fktAllGetFilename = strDir & "\" & strFile
      Else
         fktAllGetFilename = ""
      End If

      Exit Function

' Any runtime error in the function, such as an unreachable drive, shows a message and resets
' strDir to the default root; Resume Next then carries on after the failing statement, so a later
' case-specific subfolder is no longer part of the returned path.
Err_Handler:
      objErr = MsgBox("Das Verzeichnis " & strDir & " ist nicht verfügbar." & vbCr & _
                      "Das Dokument wird im Standard-Verzeichnis C:\PM\DOKUMENTE abgelegt.", vbExclamation, conPMVer)
      strDir = "C:\PM\DOKUMENTE"
      Resume Next

   End Function
   '-----------------------------------------------------------------------------------------------
   'FUNKTION    : fktAllAddImages
   'DATUM       : 30.08.2012
   'RÜCKGABE    : Überlagerungsbild der aktuellen Seite
   'PARAMETER   :
   'AUFGABE     : Einfügen von Überlagerungsbildern auf der aktuellen Seite
   '-----------------------------------------------------------------------------------------------
   Public Function fktAllAddImages(iTreader As iTextSharp.text.pdf.PdfReader, _
                                   iTstamper As iTextSharp.text.pdf.PdfStamper, _
                                   strImage As String) As String
      ' Stamps one image onto every form field named Bild1, Bild2 and so on, stretching it to each
      ' field's rectangle, then closes both the stamper and the reader it was given.
      Dim img As iTextSharp.text.Image = Nothing
      Dim over As iTextSharp.text.pdf.PdfContentByte = Nothing
      Dim objErr As Object
      Dim lngZeile As Integer
      Dim afields As iTextSharp.text.pdf.AcroFields = Nothing
      Dim fieldpos() As Single, h As Single, w As Single, x As Single, y As Single
      Dim strField As String
      Dim niFields As Integer
      Dim niIndex As Integer
      Dim strMsg As String

      On Error GoTo Err_Handler

      ''''''''''''''''''''''''''''''''''''''''''''''
      ' Variablen setzen
      ''''''''''''''''''''''''''''''''''''''''''''''
      h = 0
      w = 0
      niFields = 1
      strField = ""
      niIndex = 0
      strMsg = ""

      ' lngZeile marks progress with 22800 to 22811 so the error message can say which step
      ' failed.
      lngZeile = 22800

      ''''''''''''''''''''''''''''''''''''''''''''''
      ' Einfügen der Bilder
      ''''''''''''''''''''''''''''''''''''''''''''''
      lngZeile = 22801
      ' When the image file is missing nothing is stamped and neither reader nor stamper is
      ' closed, so the caller still owns them; fktAllGetImages deletes its target before writing,
      ' so an image absent from the database lands here.
      If IO.File.Exists(strImage) = True Then
         lngZeile = 22802
         ' One Image instance serves all fields; it is rescaled and repositioned inside the loop
         ' before each AddImage.
         img = iTextSharp.text.Image.GetInstance(strImage)

         lngZeile = 22803
         afields = iTreader.AcroFields

         ' Numbering starts at 1 and stops at the first missing name, so with Bild1 and Bild3 but
         ' no Bild2 only Bild1 is stamped.
         While True
            lngZeile = 22804
            strField = "Bild" & niFields.ToString
            If afields.GetFieldItem(strField) Is Nothing Then Exit While

            lngZeile = 22805
            ' GetFieldPositions yields page, left, bottom, right, top for each widget, and only
            ' the first five entries, the first widget, are used here.
            fieldpos = afields.GetFieldPositions(strField)
            ' Example: a field on page 2 from (100, 500) to (250, 560) gives w = 150 and h = 60,
            ' and the image is placed at (100, 500).
            w = fieldpos(3) - fieldpos(1)
            h = fieldpos(4) - fieldpos(2)
            lngZeile = 22806
            ' ScaleAbsolute stretches the image to exactly the field box, so a differing aspect
            ' ratio distorts it.
            img.ScaleAbsolute(w, h)
            lngZeile = 22807
            x = fieldpos(1)
            y = fieldpos(2)
            img.SetAbsolutePosition(x, y)
            img.Alignment = iTextSharp.text.Image.ALIGN_RIGHT

            lngZeile = 22808
            ' The page number arrives as Single and is converted; the over content layer draws
            ' above the existing page, so the image covers the field's appearance.
            over = iTstamper.GetOverContent(CInt(fieldpos(0)))
            lngZeile = 22809
            over.AddImage(img)

            niFields = niFields + 1
         End While

         lngZeile = 22810
         ' Closing the stamper writes the result; it comes before closing the reader the stamper
         ' draws from, and after this call neither object can be used by the caller.
         iTstamper.Close()
         iTreader.Close()
      End If

      lngZeile = 22811
      ' "" is returned both after stamping and when the image file does not exist; the error path
      ' exits without setting a value, so the caller gets Nothing instead.
      fktAllAddImages = ""

      Exit Function

' On error the reader and stamper stay open and the message shows the last lngZeile marker
' reached.
Err_Handler:
      strMsg = "Ein Bild konnte nicht eingefügt werden." & vbCr & _
               "Fehler in Zeile " & CStr(lngZeile) & ": " & Err.Description
      objErr = MsgBox(strMsg, vbExclamation, conPMVer)
      Exit Function

   End Function
   '-----------------------------------------------------------------------------------------------
   'FUNKTION    : fktAllGetImages
   'DATUM       : 01.02.1993
   'RÜCKGABE    : Bild aus der Datenbank in eine Datei schreiben
   'PARAMETER   :
   'AUFGABE     : Auslesen von Überlagerungsbildern in eine Datei
   '-----------------------------------------------------------------------------------------------
   Public Function fktAllGetImages(strAbfragestring As String, _
                                   conADOPM As ADODB.Connection, _
                                   strFile As String) As String
      ' Runs the given query, writes the binary content of the first field in the first row to
      ' strFile, and returns "" on success or a non-empty text on failure.
      Dim objMisc As PMBAS3.Misc
      Dim rstADO As ADODB.Recordset
      Dim strMsg As String, lngZeile As Integer

      On Error GoTo Err_Handler

      strMsg = ""
      rstADO = New ADODB.Recordset
      ' Misc comes from PMBAS3; fktMsg is called with a text before the write and with "" after
      ' it.
      objMisc = New PMBAS3.Misc
      lngZeile = 0

      'Datei löschen, falls vorhanden
      lngZeile = 22900
      ' Deleting first means an empty field leaves no file at all rather than an old image, which
      ' is what lets fktAllAddImages skip stamping via its File.Exists test.
      If IO.File.Exists(strFile) = True Then Call IO.File.Delete(strFile)

      'Datenquelle öffnen
      lngZeile = 22901
      ' In ADO, 2 is adOpenDynamic and 3 is adLockOptimistic.
      ' The query text is run as given; it must select the image column first, because only
      ' Fields(0) is read.
      rstADO.Open(strAbfragestring, conADOPM, 2, 3)

      'Datei bei Binärdaten ausgeben
      If Not rstADO.EOF AndAlso rstADO.Fields(0).ActualSize > 0 Then
         ' Jetzt wird das Bild ohne Aufwand auf die Festplatte gespeichert
         objMisc.fktMsg("Bild wird ausgelesen...")

         lngZeile = 22902
         Dim stream As New ADODB.Stream
         lngZeile = 22903
         ' Type 1 is adTypeBinary, so the field's bytes are written unchanged instead of as text.
         stream.Type = 1
         lngZeile = 22904
         stream.Open()
         lngZeile = 22905
         stream.Write(rstADO.Fields(0).Value)
         lngZeile = 22906
         ' adSaveCreateOverWrite replaces any file that appeared after the delete above.
         stream.SaveToFile(strFile, ADODB.SaveOptionsEnum.adSaveCreateOverWrite)
         stream.Close()

         objMisc.fktMsg("")
      End If

      'Schließen des Recordsets
      lngZeile = 22907
      ' The error path below closes it as well when it is still open.
      rstADO.Close()

      'Datei pb als gefüllt zurückgeben
      lngZeile = 22908
      objMisc = Nothing

      fktAllGetImages = ""

      Exit Function

Err_Handler:
      strMsg = "Ein Bild konnte nicht ausgelesen werden." & vbCr & _
               "Fehler in Zeile " & CStr(lngZeile) & ": " & Err.Description
      If rstADO.State = ADODB.ObjectStateEnum.adStateOpen Then rstADO.Close()
      ' The MsgBox result is returned as a String, e.g. "1" for OK, so callers can tell failure
      ' from the "" of success.
      fktAllGetImages = MsgBox(strMsg, vbExclamation, conPMVer)
      Exit Function

   End Function

End Module
