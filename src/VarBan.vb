Public Module VarBan
    Dim TITOLOMSG As String = "LEGGI STRUTTUR - CONTROLLI"

    ''' <summary>
    ''' Toglie il prossimo valore dall'inizio di riga: salta i separatori iniziali, rende il testo
    ''' fino al separatore seguente (o alla fine) e lascia in riga quel che segue.
    ''' "" quando non resta nulla, cosi' la conversione del chiamante fallisce.
    ''' </summary>
    Public Function Valore_(ByRef riga As String, separatore As String) As String
        Dim i As Integer

        If riga Is Nothing Then
            Valore_ = ""
            Exit Function
        End If

        Do While riga <> "" AndAlso Microsoft.VisualBasic.Left(riga, Len(separatore)) = separatore
            riga = Mid(riga, Len(separatore) + 1)
        Loop

        i = InStr(riga, separatore)
        If i = 0 Then
            Valore_ = riga
            riga = ""
        Else
            Valore_ = Microsoft.VisualBasic.Left(riga, i - 1)
            riga = Mid(riga, i + Len(separatore))
        End If

    End Function

    ''' <summary>
    ''' 1 quando numero non supera massimo (UBound dell'array); altrimenti 0, con messaggio se
    ''' visualizzaerrore = 1.
    ''' </summary>
    Public Function controlloDimMax_(numero As Integer, massimo As Integer, descrizione As String, visualizzaerrore As Integer) _
        As Integer

        If numero <= massimo Then
            controlloDimMax_ = 1
            Exit Function
        End If

        If visualizzaerrore = 1 Then
            MsgBox("Superata la dimensione massima:" & Chr(13) & descrizione & Chr(13) & _
            "numero " & numero & " oltre il massimo di " & massimo, MsgBoxStyle.Exclamation, TITOLOMSG)
        End If
        controlloDimMax_ = 0

    End Function

    ''' <summary>
    ''' Le parole che seguono i numeri iniziali della riga: "120 coordinate" da' "coordinate".
    ''' </summary>
    Public Function commentoriga_(riga As String) As String
        Dim resto As String = Trim(riga), copia As String

        Do
            copia = resto
            If Not IsNumeric(Valore_(copia, " ")) Then Exit Do
            resto = copia
        Loop

        commentoriga_ = Trim(resto)

    End Function

    ''' <summary>
    ''' La stringa senza spazi; con tipo = 0 anche in minuscolo.
    ''' </summary>
    Public Function stringaSenzaSpazi_(stringa As String, tipo As Integer) As String

        stringaSenzaSpazi_ = Replace(stringa, " ", "")
        If tipo = 0 Then stringaSenzaSpazi_ = LCase(stringaSenzaSpazi_)

    End Function

    ''' <summary>
    ''' Record "chiave=valore": se riga e' il record di chiave (maiuscole e minuscole uguali),
    ''' assegna a valore il testo dopo il primo "=" e rende 1; altrimenti rende 0.
    ''' </summary>
    Public Function recordfiledatAssegna_(riga As String, ByRef valore As Object, chiave As String) _
        As Integer
        Dim i As Integer

        i = InStr(riga, "=")
        If i > 0 AndAlso StrComp(Trim(Microsoft.VisualBasic.Left(riga, i - 1)), chiave, CompareMethod.Text) = 0 Then
            valore = Trim(Mid(riga, i + 1))
            recordfiledatAssegna_ = 1
            Exit Function
        End If

        recordfiledatAssegna_ = 0

    End Function

End Module
