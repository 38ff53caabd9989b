Namespace Global.PMBAS3
    Public Class Misc
        ' Statuszeile ohne Fenster: jede Meldung mit Text wird eine Zeile auf der Standardausgabe.
        ' lngWert < 0 beginnt einen Fortschritt mit -lngWert Schritten, lngWert >= 0 meldet den Schritt,
        ' ein leerer Text beendet den Fortschritt.
        Private lngGesamt As Long

        Public Sub fktMsg(ByVal strText As String, Optional ByVal lngWert As Long = 0)
            If lngWert < 0 Then
                lngGesamt = -lngWert
                lngWert = 0
            End If

            If strText = "" Then
                lngGesamt = 0
            ElseIf lngGesamt > 0 Then
                Console.WriteLine(strText & " " & lngWert & "/" & lngGesamt)
            Else
                Console.WriteLine(strText)
            End If
        End Sub
    End Class
End Namespace
