Module G2g
    '-------------------------------------------------------------------------------------------------------
    '
    '   PROGRAMMA:
    '
    '   REALIZZA IL GRIGLIATO ALLA QUADRUPLA DENSITA'.
    '
    '   INGRESSI:
    '
    '   Nx, Ny                  INT*4       N.DI COLONNE E RIGHE NEL GRIGLIATO GRAVITAZIONE
    '   NxG, NyG                INT*4       N.DI COLONNE E RIGHE NEL GRIGLIATO RICHIESTO         
    '   Xmin, Ymin,           VARIAB.*8     COORD. X E Y DEL PUNTO IN ALTO A SINISTRA (NW)
    '   XminG, YminG,         VARIAB.*8     COORD. X E Y DEL PUNTO IN ALTO A SINISTRA (NW)
    '   Dx, Dy,               VARIAB.*8     PASSO "X" E "Y" NEL GRIGLIATO GRAVITAZIONE
    '   DxG, DyG              VARIAB.*8     PASSO "X" E "Y" NEL GRIGLIATO RICHIESTO
    '   h                     VARIAB.*8     h(Nx,Ny) GRIGLIATO GRAVITAZIONE
    '   Xg,Yg                 VARIAB.*8     Xg(Nx), Yg(Ny) VETTORI DI POSIZIONE 
    '                                       DEL GRIGLIATO
    '
    '   USCITE:
    '
    '   gd                    VARIAB.*8     gd(NxG,NyG)  GRIGLIATO CERCATO
    '   ImR                   INT*1         ARRAY CONTER. LE COMPON. DI COLORE ROSSO PER OGNI PIXEL 
    '   ImG                   INT*1         ARRAY CONTER. LE COMPON. DI COLORE VERDE PER OGNI PIXEL 
    '   ImB                   INT*1         ARRAY CONTER. LE COMPON. DI COLORE BLU PER OGNI PIXEL 
    '
    '-------------------------------------------------------------------------------------------------------
    '
    Private fw(), sm(), p(,), q(,), s(,), hb(), alm(), amu(), ab(), as1() As Double
    Private ag(4, 4) As Double

    Public Sub Grid2Grid(ByVal Nx As Long, ByVal Ny As Long, ByVal NxG As Long, ByVal NyG As Long, ByVal Xmin As Double, ByVal Ymin As Double, _
                         ByVal XminG As Double, ByVal YminG As Double, ByVal Dx As Double, ByVal Dy As Double, ByVal DxG As Double, _
                         ByVal DyG As Double, ByVal Xg() As Double, ByVal Yg() As Double, ByRef gd(,) As Double, ByRef h(,) As Double, _
                         ByRef ImR(,) As Integer, ByRef ImG(,) As Integer, ByRef ImB(,) As Integer)
        Dim im, ik, jm, jk, kx, ky, r1, s1, is1, js1, ir, ic, iv, jv, ia, ja, NxyG, NxyN As Long
        Static l, m As Long
        Dim a(4, 4), b(4, 4), c(4, 4), d(4, 4) As Double
        Dim t(4), xt, XmaxG, YmaxG As Double
        Dim u(4), yu As Double

        '----- Calcolo le coordinate estreme del grigliato ridotto
        XmaxG = XminG + (NxG - 1) * DxG
        ' These are the coordinates of the last output node; XminG = 0, NxG = 5 and DxG = 10 give
        ' 40.
        YmaxG = YminG + (NyG - 1) * DyG

        '----- assegno a NxyG il max tra Nx e NxG che servira' per il dimensionamento dei vettori
        NxyG = Nx
        If NxyG < NxG Then
            NxyG = NxG
        End If

        '----- assegno a Ny ed NyG l'analogo ruolo di NxG
        NxyN = Ny
        If NxyN < NyG Then
            NxyN = NyG
        End If

        '----- assegno il max tra NxyN e NxyG che servira' per il dimensionamento dei vettori
        Dim nmax As Long = NxyG
        If nmax < NxyN Then
            nmax = NxyN
        End If

        '----- dimensiono i vettori delle derivate
        ReDim fw(nmax + 1)
        ReDim sm(nmax + 1)
        ReDim hb(nmax + 1)
        ReDim gd(NxyG, NxyN)
        ReDim p(NxyG + 1, NxyN + 1)
        ReDim q(NxyG + 1, NxyN + 1)
        ReDim s(NxyG + 1, NxyN + 1)
        ReDim alm(nmax + 1)
        ReDim amu(nmax + 1)
        ReDim ab(nmax + 1)
        ReDim as1(nmax + 1)

        '---- calcolo le derivate alla quadrupla densita'
        derxy(Nx, Ny, Xg, Yg, h)

        '-----                      <-----   Corpo della procedura   ----->                                       

        Call FLMTx(Xg, XminG, im, Nx) 'trovo l'indice element p.x piu' vicino a XgRedmin
        Call FLMTx(Xg, XmaxG, ik, Nx)
        Call FLMTy(Yg, YminG, jm, Ny)
        Call FLMTy(Yg, YmaxG, jk, Ny)

        ' kx is the first output column not yet filled, and each column is written by one interval
        ' only.
        kx = 1
        For l = im To ik
            '------- effettuo il ciclo su "Nxt" del grigliato ridotto ------
            r1 = Int((Xg(l + 1) - XminG) / DxG + 1.0001)       'trovo l'indice element p.x piu' vicino a XgRed
            ' The last interval takes every remaining column up to NxG, so rounding leaves none
            ' unset.
            If l = ik Then
                r1 = NxG
            End If

            ' An interval that holds no new output column is skipped.
            If r1 >= kx Then
                '------- effettuo il ciclo su "Nyt" del grigliato ridotto -------
                ky = 1
                For m = jm To jk
                    s1 = Int((Yg(m + 1) - YminG) / DyG + 1.0001)       'indice elemento piu' vicino a Yred
                    If m = jk Then
                        s1 = NyG
                    End If

                    ' °°°°°°°°°°°°°°°°°°°
                    If s1 >= ky Then
                        ' The patch uses a width of Dx here and Dy below, so it meets the node
                        ' values only when the Xg and Yg steps equal Dx and Dy.
                        mata(Dx)    'calcola la matrice "A" secondo "Nxg"
                        For ir = 1 To 4
                            For ic = 1 To 4
                                c(ir, ic) = ag(ir, ic)
                            Next
                        Next

                        mata(Dy)    'calcolo la matrice A secondo "Nyg" 
                        For ir = 1 To 4
                            For ic = 1 To 4
                                d(ir, ic) = ag(ir, ic)
                            Next
                        Next

                        For iv = 1 To 2  'trasporto le matrici "p" "q" "s"
                            is1 = l + iv - 1  'riferite a ciascun elemento di
                            For jv = 1 To 2
                                js1 = m + jv - 1  'griglia. moltiplicate par. x
                                ' Rows of b are value and x-derivative at Xg(l), then at Xg(l+1);
                                ' columns are value and y-derivative at Yg(m), then at Yg(m+1).
                                ' This is the order mata expects.
                                b(2 * iv - 1, 2 * jv - 1) = h(is1, js1) 'ciascuna x coeff. della matrice "A"
                                b(2 * iv - 1, 2 * jv) = q(is1, js1)
                                b(2 * iv, 2 * jv - 1) = p(is1, js1)
                                b(2 * iv, 2 * jv) = s(is1, js1)
                            Next
                        Next

                        For ia = 1 To 4
                            For ja = 1 To 4
                                a(ia, ja) = 0
                                For jv = 1 To 4
                                    For iv = 1 To 4
                                        ' Builds a = C·B·Dᵀ, so a(ia,ja) is the coefficient of
                                        ' xt^(ia-1)·yu^(ja-1) in the bicubic patch of cell (l,m).
                                        a(ia, ja) = a(ia, ja) + c(ia, jv) * b(jv, iv) * d(ja, iv)
                                    Next
                                Next
                            Next
                        Next

                        For iv = kx To r1
                            '--------< costruisco la mappa Gravimetrica >------
                            xt = XminG + (iv - 1) * DxG - Xg(l)
                            t(1) = 1
                            For ia = 2 To 4
                                t(ia) = xt * t(ia - 1)
                            Next
                            For jv = ky To s1
                                yu = YminG + (jv - 1) * DyG - Yg(m)
                                u(1) = 1
                                For ja = 2 To 4
                                    u(ja) = yu * u(ja - 1)
                                Next
                                gd(iv, jv) = 0
                                For ia = 1 To 4
                                    For ja = 1 To 4
                                        gd(iv, jv) = gd(iv, jv) + a(ia, ja) * t(ia) * u(ja)
                                    Next
                                Next
                            Next

                            ''---- finisce il ciclo su yu
                        Next 'iv
                        ' Rows up to s1 are done; the next cell starts after them.
                        ky = s1 + 1
                    End If
                Next 'yu
                kx = r1 + 1
            End If
        Next 'xt, cilco su "l" indice orizzontale

        '-----                 <-----  Fine corpo della procedura  ----->                                      

        '----- preparo vettori e matrici all'uscita
        h = Nothing
        ReDim h(NxyG, NxyN)

        ImR = Nothing
        ImG = Nothing
        ImB = Nothing

        ' The colour arrays come back all zero and are never narrower than 256 columns.
        If NxyG < 256 Then
            ReDim ImR(256, NxyN)
            ReDim ImG(256, NxyN)
            ReDim ImB(256, NxyN)
        Else
            ReDim ImR(NxyG, NxyN)
            ReDim ImG(NxyG, NxyN)
            ReDim ImB(NxyG, NxyN)
        End If

        '----- libero la memoria dalle variabili interne nel modulo
        fw = Nothing
        sm = Nothing
        p = Nothing
        q = Nothing
        s = Nothing
        hb = Nothing

        '-----
    End Sub


    Private Sub FLMTx(ByVal Xg() As Double, ByVal Xi As Double, ByRef i1 As Long, ByVal Nx As Long)
        ' SCOPO:    CERCA L'INDICE TRATTO DAL VETT. X,Y DI POSIZIONE DEL 
        '           PUNTO DEL GRIGLIATO (X,Y) PIU' PROSSIMO AL VETTORE (Xi,Yi);
        '           F.LMT RAPPRESENTA IL LIMITE INFERIORE DELL'INDICE DI GRIGLIA
        '           PER IL VETTORE (Xi,Yi); F.LMT+1=L.LMT SEGNA IL SUO
        '           ESTREMO SUPERIORE
        Dim c, d As Long

        d = Nx - 1
        For c = 2 To d Step 1
            If Xi < Xg(c) Then
                Exit For
            End If
        Next
        ' Gives the interval with Xg(i1) <= Xi < Xg(i1+1). It is 1 for any Xi below Xg(2) and
        ' Nx - 1, the last interval, at or past Xg(Nx - 1). With Xg = 0, 10, 20, 30 and Xi = 15
        ' the result is 2.
        i1 = c - 1
    End Sub

    Private Sub FLMTy(ByVal Yg() As Double, ByVal Yi As Double, ByRef j1 As Long, ByVal Ny As Long)
        Dim c, d As Long

        ' Cerca l'indice
        d = Ny - 1
        For c = 2 To d Step 1
            If Yi < Yg(c) Then
                Exit For
            End If
        Next
        ' Same rule as FLMTx, along Yg.
        j1 = c - 1
    End Sub

    Private Sub derv1(ByVal c1 As Double, ByVal cn As Double, ByVal N As Long)
        '----- Calcolo le derivate prime del grigliato s=delta h / delta x

        Dim i, j, nm1, t1 As Long
        Const i3 As Double = 3.0
        Dim g As Double

        nm1 = N - 1
        For i = 2 To nm1
            ' The right side of row i is 3 times the weighted mean of the left and right slopes.
            g = (alm(i) * (fw(i) - fw(i - 1)) / hb(i) + amu(i) * (fw(i + 1) - fw(i)) / hb(i + 1))
            sm(i) = i3 * g
        Next

        ' Tridiagonal solve with the factors from parpqx or parpqy, which must have run last for
        ' the same N and nodes. It needs N >= 2.
        sm(1) = c1
        sm(N) = cn
        For j = 2 To N
            sm(j) = sm(j) - as1(j) * sm(j - 1)
        Next

        sm(N) = sm(N) / ab(N)
        For j = 1 To nm1
            t1 = nm1 - j + 1
            sm(t1) = (sm(t1) - amu(t1) * sm(t1 + 1)) / ab(t1)
        Next j

    End Sub

    Private Sub derxy(ByVal Nx As Long, ByVal Ny As Long, ByVal Xg() As Double, ByVal Yg() As Double, ByVal h(,) As Double)
        'Derivate parziali rispetto ad X e Y
        Dim alpha1, alphan As Double
        Static ik, mk As Long


        '----- Calcolo le derivate rispetto ad X
        '
        Call parpqx(Nx, Xg, 2.0, 2.0)

        For mk = 1 To Ny
            For ik = 1 To Nx
                fw(ik) = h(ik, mk)
            Next ik


            ' With amu1 = almn = 2, the end equations read m1 + m2 = 2·slope, which makes the
            ' first and last intervals quadratic.
            alpha1 = 4.0 * (fw(2) - fw(1)) / hb(2)
            alphan = 4.0 * (fw(Nx) - fw(Nx - 1)) / hb(Nx)

            Call derv1(alpha1, alphan, Nx)
            For ik = 1 To Nx
                p(ik, mk) = sm(ik)
            Next
        Next mk


        '----- Calcolo le derivate rispetto ad Y
        '
        Call parpqy(Ny, Yg, 2.0, 2.0)

        For ik = 1 To Nx
            For mk = 1 To Ny
                fw(mk) = h(ik, mk)
            Next

            alpha1 = 4.0 * (fw(2) - fw(1)) / hb(2)
            alphan = 4.0 * (fw(Ny) - fw(Ny - 1)) / hb(Ny)

            Call derv1(alpha1, alphan, Ny)
            For mk = 1 To Ny
                q(ik, mk) = sm(mk)
            Next
        Next ik


        '----- Calcolo le derivate seconde
        '      rispetto ad X e Y 
        '
        Call parpqx(Nx, Xg, 2.0, 2.0)

        ' The loop runs exactly twice, with mk = 1 and then mk = Ny. It gives the cross derivative
        ' only on the edge rows, as end values for the pass below.
        mk = 2 - Ny
        Do
            mk = mk + Ny - 1
            '          
            For ik = 1 To Nx
                fw(ik) = q(ik, mk)
            Next

            alpha1 = 4.0 * (fw(2) - fw(1)) / hb(2)
            alphan = 4.0 * (fw(Nx) - fw(Nx - 1)) / hb(Nx)

            Call derv1(alpha1, alphan, Nx)
            For ik = 1 To Nx
                s(ik, mk) = sm(ik)
            Next
        Loop While mk = 1


        '----- Interpolazione lungo y effettuata agendo su matrici  
        '      sostituendo, cioe', vettori e matrici

        Call parpqy(Ny, Yg, 0.0, 0.0)

        For ik = 1 To Nx
            For mk = 1 To Ny
                fw(mk) = p(ik, mk)
            Next

            alpha1 = 2.0 * s(ik, 1)
            alphan = 2.0 * s(ik, Ny)
            Call derv1(alpha1, alphan, Ny)

            For mk = 1 To Ny
                s(ik, mk) = sm(mk)
            Next
        Next


    End Sub

    Private Sub mata(ByVal dh As Double)
        'Subroutine MATR. di calc. i coeff. di A usati nell'interp.
        'l'argomento DH e' il passo in x o in y della griglia a 
        'risoluz. doppia in cui la gravita' e' in forma matr. 

        Dim i, j As Long
        Dim ag1, agm1, c As Double

        ' Hermite matrix: it turns the value and slope at 0 and at dh into the cubic coefficients
        ' of 1, t, t², t³. With dh = 2, rows 3 and 4 are -0.75, -1, 0.75, -0.5 and 0.25, 0.25,
        ' -0.25, 0.25.
        agm1 = 1.0 / dh
        ag1 = agm1 / dh
        c = ag1 / dh
        ' ag is shared between calls, so rows 1 and 2 are cleared before their diagonal is set;
        ' rows 3 and 4 are fully rewritten.
        For i = 1 To 2
            For j = 1 To 4
                ag(i, j) = 0.0
            Next j
        Next i
        ag(1, 1) = 1.0
        ag(2, 2) = 1.0
        ag(3, 1) = (-3.0) * ag1
        ag(3, 2) = (-2.0) * agm1
        ag(3, 3) = (-ag(3, 1))
        ag(3, 4) = (-agm1)
        ag(4, 1) = 2.0 * c
        ag(4, 2) = ag1
        ag(4, 3) = (-2.0 * c)
        ag(4, 4) = ag1


    End Sub

    Private Sub parpqx(ByVal Nx As Long, ByVal Xg() As Double, ByVal amu1 As Double, ByVal almn As Double)
        ' BLOCCO PER IL CALCOLO DI ALFA E MI IN FUNZIONE DI X

        Dim k, nm1, i As Long
        nm1 = Nx - 1

        For i = 2 To Nx
            hb(i) = Xg(i) - Xg(i - 1)
        Next

        amu(1) = amu1
        alm(Nx) = almn

        For i = 2 To nm1
            ' These are the weights of an interior spline row; uniform spacing gives 0.5 and 0.5.
            ' Repeated nodes divide by zero.
            alm(i) = hb(i + 1) / (hb(i) + hb(i + 1))
            amu(i) = 1.0 - alm(i)
        Next

        ' LU factors of the system with diagonal 2. Uniform spacing with amu1 = 2 gives as1(2) =
        ' 0.25 and ab(2) = 1.5.
        ab(1) = 2.0

        For k = 2 To Nx
            as1(k) = alm(k) / ab(k - 1)
            ab(k) = 2.0 - as1(k) * amu(k - 1)
        Next

    End Sub

    Private Sub parpqy(ByVal Ny As Long, ByVal Yg() As Double, ByVal amu1 As Double, ByVal almn As Double)
        ' BLOCCO PER IL CALCOLO DI ALFA E MI IN FUNZIONE DI Y

        Dim k, nm1, i As Long
        nm1 = Ny - 1

        For i = 2 To Ny
            hb(i) = Yg(i) - Yg(i - 1)
        Next

        amu(1) = amu1
        alm(Ny) = almn

        For i = 2 To nm1
            alm(i) = hb(i + 1) / (hb(i) + hb(i + 1))
            amu(i) = 1.0 - alm(i)
        Next

        ' Same factorisation as parpqx, along y.
        ab(1) = 2.0

        For k = 2 To Ny
            as1(k) = alm(k) / ab(k - 1)
            ab(k) = 2.0 - as1(k) * amu(k - 1)
        Next

    End Sub

End Module
