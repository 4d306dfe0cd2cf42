' Loads a 3D structural model from a working folder into public fixed-size arrays, then answers
' lookup and geometry questions about the loaded data. The main sub, legstr, reads the structure
' file in one forward pass of fixed-order sections, then reads optional tagged chapters until the
' end of the file. After that it reads two optional side files: one with per-asta extents and one
' with spectrum report values. The helpers below all work on the counts and arrays that legstr
' fills. Aste and gusci point into the coordinate arrays, and travate, pilastrate and macrogusci
' point into shared name lists by an offset and a count. Because of this, legstr must run before
' any helper.
Imports p_leggi3D.VarBan
Imports p_leggi3D.v3d
''' <summary>
''' Every model field is an instance field. legstr overwrites them in place without clearing them
''' first, so after a second load, array slots beyond the new counts still hold data from the
''' earlier load.
''' </summary>
Public Class LegStr
    ''' <summary>
    ''' Caption for every message box raised by the reader.
    ''' </summary>
    Dim TITOLOMSG As String = "LEGGI STRUTTUR - PRINCIPALE"

    Private Const NULLOLOC_generico As Double = 0.0000001
    Private Const NULLOLOC_geometria As Double = 0.0000001

    ''' <summary>
    ''' These constants are the upper bounds of the arrays, so each array holds bound+1 slots
    ''' (0..bound). The count checks in legstr compare the counts read from the file against UBound
    ''' of these arrays.
    ''' </summary>
    Public Const M3D001 As Integer = 32000 'max numero di punti (-4- gusci)
    Public Const M3D002 As Integer = 10000  'max numero di nodi
    Public Const M3D003 As Integer = 32000  'max numero di aste
    Public Const M3D004 As Integer = 12000  'max numero di gusci
    Public Const M3D005 As Integer = 200  'max numero di condizioni di carico
    Public Const M3D006 As Integer = 400  'max numero di solai
    Public Const M3D007 As Integer = 500  'max numero di travate con nomi in simbolo
    Public Const M3D008 As Integer = 500  'max numero di pilastrate con nomi in simbolo
    Public Const M3D009 As Integer = 32000  'max numero di aste collegate alla travate e/o pilastrate
    Public Const M3D010 As Integer = 100  'max numero di macrogusci
    Public Const M3D011 As Integer = 12000  'max numero totale dei riferimenti al macroguscio
    Public Const M3D012 As Integer = 1000  'max numero coppie solai/linea macrogusci
    Public Const M3D013 As Integer = 51  'max numero livelli

    '###############################
    'INTESTAZIONE e DATI GENERALI
    Public m3d_release As String : Public m3d_nco As Integer

    '###############################
    'COORDINATE
    Public m3d_x(M3D001) As Double, m3d_y(M3D001) As Double, m3d_z(M3D001) As Double
    ''' <summary>
    ''' The bounding box covers only points whose three coordinates are all below 5000 in absolute
    ''' value. If no point qualifies, these values keep whatever they held before the load.
    ''' </summary>
    Public m3d_xmax As Double, m3d_ymax As Double, m3d_zmax As Double
    Public m3d_xmin As Double, m3d_ymin As Double, m3d_zmin As Double

    '#####################
    'NODI
    Public m3d_nronod As Integer

    ' DATI SUPPORTI A LIVELLO DI NODI (solo per nodi collegati ad aste)
    '---------------------------------
    Public m3d_nomnod(M3D002) As Integer '(per m3d_nro() nome nodo)  (.s.)
    Public m3d_colnod(M3D002) As Integer
    Public m3d_tipnod(M3D002) As Integer
    Public m3d_vinnod(M3D002) As Integer '(per m3d_nro() nodo vincolo)
    Public m3d_punnod(M3D002) As Integer '(per m3d_nro()  nodo coordinata)
    Public m3d_pundeN(M3D002) As Integer '(per m3d_nro() nodo meshatura)


    '#####################
    'ASTE
    Public m3d_nroast As Integer
    Public m3d_nomast(M3D003) As Integer '(per m3d_nro() nome asta)
    ''' <summary>
    ''' This is only set for aste whose name is greater than zero, and it holds the running position
    ''' among such aste. For names 7, 0, 3 the values are 0, unset, 1. Slots for aste with name 0
    ''' are not written.
    ''' </summary>
    Public m3d_posast(M3D003) As Integer 'Array di integer, solo per punast e solo per aste con numero asta non nullo,
    '                                      contenenti il progressivo in m3d_nro() per le sole aste con numero asta non nullo (pagina 5 quaderno rosso)
    Public m3d_punsez(M3D003) As Integer '(per m3d_nro() sezione asta)
    Public m3d_punsvi(M3D003) As Integer '(per m3d_nro() convenzione vincoli secondarii asta)
    Public m3d_punori(M3D003) As Integer '(per m3d_nro() orientamento asta)
    Public m3d_colast(M3D003) As Integer
    Public m3d_linast(M3D003) As Integer
    ''' <summary>
    ''' m3d_punco1 and m3d_punco2 are coordinate indexes. The geometry helpers use them directly as
    ''' subscripts of m3d_x/m3d_y/m3d_z.
    ''' </summary>
    Public m3d_punco1(M3D003) As Integer '(per m3d_nro() primo nodo)
    Public m3d_punco2(M3D003) As Integer '(per m3d_nro() secondo nodo)
    Public m3d_punins(M3D003) As Integer '(per m3d_nro() inserito)
    Public m3d_punrig(M3D003) As Integer '(per m3d_nro() rigidezze)
    Public m3d_pundes(M3D003) As Integer  '(per m3d_nro() nome asta)  (.s.)

    ''' <summary>
    ''' The two extent corners per asta come from the Ingombri file. They are read only for aste
    ''' with a positive name, and all of them are zeroed if that file cannot be read.
    ''' </summary>
    Public m3d_x1_ing(M3D003) As Double, m3d_y1_ing(M3D003) As Double, m3d_z1_ing(M3D003) As Double
    Public m3d_x2_ing(M3D003) As Double, m3d_y2_ing(M3D003) As Double, m3d_z2_ing(M3D003) As Double  'in amb grafico per visualizzaz ingombri? (prog. 18/09/2008)

    '#####################
    'GUSCI
    Public m3d_nrogus As Integer
    Public m3d_nomgus(M3D004) As Integer '(per m3d_nro() nome guscio)
    Public m3d_punspe(M3D004) As Integer '(per m3d_nro() spessore guscio)
    Public m3d_colgus(M3D004) As Integer
    Public m3d_tragus(M3D004) As Integer
    Public m3d_spostZ(M3D004) As Double
    'carr array cond. di carico
    Public m3d_pcogus(3, M3D004) As Integer

    '############################################################
    '################ PARTE OPZIONALE STRUTTURE SOCIALI GRAFICO
    '############################################################

    'esistenti solo nella versione sociale da grafico

    '#####################
    'CONDIZ. DI CARICO
    Public m3d_nrocon As Integer
    ''' <summary>
    ''' Load conditions: the description is a whole file line, the coefficient and type come from
    ''' the following line.
    ''' </summary>
    Public m3d_descon(M3D005) As String
    Public m3d_coecon(M3D005) As Double
    Public m3d_tipcon(M3D005) As String

    '#####################
    'SOLAI
    Public m3d_nrosol As Integer
    Public m3d_nomsol(M3D006) As Integer
    Public m3d_dessol(M3D006) As String

    '#####################
    'ASSOCIAZIONE SOLAI/nodi soggetti a carco strutture sociali
    Public m3d_nrocso As Integer
    ''' <summary>
    ''' Floor/load-condition pairs read from the "carichi solai" section, one file line per entry
    ''' with three integer fields.
    ''' </summary>
    Public m3d_nsocso(M3D012) As Integer
    Public m3d_pcscso(M3D012) As Integer
    Public m3d_pcocso(M3D012) As Integer

    '#####################
    'TRAVI
    Public m3d_trvnro As Integer
    ''' <summary>
    ''' For travata i, m3d_trvppa(i) is its start offset into m3d_conast and m3d_trvnra(i) is how
    ''' many asta names it owns. With counts 3 and 2, the first travata uses slots 0..2 and the
    ''' second uses 3..4.
    ''' </summary>
    Public m3d_trvid(M3D007) As Integer
    Public m3d_trvdes(M3D007) As String
    Public m3d_trvpri(M3D007) As Integer
    Public m3d_trvnra(M3D007) As Integer
    Public m3d_trvppa(M3D007) As Integer

    '#####################
    'PILASTRI
    Public m3d_pilnro As Integer
    ''' <summary>
    ''' Pilastrate use the same offset/count scheme as travate and share the same m3d_conast list.
    ''' Their offsets continue from wherever the running total stood when the [pilastri] chapter was
    ''' read.
    ''' </summary>
    Public m3d_pilid(M3D008) As Integer
    Public m3d_pildes(M3D008) As String
    Public m3d_pilpri(M3D008) As Integer
    Public m3d_pilnra(M3D008) As Integer
    Public m3d_pilppa(M3D008) As Integer

    ''' <summary>
    ''' m3d_connas is the running number of filled m3d_conast slots across both travate and
    ''' pilastrate. m3d_conast holds asta names, not asta indexes.
    ''' </summary>
    Public m3d_connas As Integer
    Public m3d_conast(M3D009) As Integer

    '#####################
    'MACROGUSCI
    Public m3d_mgunro As Integer
    ''' <summary>
    ''' Macrogusci: m3d_mguSUt holds a 3x3 block of numbers per item, read as three lines of three
    ''' values. m3d_mguppg and m3d_mgunrg are the offset and count into the shared m3d_gumnom list,
    ''' which m3d_gumnro counts.
    ''' </summary>
    Public m3d_mguid(M3D010) As Integer
    Public m3d_mgudes(M3D010) As String
    Public m3d_mguSUt(M3D010, 2, 2) As Double
    Public m3d_mgunrg(M3D010) As Integer
    Public m3d_mguppg(M3D010) As Integer

    Public m3d_gumnro As Integer
    Public m3d_gumnom(M3D011) As Integer

    '#####################
    'LIVELLI
    Public m3d_liv_numero As Integer
    Public m3d_liv_quota(M3D013) As Double
    Public m3d_liv_tolleranza(M3D013) As Double
    Public m3d_liv_rigido(M3D013) As Integer
    Public m3d_liv_spostamenti(M3D013) As Integer     'x evitare spostamenti orizzontali

    '#####################
    'DATI SISMICA
    Public m3d_s8_suolo As Char
    Public m3d_s8_ST As Double
    Public m3d_s8_localita As String
    ''' <summary>
    ''' The "(null)" defaults remain when the matching Regione/Provincia/Comune/ZonaSismica record
    ''' is not found in the file.
    ''' </summary>
    Public m3d_s8_Regione As String = "(null)"
    Public m3d_s8_Provincia As String = "(null)"
    Public m3d_s8_Comune As String = "(null)"
    Public m3d_s8_ZonaSismica As String = "(null)"
    Public m3d_s8_StrutturaEsistente As Integer = 0
    Public m3d_s8_latitudine, m3d_s8_longitudine, m3d_s8_VN, m3d_s8_coeffUso As Double
    Public m3d_s8_PVRprogetto As Double
    Public m3d_s8_csi As Double
    Public m3d_s8_PVResercizio As Double
    Public m3d_s8_VR, m3d_s8_TRslv, m3d_s8_SSori As Double
    Public m3d_s8_tipoQ, m3d_s8_tipQ0, m3d_s8_tipoAlfa, m3d_s8_tipoKr As Integer
    Public m3d_s8_duttilita As Integer
    Public m3d_s8_qVer, m3d_s8_qOri, m3d_s8_muphi As Double
    Public m3d_s8_alfU_alf1, m3d_s8_KR, m3d_s8_Kw As Double
    Public m3d_s8_regPianta As Integer
    Public m3d_s8_datiSufficienti As Integer
    Public m3d_s8_ag_progetto As Double
    Public m3d_s8_F0_progetto As Double
    Public m3d_s8_TcStella_progetto As Double
    Public m3d_s8_statica_lambda As Double
    Public m3d_s8_statica_flagSd As Integer
    Public m3d_s8_statica_Sd As Double
    Public m3d_s8_statica_flagT1 As Integer
    Public m3d_s8_statica_T1 As Double
    Public m3d_s8_C1_statica As Double
    Public m3d_s8_H_statica As Double


    '***************************
    '   DATI RELAZIONE SISMICA
    '***************************
    Public m3d_srel_qOrizzontale As Double = -1
    Public m3d_srel_rapportoEsercizioProgetto_Ori As Double = -1
    Public m3d_srel_ag_ProgettoOri As Double = -1
    Public m3d_srel_F_ProgettoOri As Double = -1
    Public m3d_srel_TcStella_ProgettoOri As Double = -1
    '
    Public m3d_srel_Tb_ProgettoOri As Double = -1
    Public m3d_srel_Tc_ProgettoOri As Double = -1
    Public m3d_srel_Td_ProgettoOri As Double = -1
    '
    Public m3d_srel_ag_EsercizioOri As Double = -1
    Public m3d_srel_F_EsercizioOri As Double = -1
    Public m3d_srel_TcStella_EsercizioOri As Double = -1
    '
    Public m3d_srel_Tb_EsercizioOri As Double = -1
    Public m3d_srel_Tc_EsercizioOri As Double = -1
    Public m3d_srel_Td_EsercizioOri As Double = -1
    '
    Public m3d_srel_qVerticale As Double = -1
    Public m3d_srel_rapportoEsercizioProgetto_Vert As Double = -1
    Public m3d_srel_ag_ProgettoVert As Double = -1
    Public m3d_srel_F_ProgettoVert As Double = -1
    Public m3d_srel_TcStella_ProgettoVert As Double = -1
    '
    Public m3d_srel_Tb_ProgettoVert As Double = -1
    Public m3d_srel_Tc_ProgettoVert As Double = -1
    Public m3d_srel_Td_ProgettoVert As Double = -1
    '
    Public m3d_srel_ag_EsercizioVert As Double = -1
    Public m3d_srel_F_EsercizioVert As Double = -1
    Public m3d_srel_TcStella_EsercizioVert As Double = -1
    '
    Public m3d_srel_Tb_EsercizioVert As Double = -1
    Public m3d_srel_Tc_EsercizioVert As Double = -1
    Public m3d_srel_Td_EsercizioVert As Double = -1
    '
    'metodo spettro
    Public m3d_sbn_VitaNominale_Domanda As Integer
    Public m3d_sbn_TR_SLV_Domanda As Double, m3d_sbn_ag_SLV_Domanda As Double, m3d_sbn_S_SLV_Domanda As Double
    Public m3d_sbn_TR_SLD_Domanda As Double, m3d_sbn_ag_SLD_Domanda As Double, m3d_sbn_S_SLD_Domanda As Double
    '
    Public m3d_sbn_VitaNominale_PreIntervento As Integer
    Public m3d_sbn_VerificatoPreIntervento As Integer
    Public m3d_sbn_TR_SLV_PreIntervento As Double, m3d_sbn_ag_SLV_PreIntervento As Double, m3d_sbn_S_SLV_PreIntervento As Double
    Public m3d_sbn_TR_SLD_PreIntervento As Double, m3d_sbn_ag_SLD_PreIntervento As Double, m3d_sbn_S_SLD_PreIntervento As Double
    '
    Public m3d_sbn_VitaNominale_PostIntervento As Integer
    Public m3d_sbn_TR_SLV_PostIntervento As Double, m3d_sbn_ag_SLV_PostIntervento As Double, m3d_sbn_S_SLV_PostIntervento As Double
    Public m3d_sbn_TR_SLD_PostIntervento As Double, m3d_sbn_ag_SLD_PostIntervento As Double, m3d_sbn_S_SLD_PostIntervento As Double
    '


    Public Sub legstr(dirlav As String, Optional ByVal nomfil As String = "struttur.str", Optional ByRef ritorno As Integer = 1, _
                     Optional ByVal visualizzaerrore As Integer = 1, Optional ByVal peranteprima As Integer = 0)

        ' sezio names the section being read. The error message shows it, so a parse failure can
        ' be traced to a section of the file. ritorno ends as 1 on success and 0 when the file is
        ' rejected, too large, or unreadable.
        Dim riga As String, iret As Integer, sezio As String = "inizio"
        Dim i As Integer, j As Integer, ic As Integer, il As Integer, in1 As Integer

        ritorno = 1
        Try

            Using sr As New IO.StreamReader(dirlav & "\" & nomfil)

                riga = sr.ReadLine()
                ' The header check is case-insensitive. For a first line "4.05 release", iret is 6
                ' and Left(riga, 4) gives "4.05", dropping the separator before the word.
                iret = InStr(LCase(riga), "release")
                If iret > 0 Then
                    m3d_release = Trim(Microsoft.VisualBasic.Left(riga, iret - 2))
                    riga = sr.ReadLine()
                    m3d_nco = Valore_(riga, " ")
                Else
                    'caso peranteprima, uso automatico DOL> in ambiente grafico
                    If peranteprima = 1 Then
                        m3d_release = "0.0"
                        m3d_nco = Valore_(riga, " ")
                    Else
                        MsgBox("Rilevata release precedente alla 4.01 :" & Chr(13) & _
                        "occorre aprire e risalvare la struttura dall'AMBIENTE GRAFICO (DOL3D).", MsgBoxStyle.Exclamation, TITOLOMSG)
                        sr.Close()
                        ritorno = 0
                        Exit Sub
                    End If
                End If
                ' Each count is checked against the upper bound of its array before the loop. When
                ' controlloDimMax_ returns 0, the stream is closed, ritorno becomes 0 and nothing
                ' further is read.
                If controlloDimMax_(m3d_nco, UBound(m3d_x), "legstr - " & commentoriga_(riga), visualizzaerrore) = 0 Then sr.Close() : ritorno = 0 : Exit Sub

                sezio = "coordinate"
                ic = 0
                For i = 0 To m3d_nco - 1
                    riga = sr.ReadLine()

                    ' The same riga is handed to three calls in a row. The call order therefore
                    ' has to follow the x, y, z field order of the line.
                    m3d_x(i) = Valore_(riga, " ")
                    m3d_y(i) = Valore_(riga, " ")
                    m3d_z(i) = Valore_(riga, " ")

                    ' Points with any coordinate of 5000 or more in absolute value are still
                    ' stored, but they do not affect the bounding box.
                    If Math.Abs(m3d_x(i)) < 5000 And Math.Abs(m3d_y(i)) < 5000 And Math.Abs(m3d_z(i)) < 5000 Then 'per non tenere conto di nodi ausiliari lasciati fuori (spazio vuoto assi...) (17/09/2010)
                        ' ic acts as a flag here: the first point that passes the filter seeds all
                        ' six bounds, so the later min/max comparisons never start from stale
                        ' values.
                        If ic = 0 Then
                            ic = 1
                            m3d_xmax = m3d_x(i)
                            m3d_ymax = m3d_y(i)
                            m3d_zmax = m3d_z(i)
                            m3d_xmin = m3d_x(i)
                            m3d_ymin = m3d_y(i)
                            m3d_zmin = m3d_z(i)
                        End If
                        If m3d_xmax < m3d_x(i) Then m3d_xmax = m3d_x(i)
                        If m3d_ymax < m3d_y(i) Then m3d_ymax = m3d_y(i)
                        If m3d_zmax < m3d_z(i) Then m3d_zmax = m3d_z(i)
                        If m3d_xmin > m3d_x(i) Then m3d_xmin = m3d_x(i)
                        If m3d_ymin > m3d_y(i) Then m3d_ymin = m3d_y(i)
                        If m3d_zmin > m3d_z(i) Then m3d_zmin = m3d_z(i)
                    End If
                Next i

                sezio = "nodi"

                riga = sr.ReadLine
                m3d_nronod = Valore_(riga, " ")
                If controlloDimMax_(m3d_nronod, UBound(m3d_punnod), "legstr - " & commentoriga_(riga), visualizzaerrore) = 0 Then sr.Close() : ritorno = 0 : Exit Sub

                For i = 0 To m3d_nronod - 1
                    riga = sr.ReadLine
                    With Me
                        ' Each node takes two lines. Both reads must happen for every node, or
                        ' every later section would start on the wrong line.
                        m3d_punnod(i) = Valore_(riga, " ")
                        m3d_tipnod(i) = Valore_(riga, " ")
                        m3d_colnod(i) = Valore_(riga, " ")

                        riga = sr.ReadLine
                        m3d_nomnod(i) = Valore_(riga, " ")
                        m3d_vinnod(i) = Valore_(riga, " ")
                        m3d_pundeN(i) = Val(Valore_(riga, " "))
                    End With
                Next i


                sezio = "aste"


                riga = sr.ReadLine
                m3d_nroast = Valore_(riga, " ")
                If controlloDimMax_(m3d_nroast, UBound(m3d_punco1), "legstr - " & commentoriga_(riga), visualizzaerrore) = 0 Then sr.Close() : ritorno = 0 : Exit Sub

                ' ic is reused as the count of named aste seen so far, and it feeds m3d_posast
                ' below.
                ic = 0
                For i = 0 To m3d_nroast - 1

                    riga = sr.ReadLine
                    With Me
                        ' Each asta also takes two lines: ends, line and colour first, then name,
                        ' section, secondary constraints, orientation, insertion, stiffness and
                        ' the last field.
                        m3d_punco1(i) = Valore_(riga, " ")
                        m3d_punco2(i) = Valore_(riga, " ")
                        m3d_linast(i) = Valore_(riga, " ")
                        m3d_colast(i) = Valore_(riga, " ")

                        riga = sr.ReadLine
                        m3d_nomast(i) = Valore_(riga, " ")
                        m3d_punsez(i) = Valore_(riga, " ")

                        m3d_punsvi(i) = Valore_(riga, " ")
                        m3d_punori(i) = Valore_(riga, " ")
                        m3d_punins(i) = Valore_(riga, " ")
                        m3d_punrig(i) = Valore_(riga, " ")
                        m3d_pundes(i) = Val(Valore_(riga, " "))
                    End With

                    ' Aste with name 0 or less get no position, so m3d_posast numbers only the
                    ' named aste, consecutively from 0.
                    If m3d_nomast(i) > 0 Then 'caso aggiunto 29/05/2012
                        ic = ic + 1
                        m3d_posast(i) = ic - 1 'm3d_nro
                    End If

                Next i


                ' Val of "0.0" is 0, so files read in preview mode stop here with ritorno still 1.
                ' The extents and spectrum files are not read in that case.
                If Val(m3d_release) = 0 Then sr.Close() : Exit Sub



                sezio = "gusci"

                riga = sr.ReadLine
                m3d_nrogus = Valore_(riga, " ")
                If controlloDimMax_(m3d_nrogus, UBound(m3d_tragus), "legstr - " & commentoriga_(riga), visualizzaerrore) = 0 Then sr.Close() : ritorno = 0 : Exit Sub

                For i = 0 To m3d_nrogus - 1

                    riga = sr.ReadLine
                    With Me
                        ' The four vertex coordinate indexes of the shell come first, then a
                        ' second line with the remaining shell fields.
                        m3d_pcogus(0, i) = Valore_(riga, " ")
                        m3d_pcogus(1, i) = Valore_(riga, " ")
                        m3d_pcogus(2, i) = Valore_(riga, " ")
                        m3d_pcogus(3, i) = Valore_(riga, " ")

                        riga = sr.ReadLine
                        m3d_tragus(i) = Valore_(riga, " ")
                        m3d_nomgus(i) = Valore_(riga, " ")
                        m3d_punspe(i) = Valore_(riga, " ")
                        m3d_spostZ(i) = Valore_(riga, " ")

                        m3d_colgus(i) = Valore_(riga, " ")
                    End With
                Next i


                sezio = "carichi nodi"

                ' Sections that are not stored still have to be consumed. Their first line gives
                ' how many lines follow, and those lines are read and discarded so the next
                ' section starts in the right place.
                riga = sr.ReadLine
                il = Valore_(riga, " ")
                For i = 0 To il - 1
                    riga = sr.ReadLine
                Next i


                sezio = "carichi aste"

                riga = sr.ReadLine
                in1 = Valore_(riga, " ")
                For i = 0 To in1 - 1
                    riga = sr.ReadLine
                Next i


                sezio = "carichi gusci"

                riga = sr.ReadLine
                in1 = Valore_(riga, " ")
                For i = 0 To in1 - 1
                    riga = sr.ReadLine
                Next i


                sezio = "condizioni di carico"

                riga = sr.ReadLine
                m3d_nrocon = Valore_(riga, " ")
                If controlloDimMax_(m3d_nrocon, UBound(m3d_coecon), "legstr - " & commentoriga_(riga), visualizzaerrore) = 0 Then sr.Close() : ritorno = 0 : Exit Sub

                ' A condition takes two lines. The first is kept whole as the description. The
                ' second gives the coefficient, then a field read into in1 and not kept, then the
                ' type.
                For i = 0 To m3d_nrocon - 1
                    m3d_descon(i) = sr.ReadLine
                    riga = sr.ReadLine
                    m3d_coecon(i) = Valore_(riga, " ")
                    in1 = Valore_(riga, " ")    'bloc.(i)
                    m3d_tipcon(i) = Trim(Valore_(riga, " "))
                Next i

                sezio = "pesi aste"

                riga = sr.ReadLine
                in1 = Valore_(riga, " ")
                For i = 0 To in1 - 1
                    riga = sr.ReadLine
                Next i


                sezio = "pesi gusci"

                riga = sr.ReadLine
                in1 = Valore_(riga, " ")
                For i = 0 To in1 - 1
                    riga = sr.ReadLine
                Next i


                sezio = "carichi sismici X"

                riga = sr.ReadLine
                in1 = Valore_(riga, " ")
                For i = 0 To in1 - 1
                    riga = sr.ReadLine
                Next i


                sezio = "carichi sismici Y"

                riga = sr.ReadLine
                in1 = Valore_(riga, " ")
                For i = 0 To in1 - 1
                    riga = sr.ReadLine
                Next i


                sezio = "Torcente addizionale"

                riga = sr.ReadLine
                in1 = Valore_(riga, " ")
                For i = 0 To in1 - 1
                    riga = sr.ReadLine
                Next i

                sezio = "varie sismica DM96"

                ' This section has a fixed length of six lines with no count line, so exactly six
                ' reads keep the position right.
                riga = sr.ReadLine
                riga = sr.ReadLine
                riga = sr.ReadLine
                riga = sr.ReadLine
                riga = sr.ReadLine
                riga = sr.ReadLine

                sezio = "aree di carico"

                riga = sr.ReadLine
                in1 = Valore_(riga, " ")
                For i = 0 To in1 - 1
                    riga = sr.ReadLine
                Next i


                sezio = "vertici aree di carico"

                riga = sr.ReadLine
                in1 = Valore_(riga, " ")
                For i = 0 To in1 - 1
                    riga = sr.ReadLine
                Next i


                sezio = "solai"

                riga = sr.ReadLine
                m3d_nrosol = Valore_(riga, " ")
                If controlloDimMax_(m3d_nrosol, UBound(m3d_nomsol), "legstr - " & commentoriga_(riga), visualizzaerrore) = 0 Then sr.Close() : ritorno = 0 : Exit Sub

                ' Each floor takes three lines: name, description, and a third line that is read
                ' and not stored.
                For i = 0 To m3d_nrosol - 1
                    riga = sr.ReadLine
                    m3d_nomsol(i) = Valore_(riga, " ")
                    m3d_dessol(i) = sr.ReadLine
                    riga = sr.ReadLine
                Next i


                sezio = "vertici solai"

                riga = sr.ReadLine
                in1 = Valore_(riga, " ")
                For i = 0 To in1 - 1
                    riga = sr.ReadLine
                Next i


                sezio = "aste escluse dai solai"

                riga = sr.ReadLine
                in1 = Valore_(riga, " ")
                For i = 0 To in1 - 1
                    riga = sr.ReadLine
                Next i


                sezio = "carichi solai"

                riga = sr.ReadLine
                m3d_nrocso = Valore_(riga, " ")
                If controlloDimMax_(m3d_nrocso, UBound(m3d_nsocso), "legstr - " & commentoriga_(riga), visualizzaerrore) = 0 Then sr.Close() : ritorno = 0 : Exit Sub

                For i = 0 To m3d_nrocso - 1
                    riga = sr.ReadLine
                    m3d_nsocso(i) = Valore_(riga, " ")
                    m3d_pcscso(i) = Valore_(riga, " ")
                    m3d_pcocso(i) = Valore_(riga, " ")
                Next i


                ' The chapter counters are reset before the tagged chapters. m3d_connas and
                ' m3d_gumnro are running totals that each chapter adds to, so leftovers from an
                ' earlier load would shift every offset.
                m3d_trvnro = 0
                m3d_pilnro = 0
                m3d_connas = 0
                m3d_gumnro = 0

                riga = sr.ReadLine
                ' The end of the file ends this loop, since ReadLine returns Nothing there. Lines
                ' that match no tag are skipped, and every branch leaves riga on its last consumed
                ' line so the read at the bottom of the loop fetches a fresh line.
                Do While riga IsNot Nothing
                    sezio = "lettura per capitolo"
                    If InStr(riga, "[travi]") > 0 Then

                        sezio = "dati travi"
                        ' The chapter header line itself carries the count, read from the same
                        ' line that holds the tag.
                        m3d_trvnro = Valore_(riga, " ")
                        For i = 0 To m3d_trvnro - 1
                            riga = sr.ReadLine
                            m3d_trvid(i) = Valore_(riga, " ")
                            m3d_trvdes(i) = Valore_(riga, " ")
                            ' Val is applied to whatever remains of the line after the id and
                            ' description have been read.
                            m3d_trvpri(i) = Val(riga)
                            riga = sr.ReadLine
                            m3d_trvnra(i) = Valore_(riga, " ") 'bloc.(i)
                            ' The offset is taken before this trave's names are appended. With
                            ' m3d_connas at 4 and three names, this trave owns m3d_conast slots
                            ' 4..6 and the total becomes 7.
                            m3d_trvppa(i) = m3d_connas

                            For j = 0 To m3d_trvnra(i) - 1
                                m3d_connas = m3d_connas + 1
                                riga = sr.ReadLine
                                m3d_conast(m3d_connas - 1) = Valore_(riga, " ")
                            Next j

                            ' Five trailing lines per trave are skipped. Travate must read exactly
                            ' this many lines for the next trave to start on its own first line.
                            riga = sr.ReadLine
                            riga = sr.ReadLine
                            riga = sr.ReadLine
                            riga = sr.ReadLine
                            riga = sr.ReadLine
                        Next i

                    ElseIf InStr(riga, "[pilastri]") > 0 Then

                        sezio = "dati pilastri"
                        m3d_pilnro = Valore_(riga, " ")
                        For i = 0 To m3d_pilnro - 1
                            riga = sr.ReadLine
                            m3d_pilid(i) = Valore_(riga, " ")
                            m3d_pildes(i) = Valore_(riga, " ")
                            m3d_pilpri(i) = Val(riga)
                            riga = sr.ReadLine
                            m3d_pilnra(i) = Valore_(riga, " ") 'bloc.(i)
                            ' Pilastrate append to the same m3d_conast list, so their offsets
                            ' start after any names already added by a previous [travi] chapter.
                            m3d_pilppa(i) = m3d_connas

                            For j = 0 To m3d_pilnra(i) - 1 'pp=conast
                                m3d_connas = m3d_connas + 1
                                riga = sr.ReadLine
                                m3d_conast(m3d_connas - 1) = Valore_(riga, " ")
                            Next j

                            ' Pilastrate skip two trailing lines each, where travate skip five.
                            riga = sr.ReadLine
                            riga = sr.ReadLine
                        Next i


                    ElseIf InStr(riga, "[macrogusci]") > 0 Then

                        sezio = "dati macrogusci"
                        m3d_mgunro = Valore_(riga, " ")
                        For i = 0 To m3d_mgunro - 1
                            riga = sr.ReadLine
                            m3d_mguid(i) = Valore_(riga, " ")
                            ' The description is whatever is left of the id line once the id has
                            ' been read, trimmed.
                            m3d_mgudes(i) = Trim(riga)
                            For j = 0 To 2
                                riga = sr.ReadLine
                                m3d_mguSUt(i, j, 0) = Valore_(riga, " ")
                                m3d_mguSUt(i, j, 1) = Valore_(riga, " ")
                                m3d_mguSUt(i, j, 2) = Valore_(riga, " ")
                            Next j
                            riga = sr.ReadLine
                            m3d_mgunrg(i) = Valore_(riga, " ") 'bloc macro
                            ' The offset into m3d_gumnom is taken before this macroguscio's shell
                            ' names are appended. This is the same scheme the travate and
                            ' pilastrate use with m3d_conast.
                            m3d_mguppg(i) = m3d_gumnro
                            For j = 0 To m3d_mgunrg(i) - 1
                                m3d_gumnro = m3d_gumnro + 1
                                riga = sr.ReadLine
                                m3d_gumnom(m3d_gumnro - 1) = Valore_(riga, " ")
                            Next j
                        Next i

                    ElseIf InStr(stringaSenzaSpazi_(riga, 0), "[livelli]") > 0 Then

                        sezio = "dati livelli"
                        m3d_liv_numero = Valore_(riga, " ")
                        For i = 0 To m3d_liv_numero - 1
                            riga = sr.ReadLine
                            m3d_liv_quota(i) = Valore_(riga, " ")
                            m3d_liv_tolleranza(i) = Valore_(riga, " ")
                            m3d_liv_rigido(i) = Valore_(riga, " ")
                            m3d_liv_spostamenti(i) = Valore_(riga, " ")
                        Next i

                    ElseIf InStr(stringaSenzaSpazi_(riga, 0), "[ntc2018_dati_sismica]") > 0 Then

                        sezio = "dati nrc2018"
                        ' The header line of this chapter holds the soil value and ST. After it
                        ' comes a fixed sequence of lines, and each assignment here depends on its
                        ' position within that sequence.
                        m3d_s8_suolo = Valore_(riga, " ")
                        m3d_s8_ST = Valore_(riga, " ")
                        riga = sr.ReadLine()
                        m3d_s8_localita = Trim(riga)
                        riga = sr.ReadLine()
                        m3d_s8_latitudine = Valore_(riga, " ")
                        m3d_s8_longitudine = Valore_(riga, " ")
                        riga = sr.ReadLine()
                        m3d_s8_VN = Valore_(riga, " ")
                        m3d_s8_coeffUso = Valore_(riga, " ")
                        m3d_s8_PVRprogetto = Valore_(riga, " ")
                        m3d_s8_csi = Valore_(riga, " ")
                        m3d_s8_PVResercizio = Valore_(riga, " ")
                        'ver 14.00
                        riga = sr.ReadLine()
                        m3d_s8_VR = Valore_(riga, " ")
                        m3d_s8_TRslv = Valore_(riga, " ")
                        m3d_s8_SSori = Valore_(riga, " ")
                        '
                        riga = sr.ReadLine()
                        m3d_s8_tipoQ = Valore_(riga, " ")
                        m3d_s8_tipQ0 = Valore_(riga, " ")
                        m3d_s8_tipoAlfa = Valore_(riga, " ")
                        m3d_s8_tipoKr = Valore_(riga, " ")
                        m3d_s8_duttilita = Valore_(riga, " ")
                        riga = sr.ReadLine()
                        m3d_s8_qVer = Valore_(riga, " ")
                        m3d_s8_qOri = Valore_(riga, " ")
                        m3d_s8_alfU_alf1 = Valore_(riga, " ")
                        m3d_s8_KR = Valore_(riga, " ")
                        riga = sr.ReadLine()
                        m3d_s8_Kw = Valore_(riga, " ")
                        m3d_s8_regPianta = Valore_(riga, " ")
                        riga = sr.ReadLine()
                        m3d_s8_datiSufficienti = Valore_(riga, " ")
                        riga = sr.ReadLine()
                        m3d_s8_ag_progetto = Valore_(riga, " ")
                        m3d_s8_F0_progetto = Valore_(riga, " ")
                        m3d_s8_TcStella_progetto = Valore_(riga, " ")
                        riga = sr.ReadLine()
                        m3d_s8_statica_lambda = Valore_(riga, " ")
                        riga = sr.ReadLine()
                        m3d_s8_statica_flagSd = Valore_(riga, " ")
                        m3d_s8_statica_flagT1 = Valore_(riga, " ")
                        riga = sr.ReadLine()
                        m3d_s8_statica_Sd = Valore_(riga, " ")
                        m3d_s8_statica_T1 = Valore_(riga, " ")
                        riga = sr.ReadLine()
                        m3d_s8_C1_statica = Valore_(riga, " ")
                        m3d_s8_H_statica = Valore_(riga, " ")
                        '
                        '######## gestione valori facoltativi 
                        'scritti a partire dalla ver 14.15 (16/05/2018)
                    ElseIf InStr(stringaSenzaSpazi_(riga, 0), LCase("[VitaNominale_Domanda]")) > 0 Then
                        m3d_sbn_VitaNominale_Domanda = Valore_(riga, " ")
                    ElseIf InStr(stringaSenzaSpazi_(riga, 0), LCase("[TR_SLV_Domanda]")) > 0 Then
                        m3d_sbn_TR_SLV_Domanda = Valore_(riga, " ")
                    ElseIf InStr(stringaSenzaSpazi_(riga, 0), LCase("[ag_SLV_Domanda]")) > 0 Then
                        m3d_sbn_ag_SLV_Domanda = Valore_(riga, " ")
                    ElseIf InStr(stringaSenzaSpazi_(riga, 0), LCase("[S_SLV_Domanda]")) > 0 Then
                        m3d_sbn_S_SLV_Domanda = Valore_(riga, " ")
                        '
                    ElseIf InStr(stringaSenzaSpazi_(riga, 0), LCase("[TR_SLD_Domanda]")) > 0 Then
                        m3d_sbn_TR_SLD_Domanda = Valore_(riga, " ")
                    ElseIf InStr(stringaSenzaSpazi_(riga, 0), LCase("[ag_SLD_Domanda]")) > 0 Then
                        m3d_sbn_ag_SLD_Domanda = Valore_(riga, " ")
                    ElseIf InStr(stringaSenzaSpazi_(riga, 0), LCase("[S_SLD_Domanda]")) > 0 Then
                        m3d_sbn_S_SLD_Domanda = Valore_(riga, " ")
                    ElseIf InStr(stringaSenzaSpazi_(riga, 0), LCase("[VitaNominale_PreIntervento]")) > 0 Then
                        m3d_sbn_VitaNominale_PreIntervento = Valore_(riga, " ")
                    ElseIf InStr(stringaSenzaSpazi_(riga, 0), LCase("[VerificatoPreIntervento]")) > 0 Then
                        m3d_sbn_VerificatoPreIntervento = Valore_(riga, " ")
                    ElseIf InStr(stringaSenzaSpazi_(riga, 0), LCase("[TR_SLV_PreIntervento]")) > 0 Then
                        m3d_sbn_TR_SLV_PreIntervento = Valore_(riga, " ")
                    ElseIf InStr(stringaSenzaSpazi_(riga, 0), LCase("[ag_SLV_PreIntervento]")) > 0 Then
                        m3d_sbn_ag_SLV_PreIntervento = Valore_(riga, " ")
                    ElseIf InStr(stringaSenzaSpazi_(riga, 0), LCase("[S_SLV_PreIntervento]")) > 0 Then
                        m3d_sbn_S_SLV_PreIntervento = Valore_(riga, " ")
                    ElseIf InStr(stringaSenzaSpazi_(riga, 0), LCase("[TR_SLD_PreIntervento]")) > 0 Then
                        m3d_sbn_TR_SLD_PreIntervento = Valore_(riga, " ")
                    ElseIf InStr(stringaSenzaSpazi_(riga, 0), LCase("[ag_SLD_PreIntervento]")) > 0 Then
                        m3d_sbn_ag_SLD_PreIntervento = Valore_(riga, " ")
                    ElseIf InStr(stringaSenzaSpazi_(riga, 0), LCase("[S_SLD_PreIntervento]")) > 0 Then
                        m3d_sbn_S_SLD_PreIntervento = Valore_(riga, " ")
                        '
                    ElseIf InStr(stringaSenzaSpazi_(riga, 0), LCase("[VitaNominale_PostIntervento]")) > 0 Then
                        m3d_sbn_VitaNominale_PostIntervento = Valore_(riga, " ")
                    ElseIf InStr(stringaSenzaSpazi_(riga, 0), LCase("[TR_SLV_PostIntervento]")) > 0 Then
                        m3d_sbn_TR_SLV_PostIntervento = Valore_(riga, " ")
                    ElseIf InStr(stringaSenzaSpazi_(riga, 0), LCase("[ag_SLV_PostIntervento]")) > 0 Then
                        m3d_sbn_ag_SLV_PostIntervento = Valore_(riga, " ")
                    ElseIf InStr(stringaSenzaSpazi_(riga, 0), LCase("[S_SLV_PostIntervento]")) > 0 Then
                        m3d_sbn_S_SLV_PostIntervento = Valore_(riga, " ")
                    ElseIf InStr(stringaSenzaSpazi_(riga, 0), LCase("[TR_SLD_PostIntervento]")) > 0 Then
                        m3d_sbn_TR_SLD_PostIntervento = Valore_(riga, " ")
                    ElseIf InStr(stringaSenzaSpazi_(riga, 0), LCase("[ag_SLD_PostIntervento]")) > 0 Then
                        m3d_sbn_ag_SLD_PostIntervento = Valore_(riga, " ")
                    ElseIf InStr(stringaSenzaSpazi_(riga, 0), LCase("[S_SLD_PostIntervento]")) > 0 Then
                        m3d_sbn_S_SLD_PostIntervento = Valore_(riga, " ")
                        '
                    ElseIf recordfiledatAssegna_(riga, m3d_s8_Regione, "Regione") = 1 Then
                    ElseIf recordfiledatAssegna_(riga, m3d_s8_Provincia, "Provincia") = 1 Then
                    ElseIf recordfiledatAssegna_(riga, m3d_s8_Comune, "Comune") = 1 Then
                    ElseIf recordfiledatAssegna_(riga, m3d_s8_ZonaSismica, "ZonaSismica") = 1 Then
                    ElseIf recordfiledatAssegna_(riga, m3d_s8_StrutturaEsistente, "StrutturaEsistente") = 1 Then
                    ElseIf recordfiledatAssegna_(riga, m3d_s8_muphi, "Dutt_muphi") = 1 Then
                    End If

                    ' This read advances past the header or record just handled. A chapter branch
                    ' has already consumed its body lines.
                    riga = sr.ReadLine
                Loop

                sr.Close()
                ' Leaving the Try here skips the Catch. The reading of the two side files below
                ' then starts.
                Exit Try
            End Using

        Catch ex As Exception

            ' Any exception during parsing lands here. This includes a missing file or a malformed
            ' value, and the section in sezio is added to the message. The sub always ends with
            ' ritorno 0, whether or not the message is shown.
            If visualizzaerrore = 1 Then
                MsgBox("Errore in lettura del file " & UCase(nomfil) & Chr(13) & sezio _
             & Chr(13) & "Try: " & ex.Message, MsgBoxStyle.Exclamation, TITOLOMSG)
            End If
            ritorno = 0
            Exit Sub
        End Try


        Try

            ' The extents file has two lines per asta with a positive name, in asta order. This is
            ' the same filter used for m3d_posast.
            Using sr As New IO.StreamReader(dirlav & "\Ingombri")

                For i = 0 To m3d_nroast - 1
                    If m3d_nomast(i) > 0 Then
                        riga = sr.ReadLine
                        m3d_x1_ing(i) = Valore_(riga, " ")
                        m3d_y1_ing(i) = Valore_(riga, " ")
                        m3d_z1_ing(i) = Valore_(riga, " ")
                        riga = sr.ReadLine
                        m3d_x2_ing(i) = Valore_(riga, " ")
                        m3d_y2_ing(i) = Valore_(riga, " ")
                        m3d_z2_ing(i) = Valore_(riga, " ")
                    End If
                Next i
                sr.Close()
                Exit Try
            End Using

        Catch ex As Exception

            ' On any failure, including a missing file or a failure partway through, every extent
            ' of every asta is reset to zero. This way no partly read values are left behind.
            For i = 0 To m3d_nroast - 1
                m3d_x1_ing(i) = 0
                m3d_y1_ing(i) = 0
                m3d_z1_ing(i) = 0
                m3d_x2_ing(i) = 0
                m3d_y2_ing(i) = 0
                m3d_z2_ing(i) = 0
            Next i

        End Try

        Try
            ' The spectrum report file is optional. A missing file falls into the empty Catch and
            ' leaves the -1 markers as they are.
            Using sr As New IO.StreamReader(dirlav & "\c3_spettri_rel.tmp")
                riga = sr.ReadLine
                Do While riga IsNot Nothing
                    ' As in the structure file, storage happens inside recordfiledatAssegna_. The
                    ' chain only picks the first record name that matches the line.
                    If recordfiledatAssegna_(riga, m3d_srel_qOrizzontale, "qOrizzontale") = 1 Then
                    ElseIf recordfiledatAssegna_(riga, m3d_srel_rapportoEsercizioProgetto_Ori, "rapportoEsercizioProgetto_Ori") = 1 Then
                    ElseIf recordfiledatAssegna_(riga, m3d_srel_ag_ProgettoOri, "ag_ProgettoOri") = 1 Then
                    ElseIf recordfiledatAssegna_(riga, m3d_srel_F_ProgettoOri, "F_ProgettoOri") = 1 Then
                    ElseIf recordfiledatAssegna_(riga, m3d_srel_TcStella_ProgettoOri, "Tc*_ProgettoOri") = 1 Then
                        '
                    ElseIf recordfiledatAssegna_(riga, m3d_srel_Tb_ProgettoOri, "Tb_ProgettoOri") = 1 Then
                    ElseIf recordfiledatAssegna_(riga, m3d_srel_Tc_ProgettoOri, "Tc_ProgettoOri") = 1 Then
                    ElseIf recordfiledatAssegna_(riga, m3d_srel_Td_ProgettoOri, "Td_ProgettoOri") = 1 Then
                        '
                    ElseIf recordfiledatAssegna_(riga, m3d_srel_ag_EsercizioOri, "ag_EsercizioOri") = 1 Then
                    ElseIf recordfiledatAssegna_(riga, m3d_srel_F_EsercizioOri, "F_EsercizioOri") = 1 Then
                    ElseIf recordfiledatAssegna_(riga, m3d_srel_TcStella_EsercizioOri, "Tc*_EsercizioOri") = 1 Then
                        '
                    ElseIf recordfiledatAssegna_(riga, m3d_srel_Tb_EsercizioOri, "Tb_EsercizioOri") = 1 Then
                    ElseIf recordfiledatAssegna_(riga, m3d_srel_Tc_EsercizioOri, "Tc_EsercizioOri") = 1 Then
                    ElseIf recordfiledatAssegna_(riga, m3d_srel_Td_EsercizioOri, "Td_EsercizioOri") = 1 Then
                        '
                    ElseIf recordfiledatAssegna_(riga, m3d_srel_qVerticale, "qVerticale") = 1 Then
                    ElseIf recordfiledatAssegna_(riga, m3d_srel_rapportoEsercizioProgetto_Vert, "rapportoEsercizioProgetto_Vert") = 1 Then
                    ElseIf recordfiledatAssegna_(riga, m3d_srel_ag_ProgettoVert, "ag_ProgettoVert") = 1 Then
                    ElseIf recordfiledatAssegna_(riga, m3d_srel_F_ProgettoVert, "F_ProgettoVert") = 1 Then
                    ElseIf recordfiledatAssegna_(riga, m3d_srel_TcStella_ProgettoVert, "Tc*_ProgettoVert") = 1 Then
                        '
                    ElseIf recordfiledatAssegna_(riga, m3d_srel_Tb_ProgettoVert, "Tb_ProgettoVert") = 1 Then
                    ElseIf recordfiledatAssegna_(riga, m3d_srel_Tc_ProgettoVert, "Tc_ProgettoVert") = 1 Then
                    ElseIf recordfiledatAssegna_(riga, m3d_srel_Td_ProgettoVert, "Td_ProgettoVert") = 1 Then
                        '
                    ElseIf recordfiledatAssegna_(riga, m3d_srel_ag_EsercizioVert, "ag_EsercizioVert") = 1 Then
                    ElseIf recordfiledatAssegna_(riga, m3d_srel_F_EsercizioVert, "F_EsercizioVert") = 1 Then
                    ElseIf recordfiledatAssegna_(riga, m3d_srel_TcStella_EsercizioVert, "Tc*_EsercizioVert") = 1 Then
                        '
                    ElseIf recordfiledatAssegna_(riga, m3d_srel_Tb_EsercizioVert, "Tb_EsercizioVert") = 1 Then
                    ElseIf recordfiledatAssegna_(riga, m3d_srel_Tc_EsercizioVert, "Tc_EsercizioVert") = 1 Then
                    ElseIf recordfiledatAssegna_(riga, m3d_srel_Td_EsercizioVert, "Td_EsercizioVert") = 1 Then
                        '
                    End If
                    ' The loop runs to the end of the file, and lines that match no name are
                    ' ignored.
                    riga = sr.ReadLine
                Loop
                sr.Close()
            End Using
        Catch ex As Exception
            'non esiste il file
        End Try

    End Sub

    ''' <summary>
    ''' Returns 1 if some loaded node has this name, else 0, using a linear scan over m3d_nomnod.
    ''' Names below 1 are rejected with 0 without searching.
    ''' </summary>
    Public Function nodo_nomeesistente_(nomnodo As Integer) _
        As Integer
        Dim i As Integer

        If nomnodo < 1 Then
            nodo_nomeesistente_ = 0
            Exit Function
        End If

        For i = 0 To m3d_nronod - 1
            If m3d_nomnod(i) = nomnodo Then
                nodo_nomeesistente_ = 1
                Exit Function
            End If
        Next i


        nodo_nomeesistente_ = 0


    End Function

    ''' <summary>
    ''' Returns the index of the first node with this name, or -1 if there is none. There is no
    ''' check for names below 1, so name 0 matches any node stored with name 0.
    ''' </summary>
    Public Function punNodoDaNome_(nomnod As Integer) _
        As Integer
        Dim i As Integer

        For i = 0 To m3d_nronod - 1
            If nomnod = m3d_nomnod(i) Then
                punNodoDaNome_ = i
                Exit Function
            End If
        Next i


        punNodoDaNome_ = -1


    End Function

    ''' <summary>
    ''' Maps a coordinate index to the index of the first node that uses it. On a miss it returns 0
    ''' with ritorno set to 0. Since 0 is also a valid node index, callers must test ritorno rather
    ''' than the result.
    ''' </summary>
    Public Function PunNodoDaPunCor_(PunCor As Integer, Optional ByRef ritorno As Integer = 1) _
        As Integer
        Dim i As Integer


        ritorno = 1
        For i = 0 To m3d_nronod - 1
            If PunCor = m3d_punnod(i) Then
                PunNodoDaPunCor_ = i
                Exit Function
            End If
        Next i


        ritorno = 0
        PunNodoDaPunCor_ = 0

    End Function

    Public Function nomeNodoDaPunCor_(PunCor As Integer, Optional ByRef ritorno As Integer = 1) _
        As Integer

        ' The lookup result is used as a subscript without checking. When the coordinate is not
        ' found, this returns node 0's name and ritorno is 0.
        nomeNodoDaPunCor_ = m3d_nomnod(PunNodoDaPunCor_(PunCor, ritorno))

    End Function

    ''' <summary>
    ''' Gets the name of the node whose coordinate index equals the asta's first end, or -1 when no
    ''' node uses that coordinate. punast must be a valid asta index.
    ''' </summary>
    Public Function asta_nomeprimonodo_da_punast_(punast As Integer) _
        As Integer
        Dim i As Integer

        For i = 0 To m3d_nronod - 1
            If m3d_punnod(i) = m3d_punco1(punast) Then
                asta_nomeprimonodo_da_punast_ = m3d_nomnod(i)
                Exit Function
            End If
        Next i

        'errore !
        asta_nomeprimonodo_da_punast_ = -1 'errore !!! 

    End Function

    Public Function asta_nomeprimonodo_da_nome_(nomeasta As Integer) _
        As Integer

        If nomeasta < 1 Then
            asta_nomeprimonodo_da_nome_ = -1
            Exit Function
        End If

        ' The name must belong to a loaded asta, because the index from punAstaDaNome_ is passed
        ' on unchecked as a subscript.
        asta_nomeprimonodo_da_nome_ = asta_nomeprimonodo_da_punast_(punAstaDaNome_(nomeasta))

    End Function

    ''' <summary>
    ''' Same as the first-node lookup but using the second end, m3d_punco2. Returns -1 when no node
    ''' sits on that coordinate.
    ''' </summary>
    Public Function asta_nomesecondonodo_da_punast_(punast As Integer) _
    As Integer
        Dim i As Integer

        For i = 0 To m3d_nronod - 1
            If m3d_punnod(i) = m3d_punco2(punast) Then
                asta_nomesecondonodo_da_punast_ = m3d_nomnod(i)
                Exit Function
            End If
        Next i

        'errore !
        asta_nomesecondonodo_da_punast_ = -1 'errore !!! 

    End Function

    Public Function asta_nomesecondonodo_da_nome_(nomeasta As Integer) _
        As Integer

        If nomeasta < 1 Then
            asta_nomesecondonodo_da_nome_ = -1
            Exit Function
        End If

        ' As with the first node, the asta name must exist so that a valid index reaches the
        ' lookup.
        asta_nomesecondonodo_da_nome_ = asta_nomesecondonodo_da_punast_(punAstaDaNome_(nomeasta))

    End Function

    ''' <summary>
    ''' Returns 1 if some loaded asta has this name, else 0. Names below 1 return 0 at once,
    ''' matching legstr, which treats only positive names as real aste.
    ''' </summary>
    Public Function asta_nomeesistente_(nomast As Integer) _
        As Integer
        Dim i As Integer

        If nomast < 1 Then
            asta_nomeesistente_ = 0
            Exit Function
        End If

        For i = 0 To m3d_nroast - 1
            If m3d_nomast(i) = nomast Then
                asta_nomeesistente_ = 1
                Exit Function
            End If
        Next i


        asta_nomeesistente_ = 0


    End Function

    Public Function astaInclinazione_(punast As Integer) As Double
        Dim g(2) As Double

        ' The direction vector runs from the first end to the second. Swapping the ends reverses
        ' the vector passed to inclinazione_vettore_.
        VettoriSpazio_cond.vettore_da_segmento(m3d_x(m3d_punco1(punast)), m3d_y(m3d_punco1(punast)), m3d_z(m3d_punco1(punast)), _
        m3d_x(m3d_punco2(punast)), m3d_y(m3d_punco2(punast)), m3d_z(m3d_punco2(punast)), g)

        astaInclinazione_ = VettoriSpazio_cond.inclinazione_vettore_(g)

    End Function

    Public Function astaLunghezza_(punast As Integer) As Double

        ' This is the straight-line distance between the two ends. For ends (0,0,0) and (3,4,0) it
        ' gives 5.
        astaLunghezza_ = Math.Sqrt((m3d_x(m3d_punco1(punast)) - m3d_x(m3d_punco2(punast))) ^ 2 + _
                    (m3d_y(m3d_punco1(punast)) - m3d_y(m3d_punco2(punast))) ^ 2 + _
                    (m3d_z(m3d_punco1(punast)) - m3d_z(m3d_punco2(punast))) ^ 2)
    End Function

    Public Function astaProiezioneXY_(punast As Integer) As Double

        ' The z difference is dropped, giving the plan length. For ends (0,0,0) and (3,4,12) the
        ' full length is 13 but this returns 5.
        astaProiezioneXY_ = Math.Sqrt((m3d_x(m3d_punco1(punast)) - m3d_x(m3d_punco2(punast))) ^ 2 + _
                    (m3d_y(m3d_punco1(punast)) - m3d_y(m3d_punco2(punast))) ^ 2)
    End Function

    Public Function astaVerticale_(punast As Integer) As Integer
        ' The end coordinates are copied into arrays because cad3d_astaVerticale_ takes point
        ' arrays rather than separate values.
        Dim p1(2), p2(2) As Double
        p1(0) = m3d_x(m3d_punco1(punast))
        p1(1) = m3d_y(m3d_punco1(punast))
        p1(2) = m3d_z(m3d_punco1(punast))
        p2(0) = m3d_x(m3d_punco2(punast))
        p2(1) = m3d_y(m3d_punco2(punast))
        p2(2) = m3d_z(m3d_punco2(punast))

        astaVerticale_ = VettoriSpazio_cond.cad3d_astaVerticale_(p1, p2)

    End Function

    ''' <summary>
    ''' Returns the index of the first asta with this name, or -1. Several helpers use the result as
    ''' a subscript directly.
    ''' </summary>
    Public Function punAstaDaNome_(nomast As Integer) _
    As Integer
        Dim i As Integer

        For i = 0 To m3d_nroast - 1
            If nomast = m3d_nomast(i) Then
                punAstaDaNome_ = i
                Exit Function
            End If
        Next


        punAstaDaNome_ = -1
    End Function

    ''' <summary>
    ''' Returns the index of the first shell with this name, or -1 when none is loaded with it.
    ''' </summary>
    Public Function punGuscioDaNome_(nomgus As Integer) _
        As Integer
        Dim i As Integer

        For i = 0 To m3d_nrogus - 1
            If nomgus = m3d_nomgus(i) Then
                punGuscioDaNome_ = i
                Exit Function
            End If
        Next


        punGuscioDaNome_ = -1
    End Function

    ''' <summary>
    ''' Returns the total length of the travata containing this asta. If the asta is in no travata
    ''' it tries the pilastrata, and failing that it returns the asta's own length. A travata made
    ''' of aste of 3 and 4.5 gives 7.5 for either of them. Travate are checked first, so an asta
    ''' listed in both returns the travata length.
    ''' </summary>
    Public Function asta_lunghezzaElConti_di_appartenenza_(nomast As Integer) As Double '25/06/2011 per calcolo momento dovuto ai carichi verticali da distribuire sulle aste del trave
        Dim p As Integer

        'prova che sia un trave
        p = travataAsta_(nomast)

        If p >= 0 Then
            asta_lunghezzaElConti_di_appartenenza_ = travataLunghezza_(p)
        Else

            'prova che sia un pilastro
            p = pilastrataAsta_(nomast)
            If p >= 0 Then
                asta_lunghezzaElConti_di_appartenenza_ = pilastrataLunghezza_(p)
            Else
                'caso di asta singola che continua in aste singole
                asta_lunghezzaElConti_di_appartenenza_ = astaLunghezza_(punAstaDaNome_(nomast))

            End If
        End If

    End Function


    ''' <summary>
    ''' The orientation value is passed through to cad3d_versoriSistemaLocalAsta along with the two
    ''' end points.
    ''' </summary>
    Public Sub VersoriSistemaLocaleAsta(Punast As Integer, Optional ByVal orientam As Double = 0, _
                                Optional ByVal versX() As Double = Nothing, Optional ByVal versY() As Double = Nothing, Optional ByVal versZ() As Double = Nothing)
        Dim ux(2), uy(2), uz(2) As Double
        Dim p1(2), p2(2) As Double

        '###############################################
        'Costruzione versore asse X = congiungente i nodi
        '###############################################

        p1(0) = m3d_x(m3d_punco1(Punast))
        p1(1) = m3d_y(m3d_punco1(Punast))
        p1(2) = m3d_z(m3d_punco1(Punast))
        p2(0) = m3d_x(m3d_punco2(Punast))
        p2(1) = m3d_y(m3d_punco2(Punast))
        p2(2) = m3d_z(m3d_punco2(Punast))

        VettoriSpazio_cond.cad3d_versoriSistemaLocalAsta(p1, p2, orientam, ux, uy, uz)

        ' Arrays passed ByVal still share their elements with the caller, so the caller's
        ' versX/versY/versZ receive the axes. Passing Nothing skips that axis.
        If versX IsNot Nothing Then VettoriSpazio_cond.Copia(ux, versX, 0)
        If versY IsNot Nothing Then VettoriSpazio_cond.Copia(uy, versY, 0)
        If versZ IsNot Nothing Then VettoriSpazio_cond.Copia(uz, versZ, 0)

    End Sub

    ''' <summary>
    ''' The shell X direction is the unit vector from vertex 0 to vertex 1. The result is written
    ''' into the caller's array u, which must have at least three slots.
    ''' </summary>
    Public Sub versoreguscioX(pungus As Integer, u() As Double)

        Dim p1(2), p2(2) As Double
        '###############################################
        'Costruzione versore asse X = congiungente i nodi
        '###############################################

        p1(0) = m3d_x(m3d_pcogus(0, pungus))
        p1(1) = m3d_y(m3d_pcogus(0, pungus))
        p1(2) = m3d_z(m3d_pcogus(0, pungus))
        p2(0) = m3d_x(m3d_pcogus(1, pungus))
        p2(1) = m3d_y(m3d_pcogus(1, pungus))
        p2(2) = m3d_z(m3d_pcogus(1, pungus))

        VettoriSpazio_cond.versore_da_segmento(p1(0), p1(1), p1(2), p2(0), p2(1), p2(2), u)

    End Sub

    ''' <summary>
    ''' Y is built from the shell normal and the X axis, so it depends on the vertex order through
    ''' both. The cross product operands are given as uz then ux, and swapping them would flip Y.
    ''' </summary>
    Public Sub versoreguscioY(pungus As Integer, v() As Double)
        Dim ux(2), uz(2) As Double

        versoreguscioX(pungus, ux)
        versoreguscioZ(pungus, uz)
        VettoriSpazio_cond.ProdottoVettoriale(uz, ux, v, 0)

    End Sub

    ''' <summary>
    ''' The normal comes from the edges vertex 0→1 and vertex 0→2, then gets normalised. Vertex 3
    ''' plays no part. Listing vertices 1 and 2 the other way round flips the normal.
    ''' </summary>
    Public Sub versoreguscioZ(pungus As Integer, w() As Double)
        Dim u(2), v(2) As Double


        With Me
            VettoriSpazio_cond.vettore_da_segmento(.m3d_x(.m3d_pcogus(0, pungus)), .m3d_y(.m3d_pcogus(0, pungus)), .m3d_z(.m3d_pcogus(0, pungus)), _
                    .m3d_x(.m3d_pcogus(1, pungus)), .m3d_y(.m3d_pcogus(1, pungus)), .m3d_z(.m3d_pcogus(1, pungus)), u)
            VettoriSpazio_cond.vettore_da_segmento(.m3d_x(.m3d_pcogus(0, pungus)), .m3d_y(.m3d_pcogus(0, pungus)), .m3d_z(.m3d_pcogus(0, pungus)), _
                    .m3d_x(.m3d_pcogus(2, pungus)), .m3d_y(.m3d_pcogus(2, pungus)), .m3d_z(.m3d_pcogus(2, pungus)), v)

            VettoriSpazio_cond.ProdottoVettoriale(u, v, w, 0)
            VettoriSpazio_cond.VersoreDaVettore(w)
        End With

    End Sub

    ''' <summary>
    ''' Inclination of the shell's unit normal as computed by versoreguscioZ, so it follows that
    ''' method's vertex-order convention.
    ''' </summary>
    Public Function inclinazioguscioZ_(pungus As Integer) As Double
        Dim w(2) As Double

        versoreguscioZ(pungus, w)

        inclinazioguscioZ_ = VettoriSpazio_cond.inclinazione_vettore_(w)

    End Function

    ''' <summary>
    ''' Returns the first shell that has both asta end coordinates among its four vertices, or -1.
    ''' Only the coordinate indexes are compared, not the geometry. A shell that shares the two
    ''' points without having them as an edge still matches.
    ''' </summary>
    Public Function pungusDaLatoSuAsta_(punast As Integer) _
                             As Integer
        Dim i As Integer

        For i = 0 To m3d_nrogus - 1
            If punveGuscioDaPuncor_(i, m3d_punco1(punast)) <> -1 AndAlso punveGuscioDaPuncor_(i, m3d_punco2(punast)) <> -1 Then
                pungusDaLatoSuAsta_ = i
                Exit Function
            End If
        Next i

        pungusDaLatoSuAsta_ = -1

    End Function
    ''' <summary>
    ''' Returns the vertex slot (0..3) of this shell that uses the coordinate index, or -1. If the
    ''' index occurs in more than one slot, the lowest slot wins.
    ''' </summary>
    Public Function punveGuscioDaPuncor_(pungus As Integer, puncor As Integer) _
                                As Integer
        Dim i As Integer

        For i = 0 To 3
            If puncor = m3d_pcogus(i, pungus) Then
                punveGuscioDaPuncor_ = i
                Exit Function
            End If
        Next i

        punveGuscioDaPuncor_ = -1

    End Function

    ''' <summary>
    ''' Scans each pilastrata's slice of m3d_conast for the asta name and returns the first
    ''' pilastrata containing it, or -1. With offset 5 and count 3, slots 5..7 are checked.
    ''' </summary>
    Public Function pilastrataAsta_(nomast As Integer) _
    As Integer

        Dim i As Integer, j As Integer

        pilastrataAsta_ = -1
        For i = 0 To m3d_pilnro - 1
            For j = m3d_pilppa(i) To m3d_pilnra(i) + m3d_pilppa(i) - 1
                If nomast = m3d_conast(j) Then
                    pilastrataAsta_ = i
                    Exit Function
                End If
            Next j
        Next i

    End Function
    ''' <summary>
    ''' Sums the lengths of the pilastrata's aste, looked up by name. Every listed name must match a
    ''' loaded asta for its index to be valid.
    ''' </summary>
    Public Function pilastrataLunghezza_(punpil As Integer) As Double
        Dim j As Integer

        pilastrataLunghezza_ = 0.0#
        For j = m3d_pilppa(punpil) To m3d_pilnra(punpil) + m3d_pilppa(punpil) - 1
            pilastrataLunghezza_ = pilastrataLunghezza_ + astaLunghezza_(punAstaDaNome_(m3d_conast(j)))
        Next j

    End Function

    ''' <summary>
    ''' Works like pilastrataAsta_, but over the travate slices of the shared m3d_conast list.
    ''' </summary>
    Public Function travataAsta_(nomast As Integer) _
    As Integer

        Dim i As Integer, j As Integer

        travataAsta_ = -1
        For i = 0 To m3d_trvnro - 1
            For j = m3d_trvppa(i) To m3d_trvnra(i) + m3d_trvppa(i) - 1
                If nomast = m3d_conast(j) Then
                    travataAsta_ = i
                    Exit Function
                End If
            Next j
        Next i

    End Function

    ''' <summary>
    ''' Adds up the asta lengths of one travata. For names of aste 2 m and 3 m long it returns 5.
    ''' </summary>
    Public Function travataLunghezza_(puntrv As Integer) As Double
        Dim j As Integer

        travataLunghezza_ = 0.0#
        For j = m3d_trvppa(puntrv) To m3d_trvnra(puntrv) + m3d_trvppa(puntrv) - 1
            travataLunghezza_ = travataLunghezza_ + astaLunghezza_(punAstaDaNome_(m3d_conast(j)))
        Next j

    End Function


    'verifica se c'è coordinata maggiore di una linea di costruzione (15/06/2007)
    Public Function coordnataLineaCostruzione_(punCor As Integer) As Integer

        ' The test is per point: any one coordinate above 9000 in absolute value is enough to
        ' return 1.
        If Math.Abs(m3d_x(punCor)) > 1000 * 9 Or Math.Abs(m3d_y(punCor)) > 1000 * 9 Or Math.Abs(m3d_z(punCor)) > 1000 * 9 Then
            coordnataLineaCostruzione_ = 1
            Exit Function
        End If

        coordnataLineaCostruzione_ = 0

    End Function

    Public Function lineaDiCostruzione_(punLin As Integer) As Integer

        ' The test looks only at the colour stored for the asta at this index. Colour 10 returns 1
        ' and any other value returns 0.
        If m3d_colast(punLin) = 10 Then
            lineaDiCostruzione_ = 1
            Exit Function
        End If
        lineaDiCostruzione_ = 0

    End Function

End Class
