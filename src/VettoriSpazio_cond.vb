Namespace v3d

    ''' <summary>
    ''' Vettori nello spazio: array Double 0..2, angoli in gradi.
    ''' </summary>
    Public Module VettoriSpazio_cond
        Private Const NULLOLOC As Double = 0.0000001

        Public Sub vettore_da_segmento(x1 As Double, y1 As Double, z1 As Double, x2 As Double, y2 As Double, z2 As Double, v() As Double)
            v(0) = x2 - x1
            v(1) = y2 - y1
            v(2) = z2 - z1
        End Sub

        Public Sub versore_da_segmento(x1 As Double, y1 As Double, z1 As Double, x2 As Double, y2 As Double, z2 As Double, u() As Double)
            vettore_da_segmento(x1, y1, z1, x2, y2, z2, u)
            VersoreDaVettore(u)
        End Sub

        ''' <summary>
        ''' Rende v unitario; un vettore nullo resta com'e'.
        ''' </summary>
        Public Sub VersoreDaVettore(v() As Double)
            Dim modulo As Double = Math.Sqrt(v(0) ^ 2 + v(1) ^ 2 + v(2) ^ 2)

            If modulo < NULLOLOC Then Exit Sub
            v(0) = v(0) / modulo
            v(1) = v(1) / modulo
            v(2) = v(2) / modulo
        End Sub

        ''' <summary>
        ''' c = a x b, scritto in c a partire dall'indice k.
        ''' </summary>
        Public Sub ProdottoVettoriale(a() As Double, b() As Double, c() As Double, k As Integer)
            c(k) = a(1) * b(2) - a(2) * b(1)
            c(k + 1) = a(2) * b(0) - a(0) * b(2)
            c(k + 2) = a(0) * b(1) - a(1) * b(0)
        End Sub

        Public Sub Copia(a() As Double, b() As Double, k As Integer)
            b(k) = a(0)
            b(k + 1) = a(1)
            b(k + 2) = a(2)
        End Sub

        ''' <summary>
        ''' Angolo fra v e il piano orizzontale XY, da 0 a 90 qualunque sia il verso.
        ''' </summary>
        Public Function inclinazione_vettore_(v() As Double) As Double

            inclinazione_vettore_ = Math.Atan2(Math.Abs(v(2)), Math.Sqrt(v(0) ^ 2 + v(1) ^ 2)) * 180 / Math.PI

        End Function

        Public Function cad3d_astaVerticale_(p1() As Double, p2() As Double) As Integer

            If Math.Abs(p1(0) - p2(0)) < NULLOLOC And Math.Abs(p1(1) - p2(1)) < NULLOLOC Then
                cad3d_astaVerticale_ = 1
                Exit Function
            End If
            cad3d_astaVerticale_ = 0

        End Function

        ''' <summary>
        ''' Assi locali dell'asta: ux da P1 a P2, uy = r x ux con r = Z globale (Y globale per
        ''' l'asta verticale), uz = ux x uy; poi uy e uz ruotano di orientam gradi attorno a ux.
        ''' </summary>
        Public Sub cad3d_versoriSistemaLocalAsta(p1() As Double, p2() As Double, orientam As Double, ux() As Double, uy() As Double, uz() As Double)
            Dim r(2) As Double, c As Double, s As Double, y As Double, i As Integer

            versore_da_segmento(p1(0), p1(1), p1(2), p2(0), p2(1), p2(2), ux)

            If cad3d_astaVerticale_(p1, p2) = 1 Then r(1) = 1 Else r(2) = 1
            ProdottoVettoriale(r, ux, uy, 0)
            VersoreDaVettore(uy)
            ProdottoVettoriale(ux, uy, uz, 0)

            c = Math.Cos(orientam * Math.PI / 180)
            s = Math.Sin(orientam * Math.PI / 180)
            For i = 0 To 2
                y = uy(i)
                uy(i) = c * y + s * uz(i)
                uz(i) = c * uz(i) - s * y
            Next i

        End Sub

    End Module

End Namespace
