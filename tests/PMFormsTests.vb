' Tests der Aufgaben von clsPMForms, aufgerufen wie vom Host über CreateObject("PMForms.clsPMForms").
' tests/run startet sie im Ausgabeordner, der Formulare\AV.PDF, Bild.jpg und C:/PM/FORMULARE hält,
' mit MONO_IOMAP=all, stubs/ auf PATH und dem Datenbank-Stand-in stubs/database.

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit builds a new instance for every test, so the constructor below runs before each one. It
''' empties the tables, seeds one person and the AVM field map, and picks a fresh document folder.
''' </summary>
Public Class PMFormsTests
    ''' <summary>
    ''' With Fuellen's second ID pair (42, 7) and filter (Lohn &gt; 0), the seeded row persnr 42,
    ''' Fil 7, Lohn 2450.5 is the one the placeholders select.
    ''' </summary>
    Private Const strAbfrage As String = "SELECT * FROM PM.tblPers WHERE (persnr=%lngID2%) AND (Fil=%lngID3%) AND %strFilter%"

    Private ReadOnly strADOConnect As String
    Private ReadOnly strDokumente As String
    ''' <summary>
    ''' Deleted in the constructor so that the image test reads only what GetImage wrote, and so the
    ''' File.Copy in the stamping test does not fail on an existing target.
    ''' </summary>
    Private ReadOnly strTempJpg As String = IO.Path.GetFullPath("C:\PM\FORMULARE\TEMP.JPG")
    Private ReadOnly objPMForms As Object

    Public Sub New()
        strADOConnect = Environ("PMFORMS_ADO")
        If strADOConnect = "" Then strADOConnect = "Host=127.0.0.1;Port=55432;Username=postgres;Database=pmforms"
        ' A new GUID subfolder per instance keeps files from different tests apart. Only Kopie
        ' creates it; FillForm builds its own path below it.
        strDokumente = CurDir() & "\DOKUMENTE\" & Guid.NewGuid().ToString("N")

        ' Wie der Host: deutsche Ländereinstellungen, Programmordner (Psy 12) und Dokumentenordner (Psy 173)
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        objPMForms = CreateObject("PMForms.clsPMForms")
        objPMForms.fktPsySet(12, 1, CurDir())
        objPMForms.fktPsySet(173, 1, strDokumente)

        IO.File.Delete(strTempJpg)
        ' All four statements run in one command. Each test therefore starts from exactly the rows
        ' inserted here.
        Sql("DELETE FROM PM.tblPDFRepFields; DELETE FROM PM.Auftrage; DELETE FROM PM.tblDebit; DELETE FROM PM.tblPers;")
        Sql("INSERT INTO PM.tblPers (persnr, Fil, Name, Befristet, Probezeit, Stunden, Lohn, Zuschlag) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
            42, 7, "Erika Muster", True, False, 38.5D, 2450.5D, 0.125D)
        ' Feld arguments run RepID, query, DB column, DBTyp, form field. The same column can feed
        ' several form fields with a different DBTyp each, as Befristet does three times below.
        Feld("AVM", strAbfrage, "Name", Nothing, "Name")
        Feld("AVM", strAbfrage, "Befristet", "JN", "Befristet")
        Feld("AVM", strAbfrage, "Probezeit", "YN", "Probezeit")
        Feld("AVM", strAbfrage, "Befristet", "J", "Befristet_J")
        Feld("AVM", strAbfrage, "Probezeit", "Y", "Probezeit_Y")
        Feld("AVM", strAbfrage, "Befristet", "Ja-3", "Vertragsart")
        Feld("AVM", strAbfrage, "Stunden", "F1", "Stunden")
        Feld("AVM", strAbfrage, "Lohn", "F2", "Lohn")
        Feld("AVM", strAbfrage, "Zuschlag", "P", "Zuschlag")
        ' No query and no column: the test at Ort expects the DBTyp text "Berlin" itself to land
        ' in the field.
        Feld("AVM", Nothing, Nothing, "Berlin", "Ort")
    End Sub

    <Fact>
    Public Sub PsySetGibtDenWertAnPsyGet()
        objPMForms.fktPsySet(173, 1, "/daten/DOKUMENTE")
        Assert.Equal("/daten/DOKUMENTE", CStr(objPMForms.fktPsyGet(173, 1)))
    End Sub

    <Fact>
    Public Sub SetFieldSchreibtDenWertUndGlaettetMitReadOnly()
        Dim strDatei As String = Kopie()

        Assert.Equal(0, CInt(objPMForms.fktPMFormsSetField(strDatei, "Name", "Erika Muster", False)))
        ' Checks that the library has released the file before the PdfReader opens it.
        Frei(strDatei)
        Assert.Equal("Erika Muster", Felder(strDatei)("Name"))

        ' ReadOnly True flattens the form, so afterwards no AcroFields remain at all.
        Assert.Equal(0, CInt(objPMForms.fktPMFormsSetField(strDatei, "Ort", "Berlin", True)))
        Assert.Empty(Felder(strDatei))
    End Sub

    <Fact>
    Public Sub SetFieldOhneDateiGibtMinusEins()
        Assert.Equal(-1, CInt(objPMForms.fktPMFormsSetField(strDokumente & "\FEHLT.PDF", "Name", "x", False)))
    End Sub

    <Fact>
    Public Sub FillFormFuelltDasStandardformularNachFeldtyp()
        Dim strParams(,) As String = {{"Datum", "18.12.2026"}}
        Dim strDatei As String = Fuellen("AVM", strParams)
        Dim objFelder As Dictionary(Of String, String)

        ' Only the prefix is fixed. Fil 7 is padded to 000007 and persnr 42 to 00000042, and the
        ' file name is RepID, ID1 "Ab", persnr and Fil joined with dots.
        Assert.StartsWith(strDokumente & "\MITARBEITER\000007\00000042\ARBEITSVERTRÄGE\AVMAb00000042.000007.", strDatei)
        Frei(strDatei)
        objFelder = Felder(strDatei)
        Assert.Equal("Erika Muster", objFelder("Name"))
        Assert.Equal("Ja-1", objFelder("Befristet"))
        Assert.Equal("No", objFelder("Probezeit"))
        Assert.Equal("Ja", objFelder("Befristet_J"))
        Assert.Equal("No", objFelder("Probezeit_Y"))
        Assert.Equal("Ja-3", objFelder("Vertragsart"))
        ' de-DE formatting set in the constructor: 38.5 with F1 gives "38,5", 2450.5 with F2 gives
        ' "2450,50", and 0.125 with P gives "12,5 %".
        Assert.Equal("38,5", objFelder("Stunden"))
        Assert.Equal("2450,50", objFelder("Lohn"))
        Assert.Equal("12,5 %", objFelder("Zuschlag"))
        Assert.Equal("Berlin", objFelder("Ort"))
        Assert.Equal("18.12.2026", objFelder("Datum"))
    End Sub

    <Fact>
    Public Sub FillFormNimmtDieVorlageAusDokument4UndAusAvAuev()
        Dim strVorlage As String = Kopie()
        objPMForms.fktPMFormsSetField(strVorlage, "Datum", "aus der Vorlage", False)
        Sql("UPDATE PM.tblPers SET Dokument4 = @p0", strVorlage)
        ' Debtor 6 has a NULL template. Order 42 of branch 7 matches Fuellen's first ID pair and
        ' leads to debtor 5, whose av_auev is the prepared copy.
        Sql("INSERT INTO PM.tblDebit (DebitNr, av_auev) VALUES (@p0, @p1), (@p2, NULL)", 5, strVorlage, 6)
        Sql("INSERT INTO PM.Auftrage (ID, FilA, DebitNr) VALUES (@p0, @p1, @p2), (@p3, @p1, @p4)", 42, 7, 5, 43, 6)
        Feld("AÜV", Nothing, Nothing, "Berlin", "Ort")

        Assert.Equal("aus der Vorlage", Felder(Fuellen("AVM", Nothing))("Datum"))
        Assert.Equal("aus der Vorlage", Felder(Fuellen("AÜV", Nothing))("Datum"))

        ' Ohne Datensatz gilt das Standardformular
        Sql("DELETE FROM PM.tblPers")
        ' Once tblPers is empty, Dokument4 cannot be read, so the untouched standard form with an
        ' empty Datum is used.
        Assert.Equal("", Felder(Fuellen("AVM", Nothing))("Datum"))
    End Sub

    <Fact>
    Public Sub FillFormOhneFormularGibtLeer()
        Assert.Equal("", CStr(Fuellen("XYZ", Nothing)))
    End Sub

    <Fact>
    Public Sub GetImageSchreibtDasBildNachTempJpg()
        Dim bytBild As Byte() = IO.File.ReadAllBytes("Bild.jpg")
        Sql("UPDATE PM.tblPers SET Bild = @p0", bytBild)

        ' An empty string means success; the image bytes must arrive unchanged in TEMP.JPG.
        Assert.Equal("", CStr(objPMForms.fktPMFormsGetImage("SELECT Bild FROM PM.tblPers WHERE (persnr=42) AND (Fil=7)", strADOConnect)))
        Assert.Equal(bytBild, IO.File.ReadAllBytes(strTempJpg))
    End Sub

    <Fact>
    Public Sub FillFormStempeltTempJpgAufBild1UndGlaettetMitReadOnly()
        Dim strDatei As String
        Dim objReader As PdfReader
        Dim objBilder As PdfDictionary

        IO.File.Copy("Bild.jpg", strTempJpg)
        ' TEMP.JPG exists before the fill, and ReadOnly is True.
        strDatei = Fuellen("AVM", Nothing, True)

        objReader = New PdfReader(strDatei)
        Assert.Empty(objReader.AcroFields.Fields)
        objBilder = objReader.GetPageN(1).GetAsDict(PdfName.Resources).GetAsDict(PdfName.Xobject)
        ' Passes if at least one XObject on page 1 is an image.
        Assert.Contains(objBilder.Keys.Cast(Of PdfName)(), Function(objName) PdfName.Image.Equals(objBilder.GetAsStream(objName).Get(PdfName.Subtype)))
        objReader.Close()
    End Sub

    <Fact>
    Public Sub ShowPDFStartetDenViewer()
        ' Ist AcroRd32.exe nicht zu starten, wirft Process.Start
        Assert.Equal(0, CInt(objPMForms.fktPMFormsShowPDF(CurDir() & "\Formulare\AV.PDF")))
    End Sub

    Private Function Fuellen(ByVal strRepID As String, ByVal strParams As String(,), Optional ByVal bolReadOnly As Boolean = False) As String
        ' The argument after the filter is Open and the next is ReadOnly, the same order in which
        ' Program passes args(9) before args(8).
        Return objPMForms.fktPMFormsFillForm(strRepID, "Ab", 42, 7, 42, 7, "(Lohn > 0)", False, bolReadOnly, strParams, strADOConnect)
    End Function

    ' Eine Kopie des Standardformulars im Dokumentenordner
    Private Function Kopie() As String
        Kopie = strDokumente & "\" & Guid.NewGuid().ToString("N") & ".PDF"
        IO.Directory.CreateDirectory(strDokumente)
        IO.File.Copy(CurDir() & "\Formulare\AV.PDF", Kopie)
    End Function

    ' Die Datei ist von keinem Stream mehr geöffnet
    Private Shared Sub Frei(ByVal strDatei As String)
        ' FileShare.None makes Open throw an IOException while any other handle on the file is
        ' still open.
        IO.File.Open(strDatei, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None).Close()
    End Sub

    ' Die Formularfelder einer PDF-Datei mit ihren Werten
    Private Shared Function Felder(ByVal strDatei As String) As Dictionary(Of String, String)
        Dim objReader As New PdfReader(strDatei)
        ' Maps each field name to its current value as a string.
        Felder = objReader.AcroFields.Fields.Keys.ToDictionary(Function(strName) strName, Function(strName) objReader.AcroFields.GetField(strName))
        objReader.Close()
    End Function

    Private Sub Feld(ByVal strRepID As String, ByVal strDBTable As String, ByVal strDBField As String, ByVal strDBTyp As String, ByVal strRepField As String)
        Sql("INSERT INTO PM.tblPDFRepFields (RepID, RepFilename, DBTable, DBField, DBTyp, RepField) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
            strRepID, "AV.PDF", strDBTable, strDBField, strDBTyp, strRepField)
    End Sub

    Private Sub Sql(ByVal strSql As String, ByVal ParamArray objWerte() As Object)
        ' Each statement uses its own connection, which is opened and closed here, independent of
        ' the library's connection.
        Using cnn As New Npgsql.NpgsqlConnection(strADOConnect), cmd As New Npgsql.NpgsqlCommand(strSql, cnn)
            For intI As Integer = 0 To objWerte.Length - 1
                cmd.Parameters.AddWithValue("p" & intI, If(objWerte(intI), DBNull.Value))
            Next
            cnn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Class
