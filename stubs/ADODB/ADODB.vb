' Stand-in for ADO (ADODB), Microsoft's COM data library, which this machine lacks.
' It holds only the members that PMForms calls and hands the SQL to a PostgreSQL server
' through Npgsql. Of the SQL Anywhere dialect it bridges SELECT TOP n and KEY JOIN alone.

Public Enum CursorTypeEnum
    adOpenForwardOnly = 0
End Enum

Public Enum LockTypeEnum
    adLockReadOnly = 1
End Enum

Public Enum ObjectStateEnum
    adStateOpen = 1
End Enum

Public Enum SaveOptionsEnum
    adSaveCreateOverWrite = 2
End Enum

Public Class Connection
    Public Property ConnectionString As String

    Friend Verbindung As NpgsqlConnection

    Public Sub Open()
        Verbindung = New NpgsqlConnection(ConnectionString)
        Verbindung.Open()
    End Sub

    Public Sub Close()
        Verbindung.Close()
        Verbindung = Nothing
    End Sub

    Public ReadOnly Property State As ObjectStateEnum
        Get
            Return If(Verbindung Is Nothing, 0, ObjectStateEnum.adStateOpen)
        End Get
    End Property
End Class

Public Class Field
    Public ReadOnly Property Value As Object

    Public Sub New(ByVal objWert As Object)
        Value = objWert
    End Sub

    ' Länge eines Binärwerts in Bytes, sonst die Länge des Texts; NULL hat die Länge 0
    Public ReadOnly Property ActualSize As Integer
        Get
            If TypeOf Value Is Byte() Then Return CType(Value, Byte()).Length
            Return If(IsDBNull(Value), 0, Value.ToString().Length)
        End Get
    End Property
End Class

Public Class Recordset
    Private strNamen As String()
    Private objZeilen As List(Of Object())
    Private intZeile As Integer

    Public Sub Open(ByVal Source As String, ByVal ActiveConnection As Connection, ByVal CursorType As CursorTypeEnum, ByVal LockType As LockTypeEnum)
        Dim intMax As Integer = Integer.MaxValue
        Dim objTop As Match = Regex.Match(Source, "^\s*SELECT\s+TOP\s+(\d+)\s", RegexOptions.IgnoreCase)

        If objTop.Success Then
            intMax = CInt(objTop.Groups(1).Value)
            Source = "SELECT " & Source.Substring(objTop.Length)
        End If
        Source = Regex.Replace(Source, "\bKEY\s+JOIN\b", "NATURAL JOIN", RegexOptions.IgnoreCase)

        ' Alle Zeilen werden sofort gelesen: Npgsql erlaubt je Verbindung nur einen offenen Reader,
        ' die Aufrufer halten aber mehrere Recordsets auf einer Verbindung offen.
        Using objBefehl As New NpgsqlCommand(Source, ActiveConnection.Verbindung), objLeser As NpgsqlDataReader = objBefehl.ExecuteReader()
            ReDim strNamen(objLeser.FieldCount - 1)
            For intI As Integer = 0 To objLeser.FieldCount - 1
                strNamen(intI) = objLeser.GetName(intI)
            Next
            objZeilen = New List(Of Object())
            While objZeilen.Count < intMax AndAlso objLeser.Read()
                Dim objWerte(objLeser.FieldCount - 1) As Object
                objLeser.GetValues(objWerte)
                objZeilen.Add(objWerte)
            End While
        End Using
        intZeile = 0
    End Sub

    ' Das Feld der aktuellen Zeile, nach Nummer oder nach Namen ohne Rücksicht auf Groß- und Kleinschreibung
    Public ReadOnly Property Fields(ByVal Index As Object) As Field
        Get
            Dim intFeld As Integer
            If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
            If TypeOf Index Is String Then
                intFeld = Array.FindIndex(strNamen, Function(strName) String.Equals(strName, CStr(Index), StringComparison.OrdinalIgnoreCase))
                If intFeld < 0 Then Throw New IndexOutOfRangeException("Item " & CStr(Index) & " cannot be found in the collection.")
            Else
                intFeld = CInt(Index)
            End If
            Return New Field(objZeilen(intZeile)(intFeld))
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean
        Get
            Return intZeile >= objZeilen.Count
        End Get
    End Property

    Public Sub MoveNext()
        intZeile += 1
    End Sub

    Public Sub Close()
        objZeilen = Nothing
    End Sub

    Public ReadOnly Property State As ObjectStateEnum
        Get
            Return If(objZeilen Is Nothing, 0, ObjectStateEnum.adStateOpen)
        End Get
    End Property
End Class

Public Class Stream
    ' 1 ist binär, die einzige Art, die PMForms schreibt
    Public Property Type As Integer

    Private objDaten As IO.MemoryStream

    Public Sub Open()
        objDaten = New IO.MemoryStream()
    End Sub

    Public Sub Write(ByVal Buffer As Byte())
        objDaten.Write(Buffer, 0, Buffer.Length)
    End Sub

    Public Sub SaveToFile(ByVal FileName As String, ByVal Options As SaveOptionsEnum)
        IO.File.WriteAllBytes(FileName, objDaten.ToArray())
    End Sub

    Public Sub Close()
        objDaten = Nothing
    End Sub
End Class
