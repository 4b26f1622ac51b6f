Public Class GridToGridTests

    <Fact>
    Public Sub Grid2GridReturnsABilinearSurfaceExactly()
        Dim h(6, 5) As Double, Xg(6) As Double, Yg(5) As Double
        Dim gd(,) As Double = Nothing, ImR(,) As Integer = Nothing, ImG(,) As Integer = Nothing, ImB(,) As Integer = Nothing
        For i = 1 To 6
            Xg(i) = (i - 1) * 10
        Next
        For j = 1 To 5
            Yg(j) = (j - 1) * 10
        Next

        ' Output grids that end on the last input node and past it. Grid2Grid clears h, so it is
        ' filled for each.
        For Each NxG As Long In {21L, 23L}
            For i = 1 To 6
                For j = 1 To 5
                    h(i, j) = Xg(i) * Yg(j) / 100 + 0.1 * Xg(i)
                Next
            Next

            G2g.Grid2Grid(6, 5, NxG, NxG - 4, 0, 0, 0, 0, 10, 10, 2.5, 2.5, Xg, Yg, gd, h, ImR, ImG, ImB)

            For i = 1 To NxG
                For j = 1 To NxG - 4
                    Dim x As Double = (i - 1) * 2.5, y As Double = (j - 1) * 2.5
                    Assert.InRange(gd(i, j) - (x * y / 100 + 0.1 * x), -0.000000001, 0.000000001)
                Next
            Next
        Next
    End Sub

    <Fact>
    Public Sub GridToGridJobResamplesTheSurface()
        Dim nodes = RunJob(New frmMain(), DataFile(PlanePoints(20), New List(Of String)), Function(form) form.btnHorizon, Function(form) form.btnGrid2Grid)
        Assert.Equal(21 * 17, nodes.Count)
        For i = 1 To 21
            For j = 1 To 17
                Assert.InRange(NodeValue(nodes, (i - 1) * 5, (j - 1) * 5) - Plane((i - 1) * 5, (j - 1) * 5), -0.000001, 0.000001)
            Next
        Next
    End Sub
End Class
