''' <summary>
''' Fits a smooth surface of bicubic B-splines on a uniform mx by my cell grid to scattered height
''' points and, optionally, to slope observations, then samples it onto an Nx by Ny output grid.
''' solve runs the fit as a loop. Each pass clears the module-level banded normal matrix A and right
''' side B, lets setbAh, setbAd and setJ add data, slope and roughness terms, and calls choles to
''' solve for the coefficients c. The misfit and roughness routines then score that c. Because
''' setbAh picks which one-sided points to include from the previous pass's c, c persists between
''' passes and the call order matters.
''' </summary>
Module BSHorizon
    ''' <summary>
    ''' Upper half of the symmetric banded normal matrix: row k belongs to coefficient k, and column
    ''' d holds its coupling to coefficient k+d-1, so column 1 is the diagonal. choles overwrites it
    ''' with its factor.
    ''' </summary>
    Private A(,) As Double '//2D array of doubles
    ''' <summary>
    ''' Right-hand side of the normal equations; choles replaces it with the forward-substituted
    ''' vector.
    ''' </summary>
    Private B() As Double '//1D array of doubles
    ''' <summary>
    ''' Spline coefficients, flattened with x varying fastest in rows of mx+3, so cell-local index
    ''' ia,ja maps to ia+(ja-1)*(mx+3). Written by choles and read by every evaluation routine.
    ''' </summary>
    Private c() As Double '//1D array of doubles
    ''' <summary>
    ''' neq is (mx+3)*(my+3); nbs is the band width in columns, covering offsets 0 through
    ''' 3*(mx+3)+3.
    ''' </summary>
    Private neq, nbs As Long '// number of equations and band width
    ''' <summary>
    ''' Cell width and height, set in solve before any other routine runs, since all of them use
    ''' these.
    ''' </summary>
    Private Hx, Hy As Double 'spacing

    'declare subroutines that solve the model grid
    Public Sub solve(ByRef f(,) As Double, mx As Integer, my As Integer, Nx As Long, Ny As Long, Xmin As Double, Ymin As Double, Xmax As Double, Ymax As Double, Dx As Double, Dy As Double, Xh() As Double, Yh() As Double, Zh() As Double, Lm() As Integer, Nh As Long, Xd() As Double, Yd() As Double, Dfdx() As Double, Dfdy() As Double, Nd As Long, Pm1 As Double, Pm2 As Double, Gam As Double, AlpMin As Double, AlpMax As Double, Nitr As Long)

        'declare variables
        Dim Rh As Double
        Dim Jsum As Double
        Dim QRh As Double, QRhav As Double, QRd As Double, QRdav As Double
        Dim QJx As Double, QJy As Double
        Dim QJxx As Double, QJxy As Double, QJyy As Double
        Dim QJ1 As Double, QJ2 As Double, QJ As Double
        Dim bspx(4) As Double, bspy(4) As Double
        Dim i2, j2 As Int64
        Static k, k1, itr As Int64
        Dim l, k2 As Int64, ntot As Integer, s As Long
        Dim Xi, Yj As Double, Rh2 As Double, alpha As Double

        '// count neighbourhood data points
        Dim Nhdt As Long
        Dim Nddt As Long

        Dim Eln, Elc As Double

        '// define xvals and Yvals
        Dim Xvals(Nx), Yvals(Ny) As Double

        '// calculate intermediate values
        ntot = 0
        ' Sums Lm squared, so ntot is zero exactly when no point carries a one-sided flag; for
        ' flags of -1, 0 or 1 it counts the flagged points.
        For k = 1 To Nh
            ntot = ntot + (Math.Pow(Lm(k), 2))
        Next

        ' Without one-sided points the set of fitted points never changes, so one pass at alpha =
        ' AlpMin suffices; Nitr is a by-value copy, so the caller's value is untouched.
        If ntot = 0 Then
            Eln = 1
            Nitr = 1
        Else
            ' Geometric step so alpha runs from AlpMin on the first pass to AlpMax on pass Nitr;
            ' e.g. AlpMin 1, AlpMax 100, Nitr 3 gives Eln 10 and alpha 1, 10, 100. This branch
            ' needs Nitr of at least 2.
            Elc = 1 / (Nitr - 1)
            Eln = Math.Pow(AlpMax / (AlpMin), Elc)
        End If

        'avoid intermediate smoothing if no new derivative observations
        If Nd = 0 Then Gam = 0

        '// set up matrix sizes based on grid spacing
        Hx = (Xmax - Xmin) / (mx)
        Hy = (Ymax - Ymin) / (my)
        ' Cubic B-splines on mx cells need mx+3 basis functions per axis, one coefficient per
        ' tensor-product pair; e.g. mx = my = 4 gives 49 equations.
        neq = (mx + 3) * (my + 3) '// number of equations
        ' Two coefficients interact only if their x and y indices differ by at most 3, so the
        ' largest offset is 3+3*(mx+3), plus one column for the diagonal; for mx = 4 that is 25.
        nbs = (mx + 3) * 3 + 4

        '// allocate variables for observations
        ReDim A(neq, nbs)
        ' Arrays get an unused index 0; every routine indexes from 1.
        ReDim B(neq), c(neq)

        '// set coeffs to zero
        For k = 1 To neq
            ' The first pass's setbAh evaluates the surface from these zeros, so each residual is
            ' -Zh, and a one-sided point is fitted on that pass when Lm*Zh is zero or positive.
            c(k) = 0
        Next

        For itr = 1 To Nitr
            ' Data weight for this pass; larger alpha pulls the fit toward the observations
            ' relative to the roughness penalty, which setJ adds without alpha.
            alpha = AlpMin * (Math.Pow(Eln, itr - 1))
            ' A and B are rebuilt from scratch each pass because the set of included one-sided
            ' points may change with c.
            For k = 1 To neq
                B(k) = 0
                For k1 = 1 To nbs
                    A(k, k1) = 0
                Next
            Next
            ' Order matters: both data routines read c from the previous pass before choles
            ' overwrites it; setJ only adds to A.
            Call setbAh(mx, my, Xh, Yh, Zh, Lm, Nh, Xmin, Xmax, Ymin, Ymax, alpha, Nhdt)
            Call setbAd(mx, my, Xd, Yd, Dfdx, Dfdy, Nd, Xmin, Xmax, Ymin, Ymax, alpha, Gam, Nddt)
            Call setJ(mx, my, Pm1, Pm2)
            Call choles()
            ' Scores the freshly solved c against the same height points and slopes.
            Call Rhvalue(mx, my, Xh, Yh, Zh, Lm, Nh, Xmin, Xmax, Ymin, Ymax, Nhdt, QRh, QRhav)
            Call Rdvalue(mx, my, Xd, Yd, Dfdx, Dfdy, Nd, Xmin, Xmax, Ymin, Ymax, Nddt, QRd, QRdav)
            Call Jvalue(mx, my, Pm1, Pm2, QJx, QJy, QJxx, QJxy, QJyy, QJ1, QJ2, QJ)
            ' Total data misfit, with slope misfit weighted by Gam, which is zero when there are
            ' no slope observations.
            Rh = QRh + (Gam * QRd)
            Rh2 = alpha * Rh

            Jsum = QJ + Rh2
        Next

        '// create a generalised x, y grid based on function definitions
        '// and gridded x data

        '// create x and y values based on dx and dy - replaces the Grids
        For k = 1 To Nx
            ' Output node k sits at Xmin+(k-1)*Dx, so node 1 is Xmin; nodes need not align with
            ' spline cells.
            Xvals(k) = Xmin + ((k - 1) * Dx)
        Next
        For k1 = 1 To Ny
            Yvals(k1) = Ymin + ((k1 - 1) * Dy)
        Next

        '// construct predicted grid array
        For i2 = 1 To Nx
            For j2 = 1 To Ny
                ' Cell index from 1; e.g. Xmin 0, Hx 2 and x 7 give cell 4 with local coordinate
                ' Xi = 3.5 - 3 = 0.5.
                k2 = Int((Xvals(i2) - Xmin) / Hx) + 1
                l = Int((Yvals(j2) - Ymin) / Hy) + 1
                ' A node exactly on Xmax or Ymax would land in cell mx+1, which has no
                ' coefficients; pulling it back gives local coordinate 1 in the last cell.
                If k2 = mx + 1 Then k2 = mx
                If l = my + 1 Then l = my
                Xi = ((Xvals(i2) - Xmin) / Hx) - (k2 - 1)
                Yj = ((Yvals(j2) - Ymin) / Hy) - (l - 1)
                bspl(Xi, Hx, 0, bspx)
                bspl(Yj, Hy, 0, bspy)
                f(i2, j2) = 0
                For k1 = 0 To 3
                    For k = 0 To 3
                        ' Index of the coefficient whose basis is k-th in x and k1-th in y over
                        ' this cell; the 16 coefficients covering a cell start at k2 +
                        ' (l-1)*(mx+3).
                        s = k2 + k + ((l - 1) + k1) * (mx + 3)
                        ' Basis order is reversed: offset 0 pairs with bn(4) = (1-r)^3/6, the
                        ' piece that vanishes at the cell's far edge.
                        f(i2, j2) = f(i2, j2) + (c(s) * bspx(4 - k) * bspy(4 - k1))
                    Next
                Next
            Next
        Next

    End Sub

    ''' <summary>
    ''' Fills bn(1..4) with the four uniform cubic B-spline pieces at local coordinate r in [0,1],
    ''' or their first or second derivatives when ider is 1 or 2, divided by h or h^2 to turn
    ''' r-derivatives into real units. bn(4) belongs to the leftmost overlapping basis function and
    ''' bn(1) to the rightmost. For ider 0 the values sum to 1, e.g. r = 0 gives 0, 1/6, 4/6, 1/6;
    ''' derivative values sum to 0. Any other ider leaves bn untouched.
    ''' </summary>
    Private Sub bspl(r As Double, h As Double, ider As Long, bn() As Double)

        'declare variables
        Dim h2 As Double, h3 As Double

        '// cubic B-splines for calculating the smoothing matrix
        If ider = 0 Then
            h3 = 1 / 6
            bn(1) = (r ^ 3) * h3
            bn(2) = (3 * (-r ^ 3 + r ^ 2 + r) + 1) * h3
            bn(3) = ((3 * r ^ 3) - (6 * r ^ 2) + 4) * h3
            bn(4) = (-r ^ 3 + 3 * (r ^ 2 - r) + 1) * h3
        ElseIf ider = 1 Then
            ' bn(1) is the r-derivative of r^3/6, namely r^2/2, times 1/h.
            h2 = 1 / 2 / h
            bn(1) = r ^ 2 * h2
            bn(2) = (-3 * r ^ 2 + 2 * r + 1) * h2
            bn(3) = (3 * r ^ 2 - 4 * r) * h2
            bn(4) = (-r ^ 2 + 2 * r - 1) * h2
        ElseIf ider = 2 Then
            h2 = 1 / (h ^ 2)
            bn(1) = r * h2
            bn(2) = (-3 * r + 1) * h2
            bn(3) = (3 * r - 2) * h2
            bn(4) = (1 - r) * h2
        End If
    End Sub

    ''' <summary>
    ''' Adds alpha-weighted least-squares terms for in-box height points to A and B: the outer
    ''' product of a point's 16 basis values goes to A and basis times Zh to B. Points with Lm = 0
    ''' always enter; a point with nonzero Lm enters only if residual h - Zh is zero or has the
    ''' opposite sign to Lm, judged with the previous pass's c. E.g. Lm = 1, Zh 5 and surface 3 give
    ''' -2, so it is fitted; surface 6 gives +1, so it is skipped.
    ''' </summary>
    Private Sub setbAh(mx As Integer, my As Integer, xh() As Double, yh() As Double, zh() As Double, lm() As Integer, nh As Long, xmin As Double, xmax As Double, ymin As Double, ymax As Double, alp As Double, nhdt As Long)

        '// Bspline coefficients and spline coefficients of roughness matrices
        Dim y, za, ib, ir, d, ia, ja, x, i, e As Long
        Dim bspx(4) As Double, bspy(4) As Double
        Dim xi, yj, h, bh, h2 As Double

        '// calculate lengths of neighbourhood
        nhdt = 0
        ' Counts in-box points before any Lm test; the weight alp/nhdt below spreads alpha over
        ' all of them, including one-sided points that the fit then skips.
        For i = 1 To nh
            If xh(i) >= xmin And xh(i) <= xmax And yh(i) >= ymin And yh(i) <= ymax Then nhdt = nhdt + 1
        Next

        '// calculate B-spline coefficients and fitting errors
        bh = alp / nhdt

        '// add observations to B and A
        For i = 1 To nh
            If xh(i) >= xmin And xh(i) <= xmax And yh(i) >= ymin And yh(i) <= ymax Then
                ia = Int((xh(i) - xmin) / Hx) + 1
                ja = Int((yh(i) - ymin) / Hy) + 1

                If ia = mx + 1 Then ia = mx
                If ja = my + 1 Then ja = my
                xi = ((xh(i) - xmin) / Hx) - (ia - 1)
                yj = ((yh(i) - ymin) / Hy) - (ja - 1)

                Call bspl(xi, Hx, 0, bspx)
                Call bspl(yj, Hy, 0, bspy)
                h = 0
                For za = 0 To 3
                    For x = 0 To 3
                        ' Current surface height at the point, from the previous pass's
                        ' coefficients.
                        ib = ia + x + ((ja - 1) + za) * (mx + 3)
                        h = h + c(ib) * bspx(4 - x) * bspy(4 - za)
                    Next
                Next
                h2 = h - zh(i)
                If (lm(i) = 0 Or (h2 * lm(i)) <= 0) Then
                    For za = 0 To 3
                        For x = 0 To 3
                            ir = ia + x + ((ja - 1) + za) * (mx + 3)
                            ' Only upper-band entries are written; the lower triangle follows by
                            ' symmetry.
                            B(ir) = B(ir) + bh * bspx(4 - x) * bspy(4 - za) * zh(i)
                            For y = 0 To 3
                                For e = 0 To 3
                                    ' d is column index minus row index plus 1, i.e. the band
                                    ' column; e.g. x = 0, e = 1 and the same y give d = 2, the
                                    ' next coefficient. Pairs with d below 1 lie under the
                                    ' diagonal and are stored when the other coefficient is the
                                    ' row.
                                    d = e - x + 1 + (y - za) * (mx + 3)
                                    If d > 0 Then
                                        A(ir, d) = A(ir, d) + bh * bspx(4 - x) * bspy(4 - za) * bspx(4 - e) * bspy(4 - y)
                                    End If
                                Next
                            Next
                        Next
                    Next
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Adds Gam-weighted least-squares terms for slope observations: the x-slope row uses
    ''' x-derivative times y-value bases, the y-slope row the reverse, and both outer products and
    ''' targets go into the same band of A and into B. Nddt is returned by reference and later
    ''' serves Rdvalue as its divisor. Nothing is added when Nd is 0.
    ''' </summary>
    Private Sub setbAd(mx As Integer, my As Integer, Xd() As Double, Yd() As Double, Dfdx() As Double, Dfdy() As Double, Nd As Long, Xmin As Double, Xmax As Double, Ymin As Double, Ymax As Double, Alp As Double, Gam As Double, ByRef Nddt As Long)

        '// Bspline coefficients and spline coefficients of gradient roughness matrices
        'declare variables
        Static i As Int64
        Dim ia, ja, j, l, m, k, k1, m1 As Int64
        Dim bspx(4) As Double, bspx1(4) As Double, bspy(4) As Double, bspy1(4) As Double
        Dim xi, yj, bh As Double

        '// count neighbourhood data points
        Nddt = 0


        If (Not Nd = 0) Then 'avoid when no new derivative observations

            For i = 1 To Nd
                If (Xd(i) >= Xmin And Xd(i) <= Xmax And Yd(i) >= Ymin And Yd(i) <= Ymax) Then Nddt = Nddt + 1
            Next

            ' Each in-box slope point gets alp*Gam/Nddt, so Gam sets the slope term's share
            ' relative to the height term.
            bh = Alp * Gam / Nddt

            For i = 1 To Nd
                If (Xd(i) >= Xmin And Xd(i) <= Xmax And Yd(i) >= Ymin And Yd(i) <= Ymax) Then

                    ia = Int((Xd(i) - Xmin) / Hx) + 1
                    ja = Int((Yd(i) - Ymin) / Hy) + 1

                    If ia = mx + 1 Then ia = mx
                    If ja = my + 1 Then ja = my
                    xi = ((Xd(i) - Xmin) / Hx) - (ia - 1)
                    yj = ((Yd(i) - Ymin) / Hy) - (ja - 1)

                    Call bspl(xi, Hx, 0, bspx)
                    ' The same local xi feeds value and derivative bases, giving 16 coefficient
                    ' sensitivities for each slope component.
                    Call bspl(xi, Hx, 1, bspx1)
                    Call bspl(yj, Hy, 0, bspy)
                    Call bspl(yj, Hy, 1, bspy1)

                    For l = 0 To 3
                        For j = 0 To 3
                            m = ia + j + ((ja - 1) + l) * (mx + 3)
                            ' Same band layout as setbAh: m is the row, and column m1 holds the
                            ' offset plus one.
                            B(m) = B(m) + (bh * bspx1(4 - j) * bspy(4 - l) * Dfdx(i)) + (bh * bspx(4 - j) * bspy1(4 - l) * Dfdy(i))
                            For k1 = 0 To 3
                                For k = 0 To 3
                                    m1 = k - j + 1 + (k1 - l) * (mx + 3)
                                    If m1 > 0 Then
                                        '// merge both forumulae into one (add the x parts)
                                        A(m, m1) = A(m, m1) + (bh * bspx1(4 - j) * bspy(4 - l) * bspx1(4 - k) * bspy(4 - k1)) + (bh * bspx(4 - j) * bspy1(4 - l) * bspx(4 - k) * bspy1(4 - k1))
                                    End If
                                Next
                            Next
                        Next
                    Next
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' Adds the roughness penalty to A, independent of the data and of alpha. For each coefficient
    ''' row Nw it takes per-axis tables from integral and adds five weighted tensor products, two
    ''' scaled by pm1 and three by pm2. Jvalue evaluates the same quadratic form for a given c.
    ''' </summary>
    Private Sub setJ(mx As Integer, my As Integer, pm1 As Double, pm2 As Double)
        '// setJ........
        '// Calculate J spline coefficients for the smoothing matrix included in
        '// A matrix

        'declare variables
        Dim ffix(4), ffiy(4), ffixx(4), ffix1(4), ffiy1(4), ffiyy(4) As Double
        Static i, j As Long
        Dim Nw, NSx, NSy As Long
        Dim dj1, dj2, dj3, dj4, dj5 As Double

        ' dj1 and dj2 carry pm1, dj3 to dj5 carry pm2, and dj4 already includes the 2 that Jvalue
        ' applies to QJxy.
        dj1 = pm1 * (Hy / Hx) / (mx * my)
        dj2 = pm1 * (Hx / Hy) / (mx * my)
        dj3 = pm2 * Hy / Hx ^ 3
        dj4 = 2 * pm2 / (Hx * Hy)
        dj5 = pm2 * Hx / (Hy ^ 3)

        For j = 1 To my + 3

            Call integral(my, 0, j, ffiy)
            Call integral(my, 1, j, ffiy1)
            Call integral(my, 2, j, ffiyy)
            ' Basis functions at the far end have fewer neighbours ahead: NSy drops to 3, 2, 1 for
            ' j = my+1, my+2, my+3, so no band column points past the last coefficient.
            NSy = 4 : If j >= my + 1 Then NSy = my + 4 - j

            For i = 1 To mx + 3

                Call integral(mx, 0, i, ffix)
                Call integral(mx, 1, i, ffix1)
                Call integral(mx, 2, i, ffixx)
                ' Row of A for basis (i, j).
                Nw = i + (j - 1) * (mx + 3)
                NSx = 4 : If i >= mx + 1 Then NSx = mx + 4 - i

                ' The five calls pair x and y table orders as first/zero, zero/first, second/zero,
                ' first/first and zero/second.
                Call setJtmp(mx, dj1, Nw, NSx, NSy, ffix1, ffiy)
                Call setJtmp(mx, dj2, Nw, NSx, NSy, ffix, ffiy1)
                Call setJtmp(mx, dj3, Nw, NSx, NSy, ffixx, ffiy)

                Call setJtmp(mx, dj4, Nw, NSx, NSy, ffix1, ffiy1)
                Call setJtmp(mx, dj5, Nw, NSx, NSy, ffix, ffiyy)

            Next
        Next
    End Sub

    ''' <summary>
    ''' Adds w*ffix(a1)*ffiy(b1) to the coupling between basis (i, j) at row ia and basis (i+a1-1,
    ''' j+b1-1), stored at band column se. The crossed pair (i+a1-1, j) with (i, j+b1-1) has the
    ''' same product, so it is added to that row as well.
    ''' </summary>
    Private Sub setJtmp(mx As Integer, w As Double, ia As Long, NSx As Long, NSy As Long, ByRef ffix() As Double, ByRef ffiy() As Double)


        Dim c1 As Double
        Static se, se1, se2, a1, b1 As Long
        For b1 = 1 To NSy
            For a1 = 1 To NSx
                se = a1 + (b1 - 1) * (mx + 3)
                c1 = w * ffix(a1) * ffiy(b1)
                A(ia, se) = A(ia, se) + c1
                'exterior positive definite terms if a1 > 1 and b1 > 1
                If b1 >= 2 And a1 >= 2 Then
                    ' Example with stride 7, a1 = 2, b1 = 2: se = 9 links ia to ia+8, and the
                    ' crossed pair is row ia+1, column 7, linking ia+1 to ia+7.
                    se1 = ia + a1 - 1
                    se2 = se - 2 * (a1 - 1)
                    A(se1, se2) = A(se1, se2) + c1
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Returns in ffi(1..4) fixed per-axis values for basis function ia paired with itself and its
    ''' next three neighbours, for derivative order ider. Rows for ia 1 to 3 and m+1 to m+3 differ
    ''' from the interior row used for every other ia; the last three rows zero the entries for
    ''' neighbours beyond m+3. Values depend only on position along the axis, not on cell size,
    ''' which the callers' weights supply.
    ''' </summary>
    Private Sub integral(m As Long, ider As Long, ia As Long, ByRef ffi() As Double)

        If ider = 0 Then
            If ia = 1 Then
                ffi(1) = 0.003968253968253968
                ffi(2) = 0.025595238095238095
                ffi(3) = 0.011904761904761904
                ffi(4) = 0.0001984126984126984
            ElseIf ia = 2 Then
                ffi(1) = 0.2396825396825397
                ffi(2) = 0.21071428571428572
                ffi(3) = 0.023809523809523808
                ffi(4) = 0.0001984126984126984
            ElseIf ia = 3 Then
                ffi(1) = 0.4753968253968254
                ffi(2) = 0.2363095238095238
                ffi(3) = 0.023809523809523808
                ffi(4) = 0.0001984126984126984
            ElseIf ia = m + 1 Then
                ffi(1) = 0.4753968253968254
                ffi(2) = 0.21071428571428572
                ffi(3) = 0.011904761904761904
                ffi(4) = 0
            ElseIf ia = m + 2 Then
                ffi(1) = 0.2396825396825397
                ffi(2) = 0.025595238095238095
                ffi(3) = 0
                ffi(4) = 0
            ElseIf ia = m + 3 Then
                ffi(1) = 0.003968253968253968
                ffi(2) = 0
                ffi(3) = 0
                ffi(4) = 0
            Else
                ffi(1) = 0.4793650793650794
                ffi(2) = 0.2363095238095238
                ffi(3) = 0.023809523809523808
                ffi(4) = 0.0001984126984126984
            End If
        ElseIf ider = 1 Then
            If ia = 1 Then
                ffi(1) = 0.05
                ffi(2) = 0.058333333333333334
                ffi(3) = -0.1
                ffi(4) = -0.008333333333333333
            ElseIf ia = 2 Then
                ffi(1) = 0.3333333333333333
                ffi(2) = -0.18333333333333332
                ffi(3) = -0.2
                ffi(4) = -0.008333333333333333
            ElseIf ia = 3 Then
                ffi(1) = 0.6166666666666667
                ffi(2) = -0.125
                ffi(3) = -0.2
                ffi(4) = -0.008333333333333333
            ElseIf ia = m + 1 Then
                ffi(1) = 0.6166666666666667
                ffi(2) = -0.18333333333333332
                ffi(3) = -0.1
                ffi(4) = 0
            ElseIf ia = m + 2 Then
                ffi(1) = 0.3333333333333333
                ffi(2) = 0.058333333333333334
                ffi(3) = 0
                ffi(4) = 0
            ElseIf ia = m + 3 Then
                ffi(1) = 0.05
                ffi(2) = 0
                ffi(3) = 0
                ffi(4) = 0
            Else
                ffi(1) = 0.6666666666666666
                ffi(2) = -0.125
                ffi(3) = -0.2
                ffi(4) = -0.008333333333333333
            End If
        ElseIf ider = 2 Then
            If ia = 1 Then
                ffi(1) = 0.3333333333333333
                ffi(2) = -0.5
                ffi(3) = 0
                ffi(4) = 0.16666666666666666
            ElseIf ia = 2 Then
                ffi(1) = 1.3333333333333333
                ffi(2) = -1
                ffi(3) = 0
                ffi(4) = 0.16666666666666666
            ElseIf ia = 3 Then
                ffi(1) = 2.3333333333333335
                ffi(2) = -1.5
                ffi(3) = 0
                ffi(4) = 0.16666666666666666
            ElseIf ia = m + 1 Then
                ffi(1) = 2.3333333333333335
                ffi(2) = -1
                ffi(3) = 0
                ffi(4) = 0
            ElseIf ia = m + 2 Then
                ffi(1) = 1.3333333333333333
                ffi(2) = -0.5
                ffi(3) = 0
                ffi(4) = 0
            ElseIf ia = m + 3 Then
                ffi(1) = 0.3333333333333333
                ffi(2) = 0
                ffi(3) = 0
                ffi(4) = 0
            Else
                ffi(1) = 2.6666666666666665
                ffi(2) = -1.5
                ffi(3) = 0
                ffi(4) = 0.16666666666666666
            End If
        End If
    End Sub

    ''' <summary>
    ''' Solves A c = B in place by banded Cholesky on the stored upper band: A becomes the upper
    ''' factor U with A(i, k) = U(i, i+k-1), B becomes the solution of U-transpose y = B by forward
    ''' substitution in the same sweep, and a backward sweep writes c. Every diagonal square root
    ''' needs a positive argument, so A must be positive definite.
    ''' </summary>
    Private Sub choles()
        '# uses: neq, nbs, A, B, C
        '# modifies: A, B, C
        '# solves array A in situ

        'declare variables
        Dim i, j, k, l, m, ia, k1, k2, k3 As Long
        Dim f As Double
        Dim dt1, dt2 As Double

        ' Row 1 has no earlier rows, so it is only scaled by its diagonal.
        A(1, 1) = Math.Sqrt(A(1, 1))

        '// normalise B first entry
        B(1) = B(1) / A(1, 1)

        For k = 2 To nbs
            A(1, k) = A(1, k) / A(1, 1)
        Next
        For i = 2 To neq
            j = i - 1
            If (i >= nbs) Then
                ' l is the first row whose band still reaches column i, i.e. max(1, i-nbs+1).
                l = i - nbs + 1
            Else
                l = 1
            End If
            dt1 = 0.0
            ' A(k, i-k+1) is U(k, i); their squares are subtracted to get the diagonal.
            For k = l To j
                m = i - k + 1
                dt1 = dt1 + A(k, m) ^ 2
            Next
            A(i, 1) = Math.Sqrt(A(i, 1) - dt1)
            ' ia caps the row's band at the last column neq; e.g. neq = 49, nbs = 25 and i = 40
            ' leave 10 entries.
            If (neq - i >= nbs) Then
                ia = nbs
            Else
                ia = neq - i + 1
            End If
            If (ia <> 0) Then
                For k = 2 To ia
                    '// begin compressed array handling here
                    If (i >= nbs) Then
                        ' j is the first row whose band reaches column i+k-1, i.e. max(1,
                        ' i+k-nbs); both branches compute that.
                        j = l + k - 1
                    Else
                        If (k > nbs - i) Then
                            j = k - (nbs - i)
                        Else
                            j = 1
                        End If
                    End If
                    dt1 = 0.0
                    If (j <= i - 1) Then
                        For k1 = j To i - 1
                            k2 = i - k1 + 1
                            ' k2 and k3 are the band columns of U(k1, i) and U(k1, i+k-1).
                            k3 = k2 + k - 1
                            dt1 = dt1 + A(k1, k2) * A(k1, k3)
                        Next
                    End If
                    A(i, k) = (A(i, k) - dt1) / A(i, 1)
                Next
            End If
            ' Forward substitution for row i, using the now finished column i of U.
            f = 0.0
            For k = l To i - 1
                m = i - k + 1
                f = f + A(k, m) * B(k)
            Next
            B(i) = (B(i) - f) / A(i, 1)
        Next

        ' Back substitution starts from the last unknown; j then runs from neq-1 down to 1.
        c(neq) = B(neq) / A(neq, 1)

        For i = 1 To neq - 1
            j = neq - i
            If i >= nbs Then
                ia = nbs
            Else
                ' Row j's band is cut at neq, so ia = min(nbs, neq-j+1) keeps c(j+k-1) in range.
                ia = i + 1
            End If
            dt2 = 0.0
            For k = 2 To ia
                l = j + k - 1
                dt2 = dt2 + A(j, k) * c(l)
            Next
            c(j) = (B(j) - dt2) / A(j, 1)
        Next
    End Sub

    ''' <summary>
    ''' Scores the solved surface against in-box height points: sums squared residuals of points
    ''' with Lm = 0 or a residual sign opposite to Lm, and returns their mean in QRh and its root in
    ''' QRhav. Nhdt is a by-value copy recounted for the included points only.
    ''' </summary>
    Private Sub Rhvalue(mx As Integer, my As Integer, Xh() As Double, Yh() As Double, Zh() As Double, Lm() As Integer, Nh As Long, Xmin As Double, Xmax As Double, Ymin As Double, Ymax As Double, Nhdt As Long, ByRef QRh As Double, ByRef QRhav As Double)

        '// roughness and average misfit measure to  horizons and surface
        'declare variables
        Dim bspx(4) As Double, bspy(4) As Double
        Dim ia, ja As Int64
        Static Im, i1, j1, ib As Int64
        Dim xi, yj, h, h2 As Double

        Nhdt = 0
        QRh = 0
        For Im = 1 To Nh
            If Xh(Im) >= Xmin And Xh(Im) <= Xmax And Yh(Im) >= Ymin And Yh(Im) <= Ymax Then
                ia = Int((Xh(Im) - Xmin) / Hx) + 1
                ja = Int((Yh(Im) - Ymin) / Hy) + 1

                If ia = (mx + 1) Then ia = mx
                If ja = (my + 1) Then ja = my
                xi = ((Xh(Im) - Xmin) / Hx) - (ia - 1)
                yj = ((Yh(Im) - Ymin) / Hy) - (ja - 1)

                Call bspl(xi, Hx, 0, bspx)
                Call bspl(yj, Hy, 0, bspy)

                h = 0
                For j1 = 0 To 3
                    For i1 = 0 To 3
                        ib = ia + i1 + ((ja - 1) + j1) * (mx + 3)
                        h = h + (c(ib) * bspx(4 - i1) * bspy(4 - j1))
                    Next
                Next

                h2 = h - Zh(Im)

                If (Lm(Im) = 0 Or (h2 * Lm(Im) < 0)) Then   'look at values only within specified range
                    QRh = QRh + (h2 ^ 2)    'sum of the squared differences
                    Nhdt = Nhdt + 1
                End If
            End If


        Next

        '// average misfit to observations
        QRh = QRh / Nhdt
        ' Example: residuals 1 and 3 give QRh 5 and QRhav about 2.24.
        QRhav = Math.Sqrt(QRh)

    End Sub

    ''' <summary>
    ''' Scores the solved surface's x and y slopes at in-box slope points against Dfdx and Dfdy.
    ''' Both components' squared errors are summed and divided by nddt, the count from setbAd, so
    ''' QRd is a per-point sum over both components and QRdav its root. With nd = 0 both are 0.
    ''' </summary>
    Private Sub Rdvalue(mx As Integer, my As Integer, xd() As Double, yd() As Double, dfdx() As Double, dfdy() As Double, nd As Long, xmin As Double, xmax As Double, ymin As Double, ymax As Double, nddt As Long, ByRef QRd As Double, ByRef QRdav As Double)

        '// this is a pretty self-explaining subroutine: all values are calculated right here...
        Dim bspx(4) As Double, bspx1(4) As Double, bspy(4) As Double, bspy1(4) As Double
        Dim Im, i1, j1, ib, ia, ja As Int64
        Dim xi, yj As Double

        Dim parx, pary, rd1, rd2, errdx, errdy As Double

        If nd = 0 Then
            QRd = 0
            QRdav = 0
        Else
            parx = 0.0 : pary = 0.0

            For Im = 1 To nd
                If Xd(Im) >= Xmin And Xd(Im) <= Xmax And Yd(Im) >= Ymin And Yd(Im) <= Ymax Then

                    ia = Int((Xd(Im) - Xmin) / Hx) + 1
                    ja = Int((Yd(Im) - Ymin) / Hy) + 1
                    If ia = (mx + 1) Then ia = mx
                    If ja = (my + 1) Then ja = my

                    xi = ((Xd(Im) - Xmin) / Hx) - (ia - 1)
                    yj = ((Yd(Im) - Ymin) / Hy) - (ja - 1)

                    Call bspl(xi, Hx, 0, bspx)
                    Call bspl(xi, Hx, 1, bspx1)
                    Call bspl(yj, Hy, 0, bspy)
                    Call bspl(yj, Hy, 1, bspy1)

                    rd1 = 0 : rd2 = 0
                    For j1 = 0 To 3
                        For i1 = 0 To 3
                            ib = ia + i1 + ((ja - 1) + j1) * (mx + 3)
                            ' rd1 is the surface's x-slope from x-derivative and y-value bases;
                            ' rd2 swaps them for the y-slope.
                            rd1 = rd1 + (c(ib) * bspx1(4 - i1) * bspy(4 - j1))
                            rd2 = rd2 + (c(ib) * bspx(4 - i1) * bspy1(4 - j1))
                        Next
                    Next
                    errdx = rd1 - Dfdx(Im)
                    errdy = rd2 - Dfdy(Im)

                    parx = parx + (errdx ^ 2)
                    pary = pary + (errdy ^ 2)

                End If

            Next

            ' Example: one point with errors 3 in x and 4 in y gives QRd 25 and QRdav 5.
            QRd = (parx + pary) / nddt
            QRdav = Math.Sqrt(QRd)
        End If

    End Sub

    ''' <summary>
    ''' Evaluates the roughness of the current c with the same tables and loops as setJ. Its weights
    ''' omit pm1, pm2 and the 2 in setJ's dj4; those are applied when combining, so QJ matches the
    ''' quadratic form setJ added to A. The five parts are returned separately too.
    ''' </summary>
    Private Sub Jvalue(mx As Integer, my As Integer, pm1 As Double, pm2 As Double, ByRef QJx As Double, ByRef QJy As Double, ByRef QJxx As Double, ByRef QJxy As Double, ByRef QJyy As Double, ByRef QJ1 As Double, ByRef QJ2 As Double, ByRef QJ As Double) 'Double
        '''# Calculate roughness measure
        'Declare variables
        Dim dj1, dj2, dj3, dj4, dj5 As Double
        Dim ffix(4), ffiy(4), ffixx(4), ffix1(4), ffiy1(4), ffiyy(4) As Double
        Dim i, j, NSx, NSy As Long

        'Instantiate variables

        dj1 = (Hy / Hx) / (mx * my)
        dj2 = (Hx / Hy) / (mx * my)
        dj3 = Hy / Hx ^ 3
        dj4 = 1 / (Hx * Hy)
        dj5 = Hx / Hy ^ 3

        '# Initialise first an second derivatives 
        QJx = 0
        QJy = 0
        QJxx = 0
        QJxy = 0
        QJyy = 0

        For j = 1 To my + 3
            Call integral(my, 0, j, ffiy)
            Call integral(my, 1, j, ffiy1)
            Call integral(my, 2, j, ffiyy)
            NSy = 4 : If j >= my + 1 Then NSy = my + 4 - j

            For i = 1 To mx + 3
                Call integral(mx, 0, i, ffix)
                Call integral(mx, 1, i, ffix1)
                Call integral(mx, 2, i, ffixx)
                NSx = 4 : If i >= mx + 1 Then NSx = mx + 4 - i
                Call Jtmp(mx, dj1, i, j, NSx, NSy, ffix1, ffiy, QJx)
                Call Jtmp(mx, dj2, i, j, NSx, NSy, ffix, ffiy1, QJy)
                Call Jtmp(mx, dj3, i, j, NSx, NSy, ffixx, ffiy, QJxx)
                Call Jtmp(mx, dj4, i, j, NSx, NSy, ffix1, ffiy1, QJxy)
                Call Jtmp(mx, dj5, i, j, NSx, NSy, ffix, ffiyy, QJyy)
            Next
        Next

        '# Calculate roughness measure
        QJ1 = QJx + QJy
        QJ2 = QJxx + 2 * QJxy + QJyy
        ' Example: pm1 = 1, pm2 = 0.5, QJ1 = 2 and QJ2 = 6 give QJ = 5.
        QJ = pm1 * (QJ1) + pm2 * (QJ2)
    End Sub

    ''' <summary>
    ''' Adds this row's share of c-transpose J c: each stored band entry between coefficients Nw and
    ''' I2 counts once on the diagonal and twice off it, since the lower triangle is not stored. The
    ''' crossed pair that setJtmp also writes is added the same way.
    ''' </summary>
    Private Sub Jtmp(mx As Long, w As Double, i1 As Long, j1 As Long, NSx As Long, NSy As Long, ffix() As Double, ffiy() As Double, ByRef QJ As Double)

        Dim a1, b1, Nw, th, j2, I2 As Int64
        Dim C1 As Double

        For b1 = 1 To NSy
            For a1 = 1 To NSx

                C1 = w * ffix(a1) * ffiy(b1)
                Nw = i1 + ((j1 - 1) * (mx + 3))
                I2 = i1 + a1 - 1 + ((j1 + b1 - 1 - 1) * (mx + 3))

                ' Only a1 = b1 = 1 is the diagonal entry.
                If (Nw = I2) Then
                    QJ = QJ + (c(Nw) * C1 * c(I2))
                Else
                    QJ = QJ + ((c(Nw) * C1 * c(I2)) * 2)

                    If (b1 <> 1) And (a1 <> 1) Then ' off-diagonal terms
                        j2 = i1 + a1 - 1 + ((j1 - 1) * (mx + 3))
                        th = i1 + ((j1 + b1 - 1 - 1) * (mx + 3))
                        QJ = QJ + ((c(j2) * C1 * c(th)) * 2)
                    End If
                End If

            Next
        Next
    End Sub

End Module
