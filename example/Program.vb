' Does the host program's part: makes PMForms as the host does, hands it the settings, runs the
' call named on the command line and ends. Its working folder is example/, whose Formulare holds
' the standard forms and which holds C:\PM\FORMULARE for the library's own files.
Module Program
    Function Main(ByVal args As String()) As Integer
        Dim objPMForms As Object
        Dim strADOConnect As String
        Dim strParams(,) As String = Nothing

        strADOConnect = Environ("PMFORMS_ADO")
        If strADOConnect = "" Then strADOConnect = "Host=127.0.0.1;Port=55432;Username=postgres;Database=pmforms"

        ' Der Host läuft mit deutschen Ländereinstellungen
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")

        objPMForms = CreateObject("PMForms.clsPMForms")
        objPMForms.fktPsySet(12, 1, CurDir())
        objPMForms.fktPsySet(173, 1, CurDir() & "\DOKUMENTE")

        Select Case If(args.Length > 0, args(0), "")
            Case "fill"
                ' fill RepID ID1 Vorgang1 Vorgang2 Datei1 Datei2 Filter ReadOnly Open [Feld=Wert ...]
                If args.Length > 10 Then
                    ReDim strParams(args.Length - 11, 1)
                    For intI As Integer = 10 To args.Length - 1
                        strParams(intI - 10, 0) = Split(args(intI), "=", 2)(0)
                        strParams(intI - 10, 1) = Split(args(intI), "=", 2)(1)
                    Next
                End If
                Console.WriteLine(objPMForms.fktPMFormsFillForm(args(1), args(2), CInt(args(3)), CInt(args(4)), CInt(args(5)), CInt(args(6)), args(7), CBool(args(9)), CBool(args(8)), strParams, strADOConnect))
            Case "image"
                ' image SELECT
                Console.WriteLine(objPMForms.fktPMFormsGetImage(args(1), strADOConnect))
            Case "field"
                ' field Datei Feld Wert ReadOnly
                Console.WriteLine(objPMForms.fktPMFormsSetField(args(1), args(2), args(3), CBool(args(4))))
            Case "show"
                ' show Datei
                Console.WriteLine(objPMForms.fktPMFormsShowPDF(args(1)))
            Case Else
                Console.WriteLine("Aufruf: fill RepID ID1 Vorgang1 Vorgang2 Datei1 Datei2 Filter ReadOnly Open [Feld=Wert ...]" & vbLf & _
                                  "        image SELECT | field Datei Feld Wert ReadOnly | show Datei")
                Return 1
        End Select

        objPMForms.fktPMFormsClose()
        Return 0
    End Function
End Module
