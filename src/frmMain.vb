Public Class frmMain

    ' The data file's values (see README.md). Arrays are 1-based, as the modules read them.
    Private Nx, Ny As Long
    Private Xmin, Ymin, Dx, Dy As Double
    Private Pm1, Pm2, Gamma, AlphaMin, AlphaMax As Double
    Private Nitr As Long
    Private mx, my As Integer
    Private NxG, NyG As Long
    Private XminG, YminG, DxG, DyG As Double
    Private Nh, Nd As Long
    Private Xh(), Yh(), Zh(), Xd(), Yd(), Dfdx(), Dfdy() As Double
    Private Lm() As Integer

    ' The current surface: node (i, j) lies at SurfaceXmin + (i - 1) * SurfaceDx,
    ' SurfaceYmin + (j - 1) * SurfaceDy.
    Private f(,) As Double
    Private SurfaceNx, SurfaceNy As Long
    Private SurfaceXmin, SurfaceYmin, SurfaceDx, SurfaceDy As Double

    ''' <summary>
    ''' Reads a data file: numbers separated by white space, with a decimal point.
    ''' </summary>
    Friend Sub ReadData(ByVal path As String)
        Dim words As New Queue(Of String)(File.ReadAllText(path).Split(CType(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries))
        Dim number As Func(Of Double) = Function() Double.Parse(words.Dequeue(), CultureInfo.InvariantCulture)
        Dim k As Long

        Nx = number() : Ny = number() : Xmin = number() : Ymin = number() : Dx = number() : Dy = number()
        Pm1 = number() : Pm2 = number() : Gamma = number() : AlphaMin = number() : AlphaMax = number() : Nitr = number()
        mx = number() : my = number()
        NxG = number() : NyG = number() : XminG = number() : YminG = number() : DxG = number() : DyG = number()

        Nh = number()
        ReDim Xh(Nh), Yh(Nh), Zh(Nh), Lm(Nh)
        For k = 1 To Nh
            Xh(k) = number() : Yh(k) = number() : Zh(k) = number() : Lm(k) = number()
        Next

        Nd = number()
        ReDim Xd(Nd), Yd(Nd), Dfdx(Nd), Dfdy(Nd)
        For k = 1 To Nd
            Xd(k) = number() : Yd(k) = number() : Dfdx(k) = number() : Dfdy(k) = number()
        Next

        btnHorizon.Enabled = True
        btnBSpline.Enabled = True
    End Sub

    ''' <summary>
    ''' Writes the current surface one node per line as X Y Z, with a decimal point.
    ''' </summary>
    Friend Sub SaveSurface(ByVal path As String)
        Dim i, j As Long
        Using writer As New StreamWriter(path)
            For j = 1 To SurfaceNy
                For i = 1 To SurfaceNx
                    writer.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0} {1} {2}", SurfaceXmin + (i - 1) * SurfaceDx, SurfaceYmin + (j - 1) * SurfaceDy, f(i, j)))
                Next
            Next
        End Using
    End Sub

    Private Sub SetSurface(ByVal g(,) As Double, ByVal Nx As Long, ByVal Ny As Long, ByVal Xmin As Double, ByVal Ymin As Double, ByVal Dx As Double, ByVal Dy As Double)
        f = g
        SurfaceNx = Nx : SurfaceNy = Ny : SurfaceXmin = Xmin : SurfaceYmin = Ymin : SurfaceDx = Dx : SurfaceDy = Dy
        btnSave.Enabled = True
        btnGrid2Grid.Enabled = True
        ShowSurface()
    End Sub

    ''' <summary>
    ''' Opens a new ImageWindow that shows the current surface as a grey picture: node (i, j) at
    ''' pixel (i - 1, j - 1), the lowest value black and the highest white.
    ''' </summary>
    Private Sub ShowSurface()
        Dim i, j As Long
        Dim grey As Integer
        Dim low As Double = Double.MaxValue
        Dim high As Double = Double.MinValue
        For i = 1 To SurfaceNx
            For j = 1 To SurfaceNy
                low = Math.Min(low, f(i, j))
                high = Math.Max(high, f(i, j))
            Next
        Next

        Dim picture As New Bitmap(CInt(SurfaceNx), CInt(SurfaceNy))
        For i = 1 To SurfaceNx
            For j = 1 To SurfaceNy
                grey = If(high > low, CInt(255 * (f(i, j) - low) / (high - low)), 128)
                picture.SetPixel(i - 1, j - 1, Color.FromArgb(grey, grey, grey))
            Next
        Next

        Dim window As New ImageWindow()
        window.BackgroundImage = picture
        window.BackgroundImageLayout = ImageLayout.Stretch
        window.Show()
    End Sub

    Private Sub btnOpen_Click(sender As Object, e As EventArgs) Handles btnOpen.Click
        If dlgOpen.ShowDialog() = System.Windows.Forms.DialogResult.OK Then ReadData(dlgOpen.FileName)
    End Sub

    Private Sub btnHorizon_Click(sender As Object, e As EventArgs) Handles btnHorizon.Click
        Dim g(Nx, Ny) As Double
        Horizon.Optimals(g, Nx, Ny, Xmin, Ymin, Dx, Dy, Xh, Yh, Zh, Lm, Nh, Xd, Yd, Dfdx, Dfdy, Nd, Pm1, Pm2, Gamma, AlphaMin, AlphaMax, Nitr)
        SetSurface(g, Nx, Ny, Xmin, Ymin, Dx, Dy)
    End Sub

    Private Sub btnBSpline_Click(sender As Object, e As EventArgs) Handles btnBSpline.Click
        Dim g(Nx, Ny) As Double
        BSHorizon.solve(g, mx, my, Nx, Ny, Xmin, Ymin, Xmin + (Nx - 1) * Dx, Ymin + (Ny - 1) * Dy, Dx, Dy, Xh, Yh, Zh, Lm, Nh, Xd, Yd, Dfdx, Dfdy, Nd, Pm1, Pm2, Gamma, AlphaMin, AlphaMax, Nitr)
        SetSurface(g, Nx, Ny, Xmin, Ymin, Dx, Dy)
    End Sub

    ''' <summary>
    ''' Resamples the current surface onto the data file's output grid, which becomes the current
    ''' surface.
    ''' </summary>
    Private Sub btnGrid2Grid_Click(sender As Object, e As EventArgs) Handles btnGrid2Grid.Click
        Dim Xg(SurfaceNx), Yg(SurfaceNy) As Double
        Dim gd(,) As Double = Nothing
        Dim ImR(,) As Integer = Nothing, ImG(,) As Integer = Nothing, ImB(,) As Integer = Nothing
        Dim k As Long
        For k = 1 To SurfaceNx
            Xg(k) = SurfaceXmin + (k - 1) * SurfaceDx
        Next
        For k = 1 To SurfaceNy
            Yg(k) = SurfaceYmin + (k - 1) * SurfaceDy
        Next
        G2g.Grid2Grid(SurfaceNx, SurfaceNy, NxG, NyG, SurfaceXmin, SurfaceYmin, XminG, YminG, SurfaceDx, SurfaceDy, DxG, DyG, Xg, Yg, gd, f, ImR, ImG, ImB)
        SetSurface(gd, NxG, NyG, XminG, YminG, DxG, DyG)
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If dlgSave.ShowDialog() = System.Windows.Forms.DialogResult.OK Then SaveSurface(dlgSave.FileName)
    End Sub
End Class
