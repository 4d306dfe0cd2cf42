' Un test per ogni lavoro di LegStr, poi i casi d'errore della lettura.
' Tutti passano visualizzaerrore = 0: nessun messaggio a video.
Public Class LegStrTest

    ''' <summary>
    ''' Reference folder next to the test binaries. Tests either read it directly or copy it through
    ''' variante, so no test changes it.
    ''' </summary>
    Private ReadOnly campione As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "campione")

    ''' <summary>
    ''' ritorno starts at -1, so the assert also proves that legstr wrote the value. The fourth
    ''' argument 0 turns off message boxes.
    ''' </summary>
    Private Function leggi(cartella As String, Optional nomfil As String = "struttur.str", Optional peranteprima As Integer = 0) As LegStr
        Dim st As New LegStr, ritorno As Integer = -1
        st.legstr(cartella, nomfil, ritorno, 0, peranteprima)
        Assert.Equal(1, ritorno)
        leggi = st
    End Function

    ' Copia del campione in una cartella nuova, senza i file indicati.
    Private Function variante(ParamArray senza() As String) As String
        ' A new GUID folder gives each test its own copy, so tests can edit files without touching
        ' campione or each other's copies.
        Dim cartella As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "varianti", Guid.NewGuid().ToString())
        IO.Directory.CreateDirectory(cartella)
        For Each file As String In IO.Directory.GetFiles(campione)
            ' File names are matched exactly. With no arguments, every file is copied.
            If Array.IndexOf(senza, IO.Path.GetFileName(file)) < 0 Then IO.File.Copy(file, IO.Path.Combine(cartella, IO.Path.GetFileName(file)))
        Next
        variante = cartella
    End Function

    Private Sub versore(atteso() As Double, v() As Double)
        For i As Integer = 0 To 2
            ' Each component is compared to 9 decimal places.
            Assert.Equal(atteso(i), v(i), 9)
        Next
    End Sub

    <Fact>
    Public Sub LeggeOgniSezioneDellaCartella()
        Dim st As LegStr = leggi(campione)

        Assert.Equal("4.01", st.m3d_release)
        Assert.Equal(10, st.m3d_nco)
        Assert.Equal(10.5, st.m3d_xmax) ' il punto a 9500 resta fuori dagli ingombri
        Assert.Equal(12, st.m3d_zmax)
        Assert.Equal(0, st.m3d_xmin)
        Assert.Equal(7, st.m3d_nronod)
        Assert.Equal(6, st.m3d_nroast)
        Assert.Equal(1, st.m3d_posast(2)) ' l'asta 1 non ha nome
        Assert.Equal(4, st.m3d_posast(5))
        Assert.Equal(2, st.m3d_nrogus)
        Assert.Equal(0.5, st.m3d_spostZ(1))
        Assert.Equal("Neve", st.m3d_descon(1))
        Assert.Equal("Q", st.m3d_tipcon(1))
        Assert.Equal(1.5, st.m3d_coecon(1))
        Assert.Equal("Solaio piano primo", st.m3d_dessol(0))
        Assert.Equal(1, st.m3d_nrocso)
        Assert.Equal("T1", st.m3d_trvdes(0))
        Assert.Equal(7, st.m3d_trvpri(0))
        Assert.Equal(2, st.m3d_pilppa(0))
        Assert.Equal(105, st.m3d_conast(3))
        Assert.Equal("Parete A", st.m3d_mgudes(0))
        Assert.Equal(-1, st.m3d_mguSUt(0, 2, 1))
        Assert.Equal(202, st.m3d_gumnom(1))
        Assert.Equal(2, st.m3d_liv_numero) ' etichetta [Livelli] in maiuscolo
        Assert.Equal(3, st.m3d_liv_quota(1))
        Assert.Equal("B"c, st.m3d_s8_suolo)
        Assert.Equal("Bologna", st.m3d_s8_localita)
        Assert.Equal(9, st.m3d_s8_H_statica)
        Assert.Equal(50, st.m3d_sbn_VitaNominale_Domanda)
        Assert.Equal(1.15, st.m3d_sbn_S_SLD_PostIntervento)
        Assert.Equal("Emilia-Romagna", st.m3d_s8_Regione)
        Assert.Equal("Bologna", st.m3d_s8_Provincia)
        Assert.Equal(1, st.m3d_s8_StrutturaEsistente)
        Assert.Equal(4.5, st.m3d_s8_muphi)
        Assert.Equal(-0.15, st.m3d_x1_ing(0))
        Assert.Equal(0, st.m3d_x1_ing(1)) ' nessuna riga per l'asta senza nome
        Assert.Equal(10.5, st.m3d_x2_ing(4))
        Assert.Equal(3.9, st.m3d_srel_qOrizzontale)
        Assert.Equal(0.31, st.m3d_srel_TcStella_ProgettoOri)
        Assert.Equal(0.46, st.m3d_srel_Tc_ProgettoOri)
        Assert.Equal(1, st.m3d_srel_Td_EsercizioVert)
    End Sub

    <Fact>
    Public Sub AnteprimaDaAltroFileSiFermaDopoLeAste()
        ' The copy keeps every file of campione. Only the reduced struttur.str is written
        ' separately, without its first line, under another name.
        Dim cartella As String = variante()
        Dim righe() As String = IO.File.ReadAllLines(IO.Path.Combine(campione, "struttur.str"))
        IO.File.WriteAllLines(IO.Path.Combine(cartella, "anteprima.str"), righe.Skip(1).ToArray())

        Dim st As LegStr = leggi(cartella, "anteprima.str", 1)

        ' Read with peranteprima = 1, the release stays "0.0". Gusci, extents and spectra keep
        ' their empty values (0, 0, -1) even though the folder holds those files, so the preview
        ' read ends after the aste.
        Assert.Equal("0.0", st.m3d_release)
        Assert.Equal(6, st.m3d_nroast)
        Assert.Equal(0, st.m3d_nrogus)
        Assert.Equal(0, st.m3d_x1_ing(0))
        Assert.Equal(-1, st.m3d_srel_qOrizzontale)
    End Sub

    ''' <summary>
    ''' ritorno starts at 1, so asserting 0 proves that legstr reported the failure.
    ''' </summary>
    Private Function leggiErrata(vecchio As String, nuovo As String) As LegStr
        Dim cartella As String = variante()
        Dim file As String = IO.Path.Combine(cartella, "struttur.str")
        Dim testo As String = IO.File.ReadAllText(file)
        ' After the cut, vecchio no longer occurs in the text, so the Replace below changes
        ' nothing.
        If nuovo = "" Then testo = testo.Substring(0, testo.IndexOf(vecchio)) ' il file finisce prima
        IO.File.WriteAllText(file, testo.Replace(vecchio, nuovo))

        Dim st As New LegStr, ritorno As Integer = 1
        st.legstr(cartella, , ritorno, 0)
        Assert.Equal(0, ritorno)
        leggiErrata = st
    End Function

    ''' <summary>
    ''' The first case turns a numeric value into text. The second case makes the file end just
    ''' before the line holding the asta weights count.
    ''' </summary>
    <Theory>
    <InlineData("3 4 12", "3 4 x12")>
    <InlineData("0 pesi aste", "")>
    Public Sub ValoreErratoOFileTroncoRendeZero(vecchio As String, nuovo As String)
        leggiErrata(vecchio, nuovo)
    End Sub

    <Fact>
    Public Sub ConteggioOltreIlMassimoSiFermaPrimaDiLeggere()
        Dim st As LegStr = leggiErrata("7 nodi", "10001 nodi")

        ' Coordinates read before the node count keep their values, while node data stays at 0.
        ' The count is rejected before any node is read.
        Assert.Equal(3, st.m3d_x(1))
        Assert.Equal(0, st.m3d_punnod(0))
    End Sub

    <Fact>
    Public Sub SenzaIngombriNeSpettriLaLetturaRiesce()
        ' Both files are optional. leggi still asserts ritorno = 1, and the values they would fill
        ' keep their defaults: 0 for extents and -1 for spectra.
        Dim st As LegStr = leggi(variante("Ingombri", "c3_spettri_rel.tmp"))

        Assert.Equal(0, st.m3d_x1_ing(0))
        Assert.Equal(0, st.m3d_z2_ing(5))
        Assert.Equal(-1, st.m3d_srel_qOrizzontale)
        Assert.Equal(-1, st.m3d_srel_Td_EsercizioVert)
    End Sub

    <Fact>
    Public Sub RicercaNodi()
        Dim st As LegStr = leggi(campione), ritorno As Integer

        ' Name 0 is never reported as existing.
        Assert.Equal(1, st.nodo_nomeesistente_(40))
        Assert.Equal(0, st.nodo_nomeesistente_(99))
        Assert.Equal(0, st.nodo_nomeesistente_(0))
        Assert.Equal(1, st.punNodoDaNome_(10))
        Assert.Equal(-1, st.punNodoDaNome_(99))
        Assert.Equal(1, st.PunNodoDaPunCor_(0, ritorno))
        Assert.Equal(1, ritorno)
        ' Coordinate 9 is not a node, so the function returns 0 and sets ritorno to 0. Because 0
        ' is also a valid node index, callers must check ritorno, not the return value.
        Assert.Equal(0, st.PunNodoDaPunCor_(9, ritorno))
        Assert.Equal(0, ritorno)
        Assert.Equal(40, st.nomeNodoDaPunCor_(3))
    End Sub

    <Fact>
    Public Sub RicercaAste()
        Dim st As LegStr = leggi(campione)

        Assert.Equal(1, st.asta_nomeesistente_(103))
        Assert.Equal(0, st.asta_nomeesistente_(0))
        Assert.Equal(4, st.punAstaDaNome_(104))
        Assert.Equal(-1, st.punAstaDaNome_(999))
        Assert.Equal(50, st.asta_nomeprimonodo_da_punast_(3))
        Assert.Equal(-1, st.asta_nomeprimonodo_da_punast_(1)) ' il punto 9 non e' un nodo
        Assert.Equal(50, st.asta_nomeprimonodo_da_nome_(103))
        Assert.Equal(-1, st.asta_nomeprimonodo_da_nome_(0))
        Assert.Equal(40, st.asta_nomesecondonodo_da_punast_(3))
        Assert.Equal(20, st.asta_nomesecondonodo_da_nome_(101))
        Assert.Equal(-1, st.asta_nomesecondonodo_da_nome_(-3))
    End Sub

    <Fact>
    Public Sub GeometriaAste()
        Dim st As LegStr = leggi(campione)
        Dim x(2), y(2), z(2) As Double

        ' Worked example: length 13 and XY projection 5 give a rise of sqrt(169 - 25) = 12, and
        ' atan2(12, 5) ≈ 67.38 degrees.
        Assert.Equal(13, st.astaLunghezza_(0))
        Assert.Equal(5, st.astaProiezioneXY_(0))
        Assert.Equal(67.38, st.astaInclinazione_(0), 2)
        Assert.Equal(90, st.astaInclinazione_(2), 9)
        Assert.Equal(0, st.astaInclinazione_(3), 9)
        Assert.Equal(0, st.astaVerticale_(0))
        Assert.Equal(1, st.astaVerticale_(2))

        ' For the horizontal asta along X: ux = (1,0,0), r = global Z, uy = Z × ux = (0,1,0), and
        ' uz = ux × uy = (0,0,1).
        st.VersoriSistemaLocaleAsta(3, 0, x, y, z)
        versore({1, 0, 0}, x)
        versore({0, 1, 0}, y)
        versore({0, 0, 1}, z)
        ' For the vertical asta: ux = (0,0,1), r switches to global Y, uy = Y × ux = (1,0,0), and
        ' uz = (0,1,0).
        st.VersoriSistemaLocaleAsta(2, 0, x, y, z)
        versore({0, 0, 1}, x)
        versore({1, 0, 0}, y)
        versore({0, 1, 0}, z)
        ' At 90 degrees, cos = 0 and sin = 1, so uy takes the old uz and uz takes the negated old
        ' uy. The test expects Nothing to be accepted for the x axis.
        st.VersoriSistemaLocaleAsta(3, 90, Nothing, y, z)
        versore({0, 0, 1}, y)
        versore({0, -1, 0}, z)
    End Sub

    <Fact>
    Public Sub GeometriaGusci()
        Dim st As LegStr = leggi(campione)
        Dim u(2) As Double

        Assert.Equal(1, st.punGuscioDaNome_(202))
        Assert.Equal(-1, st.punGuscioDaNome_(999))
        st.versoreguscioX(0, u)
        versore({1, 0, 0}, u)
        st.versoreguscioY(0, u)
        versore({0, 1, 0}, u)
        st.versoreguscioZ(0, u)
        versore({0, 0, 1}, u)
        ' Shell 0 has local Z equal to global Z and gives 90, while the wall in the XZ plane gives
        ' 0. This matches the angle between the local Z axis and the XY plane.
        Assert.Equal(90, st.inclinazioguscioZ_(0), 9)
        Assert.Equal(0, st.inclinazioguscioZ_(1), 9) ' parete nel piano XZ
        ' The argument is an asta position. The result is -1 when no shell side lies on that asta.
        Assert.Equal(0, st.pungusDaLatoSuAsta_(3))
        Assert.Equal(1, st.pungusDaLatoSuAsta_(2))
        Assert.Equal(-1, st.pungusDaLatoSuAsta_(0))
        ' Coordinate 5 gives vertex position 2 in shell 0. Coordinate 0 is not a vertex of that
        ' shell, so it gives -1.
        Assert.Equal(2, st.punveGuscioDaPuncor_(0, 5))
        Assert.Equal(-1, st.punveGuscioDaPuncor_(0, 0))
    End Sub

    <Fact>
    Public Sub TraviEPilastri()
        Dim st As LegStr = leggi(campione)

        ' These take asta names and return the beam or column index, or -1 when the asta belongs
        ' to none.
        Assert.Equal(0, st.travataAsta_(104))
        Assert.Equal(-1, st.travataAsta_(102))
        Assert.Equal(10.5, st.travataLunghezza_(0))
        Assert.Equal(0, st.pilastrataAsta_(105))
        Assert.Equal(-1, st.pilastrataAsta_(103))
        Assert.Equal(6, st.pilastrataLunghezza_(0))
        ' 103 takes its beam's length (10.5) and 102 its column's length (6). 101 gets 13, the
        ' same value as astaLunghezza_(0).
        Assert.Equal(10.5, st.asta_lunghezzaElConti_di_appartenenza_(103))
        Assert.Equal(6, st.asta_lunghezzaElConti_di_appartenenza_(102))
        Assert.Equal(13, st.asta_lunghezzaElConti_di_appartenenza_(101))
    End Sub

    <Fact>
    Public Sub LineeDiCostruzione()
        Dim st As LegStr = leggi(campione)

        ' Coordinate 9, left out of the extents and not a node, is a construction-line point. The
        ' unnamed asta 1 starts there and is reported as a construction line.
        Assert.Equal(1, st.coordnataLineaCostruzione_(9))
        Assert.Equal(0, st.coordnataLineaCostruzione_(7))
        Assert.Equal(1, st.lineaDiCostruzione_(1))
        Assert.Equal(0, st.lineaDiCostruzione_(0))
    End Sub

End Class
