''' <summary>
''' Fits a regular Nx-by-Ny grid of surface values to scattered point values and optional slope data
''' by banded least squares, balancing data misfit against first- and second-difference roughness.
''' Optimals drives each pass: SetMat zeroes and fills the normal equations in the shared arrays A
''' and B through the J* penalty builders, Hmat and Dmat, which all load a 3x3 stencil into C and
''' hand it to Block9. Bcholeski then solves in place, leaving the grid values in B. Gridij places
''' points and reports through the shared IFLG, which callers check right after each call. Jvalue,
''' Rhvalue and Rdvalue measure the result.
''' </summary>
Module Horizon

    ''' <summary>
    ''' Shared status flag. Gridij sets -1 for a point outside the usable interior and 0 otherwise,
    ''' SetMat leaves 1 when too few data are placed, and Bcholeski leaves 2 on a failed pivot.
    ''' Callers must read it straight after each call, since the next call overwrites it.
    ''' </summary>
    Dim IFLG As Integer

    ''' <summary>
    ''' Upper band of the symmetric normal matrix: A(r, 1) is the diagonal of row r and A(r, c)
    ''' holds the entry at column r + c - 1. Bcholeski overwrites it with the Cholesky factor.
    ''' </summary>
    Private A(,) As Double
    ''' <summary>
    ''' Right-hand side indexed by unknown number Ny*(i-1)+j. Bcholeski replaces it with the solved
    ''' grid values.
    ''' </summary>
    Private B() As Double
    ''' <summary>
    ''' 3x3 stencil: C(a, b) weights node (i+a-2, j+b-2), so index 2 is the centre node. It is valid
    ''' only until the next routine that rewrites it.
    ''' </summary>
    Private C(3, 3) As Double
    Private f(,) As Double

    ''' <summary>
    ''' Solves the banded system in place: it factors A row by row into an upper Cholesky factor
    ''' while forward-substituting B, then back-substitutes, so B ends as the solution. Nband is the
    ''' number of stored entries right of the diagonal and m the number of unknowns. If a pivot is
    ''' 1e-9 or below, it returns with A and B partly overwritten.
    ''' </summary>
    Private Sub Bcholeski(ByVal Nband As Long, ByVal m As Long)

        Dim i As Long
        Dim ia As Long
        Dim ib As Long
        Dim j As Long
        Dim d As Long
        Dim k As Long
        Dim Nbp As Long
        Dim Nm As Long
        Dim Sum As Double
        Dim SumB As Double
        Dim lx As Long
        Dim iur As Long
        Dim iut As Long
        Dim iut2 As Long
        Dim ill As Long

        ' IFLG = 2 stays set on every early exit and is cleared only after back substitution
        ' completes.
        IFLG = 2
        Nbp = Nband + 1
        Nm = m - Nband

        ' Row 1 has no earlier rows, so its pivot is a plain square root and its band entries a
        ' plain division.
        If A(1, 1) < 1.0E-09 Then
            Exit Sub
        End If

        A(1, 1) = Math.Sqrt(A(1, 1))

        For lx = 2 To Nbp
            A(1, lx) = A(1, lx) / A(1, 1)
        Next

        B(1) = B(1) / A(1, 1)
        For i = 2 To m

            ' ill is max(1, i - Nband), the first earlier row whose band reaches column i; iur is
            ' min(m, i + Nband), the last column in row i's band. Example: Nband = 3, m = 10, i =
            ' 5 gives ill = 2 and iur = 8.
            If i < Nbp Then
                ill = 1
            Else
                ill = i - Nband
            End If

            If i <= Nm Then
                iur = i + Nband
            Else
                iur = m
            End If

            ia = i - 1
            ib = i + 1
            Sum = A(i, 1)
            SumB = B(i)

            ' A(d, ib - d) is the factor entry of row d at column i. Subtracting their squares
            ' gives the pivot, and the same entries carry the forward substitution for B.
            For d = ill To ia
                Sum = Sum - A(d, ib - d) ^ 2
                SumB = SumB - A(d, ib - d) * B(d)
            Next d

            If Sum <= 1.0E-09 Then
                Exit Sub
            End If

            A(i, 1) = Math.Sqrt(Sum)
            B(i) = SumB / A(i, 1)

            If i = m Then
                Exit For
            Else
                For j = ib To iur

                    ' Entry at column j is stored at offset j - i + 1. The dot product of earlier
                    ' rows' entries at columns i and j is subtracted, starting from the first row
                    ' iut whose band reaches column j.
                    Sum = A(i, j - ia)
                    iut2 = j + 1

                    If j < Nbp Then
                        iut = 1
                    Else
                        iut = j - Nband
                    End If

                    ' When no earlier row reaches column j the sum is empty and only the division
                    ' applies.
                    If iut > ia Then
                        GoTo M111
                    Else
                        For k = iut To ia
                            Sum = Sum - (A(k, ib - k) * A(k, iut2 - k))
                        Next k
                    End If

M111:               A(i, j - ia) = Sum / A(i, 1)

                Next j
            End If
        Next i

        ' The forward pass already divided B(m) once; this second division is the back
        ' substitution for the last unknown.
        B(m) = B(m) / A(m, 1)

        ' Back substitution runs upward, using only the band entries to the right of each
        ' diagonal.
        For d = m - 1 To 1 Step -1

            If d <= Nm Then
                iur = d + Nband
            Else
                iur = m
            End If

            ib = d + 1
            ia = d - 1
            SumB = B(d)

            For i = ib To iur
                SumB = SumB - A(d, i - ia) * B(i)
            Next i

            B(d) = SumB / A(d, 1)

        Next d

        IFLG = 0

    End Sub

    ''' <summary>
    ''' Adds slope observations. Each point that Gridij places gets two rows, the x and y slope
    ''' stencils, each passed to Block9 with target Dfdx(k) or Dfdy(k). Nddt returns the number of
    ''' placed points; with none placed the routine returns at once and adds nothing.
    ''' </summary>
    Private Sub Dmat(ByVal Nx As Long,
                     ByVal Ny As Long,
                     ByVal Xmin As Double,
                     ByVal Ymin As Double,
                     ByVal Dx As Double,
                     ByVal Dy As Double,
                     ByVal Xd() As Double,
                     ByVal Yd() As Double,
                     ByVal Dfdx() As Double,
                     ByVal Dfdy() As Double,
                     ByVal Nd As Long,
                     ByRef Nddt As Long,
                     ByVal BetaH As Double)

        Static k As Long
        Dim i As Long
        Dim j As Long
        Dim WtD As Double
        Dim Csx As Double
        Dim Csy As Double
        Dim iss As Integer
        Dim jss As Integer
        Dim CfAx As Double

        Nddt = 0            'Inizializzazione variabile

        For k = 1 To Nd     'Controlla se si sta ancora lavorando con dati che
            'si trovano all'interno del dominio di lavoro impostato
            Call Gridij(Xd(k), Yd(k), i, j, Csx, Csy, iss, jss, Nx, Ny, Xmin, Ymin, Dx, Dy)
            If IFLG = 0 Then Nddt = Nddt + 1

        Next

        If Nddt = 0 Then
            Exit Sub
        End If

        ' Dividing by the count keeps the total slope weight at BetaH whatever the number of
        ' points; e.g. BetaH = 2 with 4 placed points gives 0.5 each.
        WtD = BetaH / Nddt      'coefficiente smorzamento aggiuntivo

MW1:    For k = 1 To Nd         'Selezione punto

            Call Gridij(Xd(k), Yd(k), i, j, Csx, Csy, iss, jss, Nx, Ny, Xmin, Ymin, Dx, Dy)
            If IFLG <> 0 Then
                GoTo M14
            End If


' Block9 reads the shared C, so each stencil must be built right before its Block9 call; Cdfdy9
' overwrites the x stencil.
MW2:        Call Cdfdx9(Csx, Csy, iss, jss, Dx)     'Derivata rispetto alla x nel punto
            CfAx = Dfdx(k)
            Call Block9(i, j, Nx, Ny, WtD, CfAx)

            Call Cdfdy9(Csx, Csy, iss, jss, Dy)     'Derivata rispetto alla y nel punto
            CfAx = Dfdy(k)
            Call Block9(i, j, Nx, Ny, WtD, CfAx)

M14:    Next k

    End Sub

    ''' <summary>
    ''' Adds value observations. Placed points are counted first to set the weight AlphaH / Nhdt.
    ''' Each is then evaluated on the current f with Cfval9, whose stencil left in C becomes the
    ''' observation row for Block9 with target Zh(k). Points with nonzero Lm are one-sided and are
    ''' skipped when the current surface already lies on the permitted side.
    ''' </summary>
    Private Sub Hmat(ByRef f(,) As Double,
                     ByVal Nx As Long,
                     ByVal Ny As Long,
                     ByVal Xmin As Double,
                     ByVal Ymin As Double,
                     ByVal Dx As Double,
                     ByVal Dy As Double,
                     ByVal Xh() As Double,
                     ByVal Yh() As Double,
                     ByVal Zh() As Double,
                     ByVal Lm() As Integer,
                     ByVal Nh As Long,
                     ByRef Nhdt As Long,
                     ByVal AlphaH As Double)

        Dim Ci As Double
        Dim Cj As Double
        Dim AWt As Double
        Dim iss As Integer
        Dim jss As Integer
        Static k As Long
        Dim i As Long
        Dim j As Long
        Dim Cfchk As Double
        Dim CfAx As Double

        Nhdt = 0            'Inizializzazione variabile

        For k = 1 To Nh     'Controlla se si sta ancora lavorando con dati che
            'si trovano all'interno del dominio di lavoro impostato
            Call Gridij(Xh(k), Yh(k), i, j, Ci, Cj, iss, jss, Nx, Ny, Xmin, Ymin, Dx, Dy)
            If IFLG = 0 Then Nhdt = Nhdt + 1

        Next

        If Nhdt = 0 Then
            Exit Sub
        End If

        AWt = AlphaH / Nhdt
        For k = 1 To Nh     'Selezione punto

            Call Gridij(Xh(k), Yh(k), i, j, Ci, Cj, iss, jss, Nx, Ny, Xmin, Ymin, Dx, Dy)
            If IFLG <> 0 Then
                GoTo M12
            End If

M13:        Call Cfval9(f, i, j, Ci, Cj, iss, jss, Cfchk)  'Interpolazione
            CfAx = Cfchk - Zh(k)

            ' With Lm(k) = 1 the point is dropped while the surface is above Zh(k), and with Lm(k)
            ' = -1 while it is below. For example, interpolated 105 against Zh 100 with Lm 1 gives
            ' 5 > 0, so the point is skipped. Points with Lm = 0 are never skipped here. Nhdt
            ' still counts skipped points, so the per-point weight is unchanged.
            If Lm(k) <> 0 And CfAx * (Lm(k)) > 0 Then
                GoTo M12
            End If

            CfAx = Zh(k)
            Call Block9(i, j, Nx, Ny, AWt, CfAx)
M12:    Next k

    End Sub

    ''' <summary>
    ''' Clears the shared stencil, because each builder writes only its nonzero entries.
    ''' </summary>
    Private Sub Cnull()
        Dim i As Integer
        Dim j As Integer
        For i = 1 To 3
            For j = 1 To 3
                C(i, j) = 0
            Next j
        Next i
    End Sub

    ''' <summary>
    ''' Loads into C the x derivative of the Cfval9 interpolant at offset (Cx, Cy). The quadratic
    ''' terms differentiate to (Cx -/+ 0.5)/Dx, and the bilinear term to ±Cy/Dx on the cell chosen
    ''' by iss and jss. Example: Cx = Cy = 0 gives the central difference (f(i+1,j) - f(i-1,j)) /
    ''' (2*Dx).
    ''' </summary>
    Private Sub Cdfdx9(ByVal Cx As Double,
                       ByVal Cy As Double,
                       ByVal iss As Integer,
                       ByVal jss As Integer,
                       ByVal Dx As Double)

        'derivata rispetto a x
        Call Cnull()

        C(1, 2) = (-0.5 + Cx) / Dx
        C(2, 2) = -2 * Cx / Dx
        C(3, 2) = (0.5 + Cx) / Dx

        ' The four cross terms sum to zero, as do the three along the row, so adding a constant to
        ' f leaves the derivative unchanged.
        C(2 + iss, 2 + jss) = C(2 + iss, 2 + jss) + Cy / Dx
        C(2 + iss, 3 + jss) = C(2 + iss, 3 + jss) - Cy / Dx
        C(3 + iss, 2 + jss) = C(3 + iss, 2 + jss) - Cy / Dx
        C(3 + iss, 3 + jss) = C(3 + iss, 3 + jss) + Cy / Dx

    End Sub

    ''' <summary>
    ''' Same as Cdfdx9 with x and y swapped: the quadratic terms run along the second index and the
    ''' cross term is weighted by Cx / Dy.
    ''' </summary>
    Private Sub Cdfdy9(ByVal Cx As Double,
                       ByVal Cy As Double,
                       ByVal iss As Integer,
                       ByVal jss As Integer,
                       ByVal Dy As Double)

        'derivata rispetto a y
        Call Cnull()

        C(2, 1) = (-0.5 + Cy) / Dy
        C(2, 2) = -2 * Cy / Dy
        C(2, 3) = (0.5 + Cy) / Dy

        C(2 + iss, 2 + jss) = C(2 + iss, 2 + jss) + Cx / Dy
        C(2 + iss, 3 + jss) = C(2 + iss, 3 + jss) - Cx / Dy
        C(3 + iss, 2 + jss) = C(3 + iss, 2 + jss) - Cx / Dy
        C(3 + iss, 3 + jss) = C(3 + iss, 3 + jss) + Cx / Dy

    End Sub

    ''' <summary>
    ''' Interpolates f at offset (Cx, Cy) from node (i, j). It uses a three-point quadratic along
    ''' each axis through the centre, plus a bilinear Cx*Cy term on the cell picked by iss and jss,
    ''' all left in C. The weights sum to 1, and at Cx = Cy = 0 only C(2,2) = 1 remains, returning
    ''' f(i,j). Needs an interior node, as Gridij provides.
    ''' </summary>
    Private Sub Cfval9(ByRef f(,) As Double,
                       ByVal i As Long,
                       ByVal j As Long,
                       ByVal Cx As Double,
                       ByVal Cy As Double,
                       ByVal iss As Integer,
                       ByVal jss As Integer,
                       ByRef Zc As Double)

        Dim xj As Integer
        Dim k As Integer

        Call Cnull()

        C(1, 2) = (-Cx + Cx * Cx) / 2
        C(2, 1) = (-Cy + Cy * Cy) / 2

        C(2, 2) = 1 - Cx * Cx - Cy * Cy

        C(2, 3) = (Cy + Cy * Cy) / 2
        C(3, 2) = (Cx + Cx * Cx) / 2

        ' iss or jss = -1 shifts the cross term one node left or down, onto the cell that contains
        ' the point.
        C(2 + iss, 2 + jss) = C(2 + iss, 2 + jss) + Cx * Cy
        C(2 + iss, 3 + jss) = C(2 + iss, 3 + jss) - Cx * Cy
        C(3 + iss, 2 + jss) = C(3 + iss, 2 + jss) - Cx * Cy
        C(3 + iss, 3 + jss) = C(3 + iss, 3 + jss) + Cx * Cy

        Zc = 0

        For xj = 1 To 3
            For k = 1 To 3
                Zc = Zc + C(xj, k) * f(i + xj - 2, j + k - 2)
            Next k
        Next xj

    End Sub

    ''' <summary>
    ''' Maps (X, Y) to the nearest grid node (i, j) and the signed offset from it in cell units, Cx
    ''' and Cy, roughly in [-0.5, 0.5]. Only nodes 2..Nx-1 and 2..Ny-1 are accepted, so a 3x3
    ''' stencil fits. On rejection IFLG stays -1 and the outputs may be partly set.
    ''' </summary>
    Private Sub Gridij(ByVal X As Double,
                       ByVal Y As Double,
                       ByRef i As Long,
                       ByRef j As Long,
                       ByRef Cx As Double,
                       ByRef Cy As Double,
                       ByRef iss As Integer,
                       ByRef jss As Integer,
                       ByVal Nx As Long,
                       ByVal Ny As Long,
                       ByVal Xmin As Double,
                       ByVal Ymin As Double,
                       ByVal Dx As Double,
                       ByVal Dy As Double)

        Dim Xi As Double
        Dim Yj As Double

        IFLG = -1

        'Localizzazione in X

        i = Int((X - Xmin) / Dx + 1.50000001)
        ' (i-1)*(i-Nx) >= 0 holds for i <= 1 or i >= Nx, so border and outside nodes are rejected.
        ' The extra 1e-8 over 1.5 pushes exact and near midpoints to the higher node.
        If (i - 1) * (i - Nx) >= 0 Then Exit Sub

        Xi = Xmin + (i - 1) * Dx

        ' Example: Xmin = 0 and Dx = 10. X = 17 gives Int(3.2) = 3, Xi = 20, Cx = -0.3 and iss =
        ' -1; X = 23 gives i = 3, Cx = 0.3 and iss = 0.
        Cx = (X - Xi) / Dx

        iss = 0
        If Cx < 0.0 Then iss = -1

        'Localizzazione in Y

        j = Int((Y - Ymin) / Dy + 1.50000001)
        If (j - 1) * (j - Ny) >= 0 Then Exit Sub

        Yj = Ymin + (j - 1) * Dy

        Cy = (Y - Yj) / Dy

        jss = 0
        If Cy < 0.0 Then jss = -1

        IFLG = 0

    End Sub

    ''' <summary>
    ''' Adds the x first-difference roughness. With C(2,2) = -1/Dx and C(3,2) = 1/Dx, each Block9
    ''' call at (i, j) penalises (f(i+1,j) - f(i,j))/Dx toward 0. The weight is Pm1 over the number
    ''' of cells, halved on rows j = 1 and j = Ny, matching Qhj1 in Jvalue.
    ''' </summary>
    Private Sub Jx(ByVal Nx As Long,
                   ByVal Ny As Long,
                   ByVal Dx As Double,
                   ByVal Dy As Double,
                   ByVal Pm1 As Double)

        Dim WtF As Double
        Dim CfAx As Double
        Static j As Long
        Static i As Long
        Dim Wt As Double
        Dim WY As Double

        Call Cnull()

        C(2, 2) = -1 / Dx   'derivata dell'interpolazione bilineare sull'ispessimento
        C(3, 2) = 1 / Dx

        WtF = Pm1 / ((Nx - 1) * (Ny - 1))
        CfAx = 0.0

        For j = 1 To Ny
            WY = 1.0
            If j = 1 Or j = Ny Then
                WY = 0.5
            End If
            Wt = WtF * WY
            For i = 1 To Nx - 1
                Call Block9(i, j, Nx, Ny, Wt, CfAx)
            Next i
        Next j

    End Sub

    ''' <summary>
    ''' Adds the x second difference (f(i+1,j) - 2f(i,j) + f(i-1,j))/Dx^2 for interior i, weighted
    ''' by cell area Pm2*Dx*Dy. Edge rows are halved and the first and last interior columns
    ''' weighted 1.5, matching Qhj2 in Jvalue.
    ''' </summary>
    Private Sub Jxx(ByVal Nx As Long,
                    ByVal Ny As Long,
                    ByVal Dx As Double,
                    ByVal Dy As Double,
                    ByVal Pm2 As Double)

        Dim WtF As Double
        Static j As Long
        Static i As Long
        Dim Wt As Double
        Dim CfAx As Double
        Dim WX As Double
        Dim WY As Double

        Call Cnull()    'C è la matrice che identifica le derivate nelle 4 direzioni

        C(1, 2) = 1.0 / Dx ^ 2
        C(2, 2) = -2.0 / Dx ^ 2
        C(3, 2) = 1.0 / Dx ^ 2

        WtF = Pm2 * Dx * Dy
        CfAx = 0.0

        For j = 1 To Ny
            WY = 1.0
            If j = 1 Or j = Ny Then WY = 0.5
            For i = 2 To Nx - 1
                WX = 1.0
                ' Example: Nx = 5 gives i = 2, 3, 4 with weights 1.5, 1, 1.5, which total 4, the
                ' number of cells along x.
                If i = 2 Or i = Nx - 1 Then WX = 1.5
                Wt = WtF * WX * WY    'area
                Call Block9(i, j, Nx, Ny, Wt, CfAx)
            Next i
        Next j
    End Sub

    ''' <summary>
    ''' Adds the mixed difference over each cell, (f(i+1,j+1) - f(i+1,j) - f(i,j+1) +
    ''' f(i,j))/(Dx*Dy), with weight 2*Pm2*Dx*Dy, matching the 2*Cjx term of Jvalue.
    ''' </summary>
    Private Sub Jxy(ByVal Nx As Long,
                    ByVal Ny As Long,
                    ByVal Dx As Double,
                    ByVal Dy As Double,
                    ByVal Pm2 As Double)

        Dim WtF As Double
        Static j As Long
        Static i As Long
        Dim CfAx As Double

        Call Cnull()

        C(2, 2) = 1.0 / (Dx * Dy)
        C(2, 3) = -1.0 / (Dx * Dy)
        C(3, 2) = -1.0 / (Dx * Dy)
        C(3, 3) = 1.0 / (Dx * Dy)

        WtF = 2.0 * Pm2 * Dx * Dy
        CfAx = 0.0

        For i = 1 To Nx - 1
            For j = 1 To Ny - 1
                Call Block9(i, j, Nx, Ny, WtF, CfAx)
            Next j
        Next i

    End Sub

    ''' <summary>
    ''' Mirror of Jx along y: forward difference (f(i,j+1) - f(i,j))/Dy per cell edge, with columns
    ''' i = 1 and i = Nx halved.
    ''' </summary>
    Private Sub Jy(ByVal Nx As Long,
                   ByVal Ny As Long,
                   ByVal Dx As Double,
                   ByVal Dy As Double,
                   ByVal Pm1 As Double)

        Dim WtF As Double
        Dim CfAx As Double
        Static j As Long
        Static i As Long
        Dim Wt As Double
        Dim WX As Double

        Call Cnull()

        C(2, 2) = -1 / Dy
        C(2, 3) = 1 / Dy

        WtF = Pm1 / ((Nx - 1) * (Ny - 1))
        CfAx = 0.0

        For i = 1 To Nx
            WX = 1.0
            If i = 1 Or i = Nx Then
                WX = 0.5
            End If
            Wt = WtF * WX
            For j = 1 To Ny - 1
                Call Block9(i, j, Nx, Ny, Wt, CfAx)
            Next j
        Next i

    End Sub

    ''' <summary>
    ''' Mirror of Jxx along y, with i = 1 and i = Nx halved and j = 2 and j = Ny - 1 weighted 1.5.
    ''' </summary>
    Private Sub Jyy(ByVal Nx As Long,
                    ByVal Ny As Long,
                    ByVal Dx As Double,
                    ByVal Dy As Double,
                    ByVal Pm2 As Double)

        Dim WtF As Double
        Static j As Long
        Static i As Long
        Dim Wt As Double
        Dim CfAx As Double
        Dim WX As Double
        Dim WY As Double

        Call Cnull()

        C(2, 1) = 1 / Dy ^ 2
        C(2, 2) = -2 / Dy ^ 2
        C(2, 3) = 1 / Dy ^ 2

        WtF = Pm2 * Dx * Dy
        CfAx = 0.0

        For i = 1 To Nx
            WX = 1.0
            If i = 1 Or i = Nx Then WX = 0.5
            For j = 2 To Ny - 1
                WY = 1.0
                If j = 2 Or j = Ny - 1 Then WY = 1.5
                Wt = WtF * WX * WY
                Call Block9(i, j, Nx, Ny, Wt, CfAx)
            Next
        Next

    End Sub

    ''' <summary>
    ''' Adds wt*(sum of C(a,b)*f(node) - v)^2 to the problem, centred on node (i, j). Each stencil
    ''' entry whose row node is on the grid adds C times C into A and C times v into B. Only the
    ''' upper band is stored, so entries left of the diagonal are dropped.
    ''' </summary>
    Private Sub Block9(ByVal i As Long,
                       ByVal j As Long,
                       ByVal Nx As Long,
                       ByVal Ny As Long,
                       ByVal wt As Double,
                       ByVal v As Double)

        Dim xj As Integer
        Dim k As Integer
        Dim kcp As Long
        Dim kecp As Long
        Dim l As Integer
        Dim m As Integer

        For xj = 1 To 3
            For k = 1 To 3
                ' kcp is the unknown number Ny*(p-1)+q of node (p, q) = (i+xj-2, j+k-2), the same
                ' order Optimals uses to read B back.
                kcp = Ny * (i + xj - 3) + (j + k - 2)
                ' (p-1)*(p-Nx) > 0 only for p < 1 or p > Nx, so off-grid row nodes are skipped;
                ' the next test does the same for q.
                If (i + xj - 3) * (i + xj - Nx - 2) > 0 Then GoTo MtA13
                If (j + k - 3) * (j + k - Ny - 2) > 0 Then GoTo MtA13
                B(kcp) = B(kcp) + wt * C(xj, k) * v
                For l = 1 To 3
                    For m = 1 To 3
                        ' kecp is the band column of node (i+l-2, j+m-2): its unknown number minus
                        ' kcp plus 1. With Ny = 4, xj = k = 2 and l = m = 3, it is 4 + 2 = 6, five
                        ' places right of the diagonal. The largest value, 2*Ny+3, matches the
                        ' band of 2*Ny+2 used by Optimals.
                        kecp = Ny * (l - xj) + (m - k + 1)
                        If kecp < 1 Then GoTo MtB13
                        A(kcp, kecp) = A(kcp, kecp) + wt * C(xj, k) * C(l, m)
MtB13:              Next m
                Next
MtA13:      Next k
        Next xj

    End Sub

    ''' <summary>
    ''' Recomputes from the solved grid the roughness terms built into A, with the same edge
    ''' weights. Qj1 is the mean squared first difference per cell; Qj2 is the area-weighted sum of
    ''' squared second and mixed differences.
    ''' </summary>
    Private Sub Jvalue(ByRef f(,) As Double,
                       ByVal Nx As Long,
                       ByVal Ny As Long,
                       ByVal Dx As Double,
                       ByVal Dy As Double,
                       ByRef Qj1 As Double,
                       ByRef Qj2 As Double)

        Dim Qhj1 As Double
        Dim Qvj1 As Double
        Dim i As Long
        Dim j As Long
        Dim WY As Double
        Dim WX As Double
        Dim Qhj2 As Double
        Dim Qvj2 As Double
        Dim Cjx As Double

        Qhj1 = 0.0
        For j = 1 To Ny
            WY = 1.0
            If j = 1 Or j = Ny Then WY = 0.5
            For i = 1 To Nx - 1
                Qhj1 = Qhj1 + WY * (f(i + 1, j) - f(i, j)) ^ 2
            Next
        Next

        Qvj1 = 0.0
        For i = 1 To Nx
            WX = 1.0
            If i = 1 Or i = Nx Then WX = 0.5
            For j = 1 To Ny - 1
                Qvj1 = Qvj1 + WX * (f(i, j + 1) - f(i, j)) ^ 2
            Next
        Next

        Qj1 = (Qhj1 / Dx ^ 2 + Qvj1 / Dy ^ 2) / ((Nx - 1) * (Ny - 1))

        Qhj2 = 0.0
        For j = 1 To Ny
            WY = 1.0
            If j = 1 Or j = Ny Then WY = 0.5
            For i = 2 To Nx - 1
                WX = 1.0
                If i = 2 Or i = Nx - 1 Then WX = 1.5
                Qhj2 = Qhj2 + WX * WY * (f(i + 1, j) - 2.0 * f(i, j) + f(i - 1, j)) ^ 2
            Next
        Next

        Qvj2 = 0.0
        For i = 1 To Nx
            WX = 1.0
            If i = 1 Or i = Nx Then WX = 0.5
            For j = 2 To Ny - 1
                WY = 1.0
                If j = 2 Or j = Ny - 1 Then WY = 1.5
                Qvj2 = Qvj2 + WX * WY * (f(i, j + 1) - 2.0 * f(i, j) + f(i, j - 1)) ^ 2
            Next
        Next

        Cjx = 0.0
        For i = 1 To Nx - 1
            For j = 1 To Ny - 1
                Cjx = Cjx + (f(i + 1, j + 1) - f(i + 1, j) - f(i, j + 1) + f(i, j)) ^ 2
            Next
        Next

        Qj2 = (Qhj2 / Dx ^ 4 + Qvj2 / Dy ^ 4 + 2.0 * Cjx / (Dx * Dy) ^ 2) * Dx * Dy

    End Sub

    ''' <summary>
    ''' Measures value misfit with the same placement and one-sided skip rule as Hmat. Qhres is the
    ''' sum of squared residuals; unlike Hmat, Nhdt counts only the points actually used.
    ''' </summary>
    Private Sub Rhvalue(ByRef f(,) As Double,
                        ByVal Nx As Long,
                        ByVal Ny As Long,
                        ByVal Dx As Double,
                        ByVal Dy As Double,
                        ByVal Xmin As Double,
                        ByVal Ymin As Double,
                        ByVal Xh() As Double,
                        ByVal Yh() As Double,
                        ByVal Zh() As Double,
                        ByVal Lm() As Integer,
                        ByVal Nh As Long,
                        ByRef Nhdt As Long,
                        ByRef Qhres As Double)

        Dim Ci As Double
        Dim Cj As Double
        Dim iss As Integer
        Dim jss As Integer
        Dim Cfchk As Double
        Dim CfAx As Double
        Static k As Long
        Dim i As Long
        Dim j As Long

        Nhdt = 0
        Qhres = 0.0

        For k = 1 To Nh

            Call Gridij(Xh(k), Yh(k), i, j, Ci, Cj, iss, jss, Nx, Ny, Xmin, Ymin, Dx, Dy)
            If IFLG <> 0 Then GoTo M23

            Call Cfval9(f, i, j, Ci, Cj, iss, jss, Cfchk)
            CfAx = Cfchk - Zh(k)

            If Lm(k) <> 0 And CfAx * (Lm(k)) > 0 Then GoTo M23

            Qhres = Qhres + CfAx ^ 2
            Nhdt = Nhdt + 1

M23:    Next k

    End Sub

    ''' <summary>
    ''' Measures slope misfit. For each placed point the x and y stencils are applied to f and the
    ''' targets subtracted, and both squares go into Qdres. Nddt counts points, so Qdres / Nddt
    ''' averages two squared residuals per point.
    ''' </summary>
    Private Sub Rdvalue(ByRef f(,) As Double,
                        ByVal Nx As Long,
                        ByVal Ny As Long,
                        ByVal Dx As Double,
                        ByVal Dy As Double,
                        ByVal Xmin As Double,
                        ByVal Ymin As Double,
                        ByVal Xd() As Double,
                        ByVal Yd() As Double,
                        ByVal Dfdx() As Double,
                        ByVal Dfdy() As Double,
                        ByVal Nd As Long,
                        ByRef Nddt As Long,
                        ByRef Qdres As Double)

        Dim CfAx As Double
        Dim i As Long
        Dim j As Long
        Dim iss As Integer
        Dim jss As Integer
        Dim Ci As Double
        Dim Cj As Double
        Static k As Long
        Dim l As Integer
        Dim m As Integer

        Nddt = 0
        Qdres = 0.0
        For k = 1 To Nd

            Call Gridij(Xd(k), Yd(k), i, j, Ci, Cj, iss, jss, Nx, Ny, Xmin, Ymin, Dx, Dy)
            If IFLG <> 0 Then GoTo MNDT

            Call Cdfdx9(Ci, Cj, iss, jss, Dx)

            CfAx = -Dfdx(k)

            For l = 1 To 3
                For m = 1 To 3
                    CfAx = CfAx + C(l, m) * f(i + l - 2, j + m - 2)
                Next m
            Next l

            Qdres = Qdres + CfAx ^ 2

            ' Cdfdy9 overwrites C, so the x residual must be summed first.
            Call Cdfdy9(Ci, Cj, iss, jss, Dy)

            CfAx = -Dfdy(k)

            For l = 1 To 3
                For m = 1 To 3
                    CfAx = CfAx + C(l, m) * f(i + l - 2, j + m - 2)
                Next m
            Next l

            Qdres = Qdres + CfAx ^ 2

            Nddt = Nddt + 1
MNDT:
        Next k

    End Sub

    ''' <summary>
    ''' Solves for f in place: Nitr passes when any Lm is nonzero, one pass otherwise. Each pass
    ''' rebuilds and solves the system with data weight DviAlpha and slope weight DviAlpha*GammaH,
    ''' re-testing one-sided points against the previous f. It exits early with IFLG at 1 or 2,
    ''' keeping f from the last completed pass.
    ''' </summary>
    Public Sub Optimals(ByRef f(,) As Double,
                        ByVal Nx As Long,
                        ByVal Ny As Long,
                        ByVal Xmin As Double,
                        ByVal Ymin As Double,
                        ByVal Dx As Double,
                        ByVal Dy As Double,
                        ByVal Xh() As Double,
                        ByVal Yh() As Double,
                        ByVal Zh() As Double,
                        ByVal Lm() As Integer,
                        ByVal Nh As Long,
                        ByVal Xd() As Double,
                        ByVal Yd() As Double,
                        ByVal Dfdx() As Double,
                        ByVal Dfdy() As Double,
                        ByVal Nd As Long,
                        ByVal Pm1 As Double,
                        ByVal Pm2 As Double,
                        ByVal GammaH As Double,
                        ByVal AlphaMin As Double,
                        ByVal AlphaMax As Double,
                        ByVal Nitr As Double)

        Dim NdTmp As Long
        Dim NhTmp As Long
        Dim BetaH As Double

        Dim hChk As New HorizonCheck

        Dim IndxH As Integer

        Static i As Long
        Dim Ns As Long

        Dim Nb As Long
        Dim N1 As Long

        Dim Mult As Double
        Dim DvAlpha2 As Double
        Dim DviAlpha As Double

        Static j As Long
        Dim IndX As Long

        Dim Qj1 As Double
        Dim Qj2 As Double
        Dim Qhres As Double
        Dim Qdres As Double
        Dim Qhrn As Double
        Dim Qdrn As Double
        Dim Qhav As Double
        Dim Qdav As Double
        Dim Fl3 As Double
        Dim Fl4 As Double

        'Dimensiona le matrici utilizzate per l'interpolazione
        Ns = Nx
        If Ns < Ny Then Ns = Ny
        ' A needs Nx*Ny rows and band columns up to 2*Ny+3 (see Block9); sizing by Ns = max(Nx,
        ' Ny) covers both.
        ReDim A(Ns * Ns, 2L * Ns + 3)
        ReDim B(Ns * Ns)

        'Numero di incognite
        Nb = Nx * Ny
        ' Number of stored columns right of the diagonal, passed to SetMat and Bcholeski.
        N1 = 2L * Ny + 2

        IFLG = 3
        IndxH = 0
        ' IndxH is zero only when every Lm is zero, that is, when there are no one-sided points.
        For IndX = 1 To Nh
            IndxH = IndxH + Lm(IndX) ^ 2
        Next IndX

        If IndxH = 0 Then
            AlphaMax = AlphaMin
            Mult = 1.0
            Nitr = 1.0
        Else
            ' Geometric ramp from AlphaMin to AlphaMax: AlphaMin = 1, AlphaMax = 100 and Nitr = 3
            ' give Mult = 10 and weights 1, 10, 100.
            DvAlpha2 = 1.0 / (Nitr - 1.0)
            Mult = (AlphaMax / AlphaMin) ^ DvAlpha2
        End If

        ' Without slope data the slope weight is forced to zero.
        If Nd = 0 Then GammaH = 0.0

        Static q As Long
        For q = 1 To Nitr

            DviAlpha = AlphaMin * Mult ^ (q - 1.0)
            BetaH = DviAlpha * GammaH

            Call SetMat(Nb, N1, f, Nx, Ny, Xmin, Ymin, Dx, Dy, Pm1, Pm2, _
            DviAlpha, BetaH, Xh, Yh, Zh, Lm, Nh, NhTmp, Xd, Yd, Dfdx, _
            Dfdy, Nd, NdTmp)

            ' IFLG = 1 means SetMat placed too few data; f keeps its previous values.
            If IFLG = 1 Then Exit Sub
            Call Bcholeski(N1, Nb)
            If IFLG = 2 Then Exit Sub

            ' B now holds the solution; node (i, j) is unknown Ny*(i-1)+j, the order Block9 fills.
            For i = 1 To Nx
                For j = 1 To Ny
                    IndX = Ny * (i - 1) + j
                    f(i, j) = B(IndX)
                Next j
            Next i

            ' Diagnostics are recomputed every pass, but only the final pass's values are shown.
            Call Jvalue(f, Nx, Ny, Dx, Dy, Qj1, Qj2)
            Call Rhvalue(f, Nx, Ny, Dx, Dy, Xmin, Ymin, Xh, Yh, Zh, Lm, Nh, NhTmp, Qhres)

            Qhrn = 0.0
            ' Root-mean-square residual: Qhres = 8 over 2 used points gives Qhrn = 4 and Qhav = 2.
            If NhTmp <> 0 Then Qhrn = Qhres / NhTmp
            Qhav = Math.Sqrt(Qhrn)

            Qdrn = 0.0
            If Nd <> 0 Then
                Call Rdvalue(f, Nx, Ny, Dx, Dy, Xmin, Ymin, Xd, Yd, Dfdx, Dfdy, Nd, NdTmp, Qdres)
                If NdTmp <> 0 Then
                    Qdrn = Qdres / NdTmp
                    Qdav = Math.Sqrt(Qdrn)
                End If
            End If

            'Calcola funzionale e residui prima di passare ad iterazione successiva
            Fl3 = Pm1 * Qj1 + Pm2 * Qj2
            ' Fl4 weights the mean misfits by this pass's DviAlpha and BetaH, so it grows with the
            ' ramp even when the fit is unchanged.
            Fl4 = DviAlpha * Qhrn + BetaH * Qdrn
        Next q

        ' The form is created before the loop but shown only here, when the check box on frmMain
        ' is ticked.
        If frmMain.chkHorizonValue.Checked Then
            hChk.Show()
            With hChk
                .lblQj1.Text = Qj1
                .lblQj2.Text = Qj2
                .lblNhdt.Text = NhTmp
                .lblQhrn.Text = Qhrn
                .lblQhav.Text = Qhav
                .lblNddt.Text = NdTmp
                .lblQdrn.Text = Qdrn
                .lblQdav.Text = Qdav
                .lblQjRes.Text = Fl3 + Fl4
                .lblQj.Text = Fl3
                .lblRes.Text = Fl4
            End With

        End If

        IFLG = 0
        ' Releases the work arrays; the next call re-dimensions them.
        A = Nothing
        B = Nothing
    End Sub

    ''' <summary>
    ''' Zeroes B and the first Nband + 1 band columns of each row. It then adds the first-difference
    ''' terms if Pm1 is nonzero, the second-difference terms if Pm2 is nonzero, then value data,
    ''' then slope data. IFLG stays 1 unless at least one value point is placed and value points
    ''' plus twice the slope points reach 3.
    ''' </summary>
    Private Sub SetMat(ByVal Nmat As Long,
                       ByVal Nband As Long,
                       ByRef f(,) As Double,
                       ByVal Nx As Long,
                       ByVal Ny As Long,
                       ByVal Xmin As Double,
                       ByVal Ymin As Double,
                       ByVal Dx As Double,
                       ByVal Dy As Double,
                       ByVal Pm1 As Double,
                       ByVal Pm2 As Double,
                       ByVal AlphaH As Double,
                       ByRef BetaH As Double,
                       ByVal Xh() As Double,
                       ByVal Yh() As Double,
                       ByVal Zh() As Double,
                       ByVal Lm() As Integer,
                       ByVal Nh As Long,
                       ByRef Nhdt As Long,
                       ByVal Xd() As Double,
                       ByVal Yd() As Double,
                       ByVal Dfdx() As Double,
                       ByVal Dfdy() As Double,
                       ByVal Nd As Long,
                       ByRef Nddt As Long)

        Dim i As Long
        Dim j As Long

        IFLG = 1

        'Azzera le matrici

        For i = 1 To Nmat
            B(i) = 0
            For j = 1 To Nband + 1
                A(i, j) = 0
            Next j
        Next i

        If Pm1 <> 0 Then

            Call Jx(Nx, Ny, Dx, Dy, Pm1)
            Call Jy(Nx, Ny, Dx, Dy, Pm1)

        End If

        If Pm2 <> 0 Then

            Call Jxx(Nx, Ny, Dx, Dy, Pm2)
            Call Jxy(Nx, Ny, Dx, Dy, Pm2)
            Call Jyy(Nx, Ny, Dx, Dy, Pm2)

        End If

        ' Hmat reads f, so the one-sided tests use the grid from the previous pass, or the
        ' caller's f on the first pass.
        Call Hmat(f, Nx, Ny, Xmin, Ymin, Dx, Dy, Xh, Yh, Zh, Lm, Nh, Nhdt, AlphaH)
        Call Dmat(Nx, Ny, Xmin, Ymin, Dx, Dy, Xd, Yd, Dfdx, Dfdy, Nd, Nddt, BetaH)

        If Nhdt >= 1 Then

            ' Each slope point gives two equations. With only second-difference terms active, any
            ' plane a + b*x + c*y costs nothing, so three conditions are needed to fix it. One
            ' value point and one slope point give 1 + 2 = 3 and pass; two value points alone give
            ' 2 and fail.
            If Nhdt + 2 * Nddt >= 3 Then

                IFLG = 0

            End If

        End If

    End Sub

End Module
