' Fills PDF form templates with values from an ADODB database and from caller-supplied pairs,
' using iTextSharp, for COM clients. fktPMFormsFillForm picks a per-record template or a standard
' one from PM.tblPDFRepFields and writes a new PDF to the path from fktAllGetFilename. It then
' sets mapped database fields, fixed values and refRepParams pairs in that order, can flatten the
' form, and can open the result in a viewer process. fktPMFormsSetField changes one field of an
' existing PDF in place by stamping into a temporary file and swapping it in. fktPMFormsGetImage
' hands the fixed path C:\PM\FORMULARE\TEMP.JPG to fktAllGetImages, and fktPMFormsFillForm hands
' the same path to fktAllAddImages, so the image call has to come first for the two to meet.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports RegExp
Imports iTextSharp
Imports PMBAS3

''' <summary>
''' ComClass builds the COM class, interface and event interface from the three GUID constants
''' below, so COM clients can create and call this type.
''' </summary>
<ComClass(clsPMForms.ClassId, clsPMForms.InterfaceId, clsPMForms.EventsId)> _
Public Class clsPMForms
#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class
    ' and its COM interfaces. If you change them, existing
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "963577A2-E44F-45c2-B08F-D11E9D4B1E4F"
    Public Const InterfaceId As String = "16DD6790-1FEE-4c0d-A757-A296639BFA10"
    Public Const EventsId As String = "fbb94929-1dda-494d-b5d3-de6da03e377b"
#End Region

    ''' <summary>
    ''' COM creation needs a public constructor without parameters; the class keeps no instance
    ''' state, so nothing else is set up here.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Returns the Psy cell at row intI, column intJ as Object, so COM callers get whatever type
    ''' the cell holds.
    ''' </summary>
    Public Function fktPsyGet(ByVal intI As Integer, ByVal intJ As Integer) As Object
        fktPsyGet = Psy(intI, intJ)
    End Function

    ''' <summary>
    ''' Writes strWert into the Psy cell at intI, intJ; the Integer result is never assigned and so
    ''' is always 0.
    ''' </summary>
    Public Function fktPsySet(ByVal intI As Integer, ByVal intJ As Integer, ByVal strWert As String) As Integer
        Psy(intI, intJ) = strWert
    End Function

    ''' <summary>
    ''' Replaces one field of an existing PDF in place and returns 0 on success, or -1 when
    ''' strFormIn does not exist or any step raises an error. When bolReadOnly is True the whole
    ''' form is flattened, so every field, not just strFeld, becomes fixed page content.
    ''' </summary>
    Public Function fktPMFormsSetField(ByVal strFormIn As String, ByVal strFeld As String, ByVal strValue As String, ByVal bolReadOnly As Boolean) As Integer
        'Set Field in Document
        Dim objrandom As Random

        Dim strFormOut As String

        Dim pdfAcroFields As iTextSharp.text.pdf.AcroFields
        Dim pdfReader As iTextSharp.text.pdf.PdfReader
        Dim pdfStamper As iTextSharp.text.pdf.PdfStamper
        Dim pdfStream As System.IO.FileStream

        ' Seeding with the current millisecond gives one of 1000 seeds, and Next(100, 999) yields
        ' 100 to 998, so the temporary name is a three-digit file in C:\PM\FORMULARE such as
        ' 457.PDF.
        objrandom = New Random(Date.Now.Millisecond)
        strFormOut = System.IO.Path.GetFullPath("C:\PM\FORMULARE\" & objrandom.Next(100, 999) & ".PDF")

        Dim strERROR As String
        strERROR = ""

        ' From here any run-time error jumps to PMFormsSetFieldError, which shows the message and
        ' returns -1.
        On Error GoTo PMFormsSetFieldError

        ' Sourcefile gibt es!
        If System.IO.File.Exists(strFormIn) Then
            ' Objekte erzeugen 
            ' Daten aus Vorlage lesen
            pdfReader = New iTextSharp.text.pdf.PdfReader(strFormIn)
            ' The stamper writes into this separate file while the reader is still open on the
            ' original, which is why the result is not written to strFormIn directly.
            pdfStream = New System.IO.FileStream(strFormOut, System.IO.FileMode.Create)
            pdfStamper = New iTextSharp.text.pdf.PdfStamper(pdfReader, pdfStream)

            ' Bearbeitungsdatei
            pdfAcroFields = pdfStamper.AcroFields

            pdfAcroFields.SetField(strFeld, strValue)

            ' Flattening has to be chosen before Close, because the stamper applies it while
            ' writing the output.
            pdfStamper.FormFlattening = bolReadOnly

            ' Closing the stamper first finishes writing the PDF into pdfStream; only then is the
            ' stream closed and the file complete.
            pdfStamper.Close()
            pdfStream.Close()

            ' Delete then Move puts the stamped copy under the original name, so callers keep
            ' using strFormIn.
            System.IO.File.Delete(strFormIn)
            System.IO.File.Move(strFormOut, strFormIn)

            Return 0

        Else
            Return -1
        End If

PMFormsSetFieldError:
        ' MsgBox returns a MsgBoxResult that is stored into the string strERROR; the value is not
        ' used afterwards.
        strERROR = MsgBox("Feld " & strFeld & " konnte nicht gesetzt werden." & vbCr & "Fehler: " & Err.Description, MsgBoxStyle.Exclamation, conPMVer)
        fktPMFormsSetField = -1
        Exit Function

    End Function

    ''' <summary>
    ''' Builds a filled copy of a form and returns its path, or an empty string when no template is
    ''' defined or the chosen template file is missing. The first three characters of strRepID
    ''' select both the per-record template query and the RepID rows of PM.tblPDFRepFields that
    ''' drive the filling. lngIDVorgang1 and lngIDVorgang2 are the record keys used in every query.
    ''' </summary>
    Public Function fktPMFormsFillForm(ByVal strRepID As String, ByVal strID1 As String, ByVal lngIDVorgang1 As Integer, ByVal lngIDVorgang2 As Integer, ByVal lngIDDatei1 As Integer, ByVal lngIDDatei2 As Integer, ByVal strFilter As String, ByVal bolOpen As Boolean, ByVal bolReadOnly As Boolean, ByRef refRepParams As String(,), ByVal strADOConnect As String) As String
        ' Legt eine neue Datei an und füllt alle Felder aus
        ' Liefert den Resultpath zurück

        Dim strERROR As String
        Dim strResultPathName As String
        Dim strMyTblName As String
        Dim strMySQL As String
        Dim cnn As ADODB.Connection

        Dim lngZeile As Integer
        Dim lngJ As Long

        Dim pdfAcroFields As iTextSharp.text.pdf.AcroFields
        Dim pdfReader As iTextSharp.text.pdf.PdfReader
        Dim pdfStamper As iTextSharp.text.pdf.PdfStamper
        Dim pdfStream As System.IO.FileStream

        Dim misc As PMBAS3.Misc
        Dim prozess As System.Diagnostics.Process

        Dim objRegExEngine As RegExp.Engine

        Dim objRsOhr As ADODB.Recordset
        Dim objRsListe As ADODB.Recordset
        Dim objRs As ADODB.Recordset

        Dim strMyTable As String
        Dim strMyField As String
        Dim strMyTyp As String
        Dim strRepField As String
        Dim strMyValue As String

        ' Path of the output PDF; it is what the function returns and what the viewer opens.
        Dim strOhrResultPathName As String

        strMySQL = ""

        objRs = New ADODB.Recordset
        strResultPathName = ""

        objRsOhr = New ADODB.Recordset
        objRsListe = New ADODB.Recordset

        misc = New PMBAS3.Misc

        objRegExEngine = New RegExp.Engine()

        pdfReader = Nothing
        pdfStamper = Nothing
        pdfAcroFields = Nothing

        ' Created up front but only started when bolOpen is True.
        prozess = New System.Diagnostics.Process()

        On Error GoTo PMFormsFillFormError

        ' lngZeile records how far the method got; the error handler prints it and uses it to
        ' decide whether the stamper and stream need closing.
        lngZeile = 22650

        ' Datenbankverbindung
        cnn = New ADODB.Connection
        cnn.ConnectionString = strADOConnect
        cnn.Open()

        ' Begin Read TemplateFile from DB

        lngZeile = 22651

        ' DBTable ermitteln
        ' Zuerst alles auf Vorgang 1
        strMyTblName = Left(strRepID, 3)

        ' Individuelle Einschränkung für strResutlPathName
        lngZeile = 22652
        ' Only these four prefixes have a per-record template column. With strRepID "AVK..." and
        ' keys 12 and 3, Dokument4 is read from PM.tblKlienten where persnr=12 and Fil=3; any
        ' other prefix leaves strMyTable empty and goes straight to the standard template.
        Select Case strMyTblName
            Case "AVM"
                strMyTable = "tblPers"
                strMySQL = "SELECT Dokument4 FROM PM." & strMyTable & " WHERE (persnr=" & lngIDVorgang1 & ") AND (Fil=" & lngIDVorgang2 & ");"
            Case "AVB"
                strMyTable = "tblBew"
                strMySQL = "SELECT Dokument4 FROM PM." & strMyTable & " WHERE (persnr=" & lngIDVorgang1 & ") AND (Fil=" & lngIDVorgang2 & ");"
            Case "AVK"
                strMyTable = "tblKlienten"
                strMySQL = "SELECT Dokument4 FROM PM." & strMyTable & " WHERE (persnr=" & lngIDVorgang1 & ") AND (Fil=" & lngIDVorgang2 & ");"
            Case "AÜV"
                strMyTable = "tblDebit"
                ' For AÜV the template path comes from av_auev of the debtor row joined to the
                ' order whose ID and FilA match the two keys.
                strMySQL = "SELECT av_auev FROM PM." & strMyTable & " KEY JOIN PM.Auftrage WHERE (Auftrage.ID=" & lngIDVorgang1 & ") AND (Auftrage.FilA=" & lngIDVorgang2 & ");"
            Case Else
                ' Leeren strMyTable festlegen -> nächste If pruefung entscheidet
                strMyTable = ""
        End Select

        If strMyTable <> "" Then
            lngZeile = 22653
            objRs.Open(strMySQL, cnn, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockReadOnly)

            lngZeile = 22654
            ' Only the first row is read; no row leaves strResultPathName empty, which selects the
            ' standard template below.
            If Not objRs.EOF Then strResultPathName = objRs.Fields(0).Value.ToString()

            lngZeile = 22655
            objRs.Close()

            lngZeile = 22656
            ' Only the last three characters of the trimmed path are compared, case-insensitively,
            ' so "x.pdf " passes. A failing check or a missing file warns the user and falls back
            ' to the standard template rather than aborting.
            If strResultPathName <> "" Then
                ' Prüfen ob es eine Dateilink auf eine PDF-Datei ist.
                If UCase(Right(Trim(strResultPathName), 3)) = "PDF" Then
                    If System.IO.File.Exists(strResultPathName) Then
                        ' Falls ja = Ergebnisdatei existent?
                    Else
                        strERROR = MsgBox("Die Datei " & strResultPathName & " existiert nicht." & vbCr & "Es wird das Standard-Formular benutzt.", MsgBoxStyle.Exclamation, conPMVer)
                        strResultPathName = ""
                    End If
                Else
                    strERROR = MsgBox("Die Datei " & strResultPathName & " ist keine PDF-Datei." & vbCr & "Es wird das Standard-Formular benutzt.", MsgBoxStyle.Exclamation, conPMVer)
                    strResultPathName = ""
                End If
            End If
        End If

        If strResultPathName = "" Then
            ' Falls nein das RepFilename = Standardfile benutzen
            lngZeile = 22657

            ' Standard template: the first non-null RepFilename for this prefix, placed under the
            ' folder in Psy(conPsy.conPMPath, 1) plus \Formulare\. Quotes in the prefix are
            ' doubled so it stays inside the SQL string literal.
            strMySQL = "SELECT TOP 1 RepFilename FROM PM.tblPDFRepFields WHERE (RepFilename IS NOT NULL) AND (RepID='" & Replace(strMyTblName, "'", "''") & "');"
            lngZeile = 22658
            objRs.Open(strMySQL, cnn, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockReadOnly)
            lngZeile = 22659
            ' With no template defined the method says so, closes the connection and returns an
            ' empty string before any output file is created.
            If objRs.EOF Then
                lngZeile = 22660
                objRs.Close()
                misc.fktMsg("Für den Vorgang " & strMyTblName & " ist kein Formular definiert.")
                cnn.Close()
                fktPMFormsFillForm = ""
                Exit Function
            Else
                strResultPathName = Psy(conPsy.conPMPath, 1).ToString & "\Formulare\" & objRs.Fields(0).Value
            End If
            objRs.Close()
        End If

        lngZeile = 22661
        ' Output path from the report id and the record and file identifiers; this file, not the
        ' template, is what gets written and returned.
        strOhrResultPathName = fktAllGetFilename(strRepID, strID1, lngIDDatei1, lngIDDatei2, lngIDVorgang1, lngIDVorgang2)

        lngZeile = 22662
        If System.IO.File.Exists(strResultPathName) Then

            ' Objekte erzeugen 
            ' Daten aus Vorlage lesen
            lngZeile = 22663
            pdfReader = New iTextSharp.text.pdf.PdfReader(strResultPathName)
            ' FileMode.Create overwrites an existing output file of the same name.
            pdfStream = New System.IO.FileStream(strOhrResultPathName, System.IO.FileMode.Create)
            pdfStamper = New iTextSharp.text.pdf.PdfStamper(pdfReader, pdfStream)

            ' Bearbeitungsdatei
            pdfAcroFields = pdfStamper.AcroFields

            ' Füllen
            ' RepFields in die Datei
            strMySQL = "SELECT DBTable FROM PM.tblPDFRepFields WHERE (DBTable IS NOT NULL) AND (RepID='" & Replace(strMyTblName, "'", "''") & "') GROUP BY DBTable;"
            lngZeile = 22664
            ' Each distinct non-null DBTable value for this prefix is itself the text of an SQL
            ' query, and its mapping rows are applied to the first row that query returns.
            objRs.Open(strMySQL, cnn, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockReadOnly)

            lngZeile = 22665
            If Not objRs.EOF Then

                Do
                    lngZeile = 22666
                    strMyTable = objRs.Fields(0).Value.ToString()
                    strMySQL = strMyTable
                    ' The placeholders %lngID2% and %lngID3% go to the engine's Replace with the
                    ' two record keys, and %strFilter% only when a filter is given, so with an
                    ' empty filter that placeholder text stays in the query.
                    strMySQL = objRegExEngine.Replace(strMySQL, "%lngID2%", lngIDVorgang1)
                    strMySQL = objRegExEngine.Replace(strMySQL, "%lngID3%", lngIDVorgang2)

                    If Not (strFilter = "") Then
                        strMySQL = objRegExEngine.Replace(strMySQL, "%strFilter%", strFilter)
                    End If

                    lngZeile = 22667
                    objRsListe.Open(strMySQL, cnn, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockReadOnly)
                    lngZeile = 22668
                    ' Only the current, first row of objRsListe is read; a query returning no rows
                    ' leaves every field of that table untouched.
                    If Not objRsListe.EOF Then
                        ' The count is taken first so the progress call can receive the total,
                        ' passed negated, before the running index is reported row by row.
                        strMySQL = "SELECT COUNT(*) FROM PM.tblPDFRepFields WHERE (DBTable='" & Replace(strMyTable, "'", "''") & "') AND (RepID='" & Replace(strMyTblName, "'", "''") & "');"
                        lngZeile = 22669
                        objRsOhr.Open(strMySQL, cnn, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockReadOnly)
                        lngZeile = 22670
                        lngJ = CheckDBNull(objRsOhr.Fields(0).Value, enumObjectType.IntType)
                        objRsOhr.Close()
                        If lngJ > 0 Then
                            lngZeile = 22671
                            misc.fktMsg("Datenbankfelder ausfüllen...", -lngJ)

                            lngJ = 0

                            strMySQL = "SELECT * FROM PM.tblPDFRepFields WHERE (DBTable='" & Replace(strMyTable, "'", "''") & "') AND (RepID='" & Replace(strMyTblName, "'", "''") & "');"
                            lngZeile = 22672
                            objRsOhr.Open(strMySQL, cnn, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockReadOnly)

                            lngZeile = 22673
                            Do
                                ' Rows with no DBField or no RepField are skipped but still
                                ' counted for progress.
                                If (objRsOhr.Fields("DBField").Value.ToString() & "") <> "" Then
                                    lngZeile = 22674
                                    strMyField = objRsOhr.Fields("DBField").Value.ToString() & ""
                                    lngZeile = 22675
                                    strMyTyp = objRsOhr.Fields("DBTyp").Value.ToString() & ""
                                    lngZeile = 22676
                                    strRepField = objRsOhr.Fields("RepField").Value.ToString() & ""

                                    If strRepField <> "" Then
                                        ' DBTyp selects how the database value becomes field text;
                                        ' in the flag types a value that concatenates to an empty
                                        ' string is skipped, so the template's default stays.
                                        Select Case strMyTyp
                                            ' JN maps 0 to "Ja-2" and any non-zero value to
                                            ' "Ja-1".
                                            Case "JN"
                                                lngZeile = 22677
                                                If ((objRsListe.Fields(strMyField).Value & "") <> "") Then
                                                    If (objRsListe.Fields(strMyField).Value = 0) Then
                                                        strMyValue = "Ja-2"
                                                    Else
                                                        strMyValue = "Ja-1"
                                                    End If
                                                    pdfAcroFields.SetField(strRepField, strMyValue)
                                                End If
                                            ' YN and Y behave alike, 0 giving "No" and anything
                                            ' else "Yes"; J gives "Nein" or "Ja" the same way.
                                            Case "YN"
                                                lngZeile = 22678
                                                If ((objRsListe.Fields(strMyField).Value & "") <> "") Then
                                                    If (objRsListe.Fields(strMyField).Value = 0) Then
                                                        strMyValue = "No"
                                                    Else
                                                        strMyValue = "Yes"
                                                    End If
                                                    pdfAcroFields.SetField(strRepField, strMyValue)
                                                End If
                                            Case "J"
                                                lngZeile = 22679
                                                If ((objRsListe.Fields(strMyField).Value & "") <> "") Then
                                                    If (objRsListe.Fields(strMyField).Value = 0) Then
                                                        strMyValue = "Nein"
                                                    Else
                                                        strMyValue = "Ja"
                                                    End If
                                                    pdfAcroFields.SetField(strRepField, strMyValue)
                                                End If
                                            Case "Y"
                                                lngZeile = 22680
                                                If ((objRsListe.Fields(strMyField).Value & "") <> "") Then
                                                    If (objRsListe.Fields(strMyField).Value = 0) Then
                                                        strMyValue = "No"
                                                    Else
                                                        strMyValue = "Yes"
                                                    End If
                                                    pdfAcroFields.SetField(strRepField, strMyValue)
                                                End If
                                            ' Ja-1 to Ja-5 write the type name itself, and only
                                            ' for non-zero values; DBTyp "Ja-3" with value 1 sets
                                            ' the field to "Ja-3", while 0 leaves it as in the
                                            ' template.
                                            Case "Ja-1", "Ja-2", "Ja-3", "Ja-4", "Ja-5"
                                                lngZeile = 22681
                                                If ((objRsListe.Fields(strMyField).Value & "") <> "") Then
                                                    If (objRsListe.Fields(strMyField).Value <> 0) Then
                                                        strMyValue = strMyTyp
                                                        pdfAcroFields.SetField(strRepField, strMyValue)
                                                    End If
                                                End If
                                            ' F1, F2 and P run only for numeric values; a zero
                                            ' writes a fixed literal with a comma, while other
                                            ' values go through Format, whose decimal separator
                                            ' follows the current culture.
                                            Case "F1"
                                                lngZeile = 22682
                                                If IsNumeric(objRsListe.Fields(strMyField).Value) Then
                                                    If CheckDBNull(objRsListe.Fields(strMyField).Value, enumObjectType.StrType) = 0 Then
                                                        strMyValue = "0,0"
                                                    Else
                                                        ' For example 2.46 is written as 2.5, with the
                                                        ' current culture's separator.
                                                        strMyValue = Format(objRsListe.Fields(strMyField).Value, "0.0")
                                                    End If
                                                    pdfAcroFields.SetField(strRepField, strMyValue)
                                                End If
                                            Case "F2"
                                                lngZeile = 22683
                                                If IsNumeric(objRsListe.Fields(strMyField).Value) Then
                                                    If CheckDBNull(objRsListe.Fields(strMyField).Value, enumObjectType.StrType) = 0 Then
                                                        strMyValue = "0,00"
                                                    Else
                                                        ' For example 3.14159 becomes 3.14, or 3,14 under a
                                                        ' culture with a decimal comma.
                                                        strMyValue = Format(objRsListe.Fields(strMyField).Value, "0.00")
                                                    End If
                                                    pdfAcroFields.SetField(strRepField, strMyValue)
                                                End If
                                            Case "P"
                                                lngZeile = 22684
                                                If IsNumeric(objRsListe.Fields(strMyField).Value) Then
                                                    If CheckDBNull(objRsListe.Fields(strMyField).Value, enumObjectType.StrType) = 0 Then
                                                        strMyValue = "0 %"
                                                    Else
                                                        ' The % in the format multiplies by 100, so a stored
                                                        ' 0.125 is written as 12.5 %.
                                                        strMyValue = Format(objRsListe.Fields(strMyField).Value, "0.0 %")
                                                    End If
                                                    pdfAcroFields.SetField(strRepField, strMyValue)
                                                End If
                                            ' Any other DBTyp writes the trimmed text; blanks are
                                            ' skipped so empty database values do not clear
                                            ' template text.
                                            Case Else
                                                lngZeile = 22685
                                                strMyValue = objRsListe.Fields(strMyField).Value & ""

                                                strMyValue = Trim(strMyValue)
                                                lngZeile = 22686
                                                If strMyValue <> "" Then
                                                    lngZeile = 22687
                                                    pdfAcroFields.SetField(strRepField, strMyValue)
                                                End If
                                        End Select
                                    End If
                                End If

                                lngZeile = 22688
                                ' MoveNext comes before the loop test, so the body runs at least
                                ' once; the count check above ensures there is a row to read.
                                objRsOhr.MoveNext()

                                lngJ = lngJ + 1
                                misc.fktMsg("Datenbankfelder ausfüllen...", lngJ)

                            Loop While Not objRsOhr.EOF
                        End If
                        objRsOhr.Close()
                        misc.fktMsg("", 0)
                    End If

                    lngZeile = 22689
                    ' Each DBTable query is opened and closed within one pass, so objRsListe can
                    ' be reused for the next query.
                    objRsListe.Close()

                    lngZeile = 22690
                    objRs.MoveNext()
                Loop While Not objRs.EOF
            End If

            lngZeile = 22691
            objRs.Close()

            ' Fixe Felder eintragen:
            strMySQL = "SELECT COUNT(*) FROM PM.tblPDFRepFields WHERE (DBTable IS NULL) AND (DBField IS NULL) AND (RepID='" & Replace(strMyTblName, "'", "''") & "');"
            lngZeile = 22692
            ' Fixed fields are rows with neither DBTable nor DBField, and their DBTyp column
            ' carries the literal text to write. They are set after the database values, so on a
            ' shared field name they win.
            objRsOhr.Open(strMySQL, cnn, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockReadOnly)
            lngZeile = 22693
            lngJ = CheckDBNull(objRsOhr.Fields(0).Value, enumObjectType.IntType)
            objRsOhr.Close()
            If lngJ > 0 Then
                lngZeile = 22694
                misc.fktMsg("Fixe Felder ausfüllen...", -lngJ)

                lngJ = 0
                strMySQL = "SELECT RepField, DBTyp FROM PM.tblPDFRepFields WHERE (DBTable IS NULL) AND (DBField IS NULL) AND (RepID='" & Replace(strMyTblName, "'", "''") & "');"
                lngZeile = 22695
                objRsOhr.Open(strMySQL, cnn, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockReadOnly)
                lngZeile = 22696
                Do
                    lngZeile = 22697
                    strRepField = objRsOhr.Fields("RepField").Value.ToString() & ""
                    strMyValue = objRsOhr.Fields("DBTyp").Value.ToString() & ""
                    If strMyValue <> "" Then
                        lngZeile = 22698
                        pdfAcroFields.SetField(strRepField, strMyValue)
                    End If
                    lngZeile = 22699
                    objRsOhr.MoveNext()

                    lngJ = lngJ + 1
                    misc.fktMsg("Fixe Felder ausfüllen...", lngJ)

                Loop While Not objRsOhr.EOF
                lngZeile = 22700
                objRsOhr.Close()
                misc.fktMsg("", 0)
            End If

            ' Variable Felder eintragen:
            lngZeile = 22701
            ' Caller pairs come last and can override both earlier passes: column 0 is the field
            ' name, column 1 the value, and empty values are skipped. GetUpperBound(0) >= 0 means
            ' the array has at least one row.
            If Not IsNothing(refRepParams) Then
                lngJ = refRepParams.GetUpperBound(0)

                If lngJ >= 0 Then
                    misc.fktMsg("Variable Felder ausfüllen...", -lngJ)

                    lngZeile = 22702
                    For lngJ = refRepParams.GetLowerBound(0) To refRepParams.GetUpperBound(0)
                        lngZeile = 22703
                        strRepField = refRepParams(lngJ, 0)
                        strMyValue = refRepParams(lngJ, 1)

                        If strMyValue <> "" Then
                            lngZeile = 22704
                            pdfAcroFields.SetField(strRepField, strMyValue)

                            misc.fktMsg("Variable Felder ausfüllen...", lngJ)
                        End If
                    Next
                    misc.fktMsg("", 0)
                End If
            End If

            lngZeile = 22706
            ' Flattening turns all fields into page content when bolReadOnly is True and has to be
            ' set before the stamper closes.
            pdfStamper.FormFlattening = bolReadOnly

            lngZeile = 22705
            ' Images are taken from TEMP.JPG, the same path fktPMFormsGetImage passes to
            ' fktAllGetImages.
            fktAllAddImages(pdfReader, pdfStamper, System.IO.Path.GetFullPath("C:\PM\FORMULARE\TEMP.JPG"))

            lngZeile = 22707
            ' The stamper is closed before its stream so the PDF is fully written, and the reader
            ' only after that.
            pdfStamper.Close()
            pdfStream.Close()

            lngZeile = 22708
            pdfReader.Close()

            lngZeile = 22709
            pdfStamper = Nothing

            lngZeile = 22710
            pdfReader = Nothing

            ' Ende füllen
        Else
            ' A missing template file ends the call with an empty result; the output stream was
            ' never opened.
            misc.fktMsg("Das Basisformular " & strResultPathName & " existiert nicht.")
            cnn.Close()
            fktPMFormsFillForm = ""
            Exit Function
        End If

        lngZeile = 22711
        cnn.Close()

        lngZeile = 22712
        misc = Nothing

        If bolOpen Then
            lngZeile = 22713

            With prozess.StartInfo
                ' The path is quoted so spaces do not split it into several arguments.
                .Arguments = """" & strOhrResultPathName & """"
                .UseShellExecute = True
                .WindowStyle = ProcessWindowStyle.Maximized

                .FileName = "AcroRd32.exe"
            End With
            ' Close and Dispose only release this Process object; the viewer keeps running and the
            ' method does not wait for it.
            prozess.Start()
            prozess.Close()
            prozess.Dispose()
        End If
        ' Set only on success; error exits leave the String result at Nothing.
        fktPMFormsFillForm = strOhrResultPathName
        lngZeile = 22714

        Exit Function
PMFormsFillFormError:
        ' A non-empty strMyField means the field mapping was reached, so the message names the
        ' field and, while the listing is open, its value from fktFeldWert; otherwise it shows the
        ' marker and the last SQL text.
        If strMyField <> "" Then
            strERROR = "Feld " & strMyField
            If objRsListe.State = ADODB.ObjectStateEnum.adStateOpen Then
                strERROR = strERROR & "(Wert: " & fktFeldWert(objRsListe, strMyField) & ") "
            End If
            strERROR = strERROR & "konnte nicht gesetzt werden." & vbCr & "Zeile: " & lngZeile & vbCr & "Fehler: " & Err.Description
        Else
            strERROR = "Zeile: " & lngZeile & vbCr & "SQL: " & strMySQL & vbCr & "Fehler: " & Err.Description
        End If
        strERROR = MsgBox(strERROR, MsgBoxStyle.Exclamation, conPMVer)

        ' Markers above 22663 are set only once the stamper may exist, so the stamper and stream
        ' are closed to release the output file.
        If lngZeile > 22663 AndAlso pdfStamper IsNot Nothing Then
            pdfStamper.Close()
            pdfStream.Close()
        End If

        If cnn.State = ADODB.ObjectStateEnum.adStateOpen Then
            cnn.Close()
        End If

        Exit Function
    End Function

    ''' <summary>
    ''' Opens strFile in the viewer executable if it exists and does nothing otherwise; the Integer
    ''' result is never assigned, so it is 0 in both cases.
    ''' </summary>
    Public Function fktPMFormsShowPDF(ByVal strFile As String) As Integer
        Dim prozess As System.Diagnostics.Process
        prozess = New System.Diagnostics.Process()

        If System.IO.File.Exists(strFile) Then
            With prozess.StartInfo
                .Arguments = """" & strFile & """"
                .UseShellExecute = True
                .WindowStyle = ProcessWindowStyle.Maximized

                .FileName = "AcroRd32.exe"
            End With
            prozess.Start()
            prozess.Close()
            prozess.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Opens its own connection for this call, passes the query, the connection and the fixed
    ''' TEMP.JPG path to fktAllGetImages, and returns that function's string after closing the
    ''' connection.
    ''' </summary>
    Public Function fktPMFormsGetImage(ByVal strAbfragestring As String, ByVal strADOConnect As String) As String
        ' Get Images from DB to temporary Folder
        Dim cnn As ADODB.Connection
        ' read all images of sql

        cnn = New ADODB.Connection
        ' Datenbankverbindung
        cnn.ConnectionString = strADOConnect
        cnn.Open()
        fktPMFormsGetImage = fktAllGetImages(strAbfragestring, cnn, System.IO.Path.GetFullPath("C:\PM\FORMULARE\TEMP.JPG"))
        cnn.Close()
    End Function

    ''' <summary>
    ''' Always returns an empty string; the class holds no fields, so there is nothing to release.
    ''' </summary>
    Public Function fktPMFormsClose() As String
        fktPMFormsClose = ""
    End Function

End Class
