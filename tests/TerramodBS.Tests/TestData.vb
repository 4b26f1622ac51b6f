''' <summary>
''' Data files on the plane z = 10 + 0.3 x - 0.2 y, over an 11 x 9 grid of step 10 from (0, 0)
''' with 4 x 4 B-spline cells, and a run of a job through frmMain.
''' </summary>
Friend Module TestData

    Friend Function Plane(ByVal x As Double, ByVal y As Double) As Double
        Return 10 + 0.3 * x - 0.2 * y
    End Function

    ''' <summary>
    ''' n depth points (Lm = 0) on the plane, scattered inside the grid, as data file lines.
    ''' </summary>
    Friend Function PlanePoints(ByVal n As Integer) As List(Of String)
        Dim lines As New List(Of String)
        For k = 1 To n
            Dim x As Double = 8 + (k * 37) Mod 84
            Dim y As Double = 7 + (k * 23) Mod 66
            lines.Add(String.Format(CultureInfo.InvariantCulture, "{0} {1} {2} 0", x, y, Plane(x, y)))
        Next
        Return lines
    End Function

    ''' <summary>
    ''' weights is the line Pm1 Pm2 Gamma AlphaMin AlphaMax Nitr.
    ''' </summary>
    Friend Function DataFile(ByVal points As List(Of String), ByVal slopes As List(Of String), Optional ByVal weights As String = "0 1 1 1 100 3") As String
        Dim path As String = System.IO.Path.GetTempFileName()
        File.WriteAllText(path, "11 9 0 0 10 10" & vbLf & weights & vbLf & "4 4" & vbLf & "21 17 0 0 5 5" & vbLf &
                          points.Count & vbLf & String.Join(vbLf, points) & vbLf &
                          slopes.Count & vbLf & String.Join(vbLf, slopes) & vbLf)
        Return path
    End Function

    ''' <summary>
    ''' Reads the data file into the form, clicks the jobs' buttons in turn, saves the surface and
    ''' returns the saved lines as X, Y, Z.
    ''' </summary>
    Friend Function RunJob(ByVal form As frmMain, ByVal dataPath As String, ByVal ParamArray jobs() As Func(Of frmMain, Button)) As List(Of Double())
        form.Show()
        form.ReadData(dataPath)
        For Each job In jobs
            job(form).PerformClick()
        Next
        Dim saved As String = System.IO.Path.GetTempFileName()
        form.SaveSurface(saved)
        Return File.ReadAllLines(saved).Select(Function(line) line.Split(" "c).Select(Function(w) Double.Parse(w, CultureInfo.InvariantCulture)).ToArray()).ToList()
    End Function

    Friend Function NodeValue(ByVal nodes As List(Of Double()), ByVal x As Double, ByVal y As Double) As Double
        Return nodes.Single(Function(p) p(0) = x AndAlso p(1) = y)(2)
    End Function
End Module
