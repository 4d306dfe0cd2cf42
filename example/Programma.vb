' Esempio: legge la cartella di una struttura e ne stampa i dati principali.
' Uso: esempio.exe cartella
Module Programma

    Sub Main(args() As String)
        Dim st As New p_leggi3D.LegStr, ritorno As Integer, i As Integer, nome As Integer

        ' The run's result comes back through ritorno, passed by name so the other optional
        ' parameters keep their defaults. The tests show 1 for a successful read and 0 for a bad
        ' value, a truncated file, or a count above the array limit.
        st.legstr(args(0), ritorno:=ritorno)
        Console.WriteLine("ritorno " & ritorno & ", release " & st.m3d_release)
        Console.WriteLine("coordinate " & st.m3d_nco & ", nodi " & st.m3d_nronod & ", aste " & st.m3d_nroast & _
                          ", gusci " & st.m3d_nrogus & ", condizioni " & st.m3d_nrocon & ", solai " & st.m3d_nrosol)
        Console.WriteLine("travi " & st.m3d_trvnro & ", pilastri " & st.m3d_pilnro & ", macrogusci " & st.m3d_mgunro & _
                          ", livelli " & st.m3d_liv_numero)
        Console.WriteLine("ingombro X " & st.m3d_xmin & " / " & st.m3d_xmax & ", Y " & st.m3d_ymin & " / " & st.m3d_ymax & _
                          ", Z " & st.m3d_zmin & " / " & st.m3d_zmax)

        ' Functions ending in _ that take i work on the position of the asta. travataAsta_ and
        ' pilastrataAsta_ take the asta's name (nome) instead. Slots whose name is not positive
        ' are unnamed and are skipped.
        For i = 0 To st.m3d_nroast - 1
            nome = st.m3d_nomast(i)
            If nome > 0 Then
                Console.WriteLine("asta " & nome & ": nodi " & st.asta_nomeprimonodo_da_punast_(i) & "-" & st.asta_nomesecondonodo_da_punast_(i) & _
                                  ", lunghezza " & st.astaLunghezza_(i) & ", inclinazione " & Math.Round(st.astaInclinazione_(i), 2) & _
                                  ", verticale " & st.astaVerticale_(i) & ", trave " & st.travataAsta_(nome) & ", pilastro " & st.pilastrataAsta_(nome))
            End If
        Next i
    End Sub

End Module
