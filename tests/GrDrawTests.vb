Imports IntelliCAD.ApplicationServices.Core
Imports Sydevex.Maps.Dwg
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Xunit

Public Class GrDrawTests

    ''' <summary>
    ''' Captured once per test instance, so every helper below reads and changes the view and
    ''' temporary vectors of whichever document was active when the test class was built.
    ''' </summary>
    Private ReadOnly _editor As Editor = Application.DocumentManager.MdiActiveDocument.Editor

    ''' <summary>
    ''' Clearing the temporary vectors after setting the view means the assertions see only what the
    ''' call under test drew.
    ''' </summary>
    Private Sub SetView(x As Double, y As Double, width As Double, height As Double)
        _editor.SetCurrentView(New ViewTableRecord With {.CenterPoint = New Point2d(x, y), .Width = width, .Height = height})
        _editor.TemporaryVectors.Clear()
    End Sub

    ''' <summary>
    ''' Returned as a tuple so a whole view can be checked against one tuple literal with
    ''' Assert.Equal.
    ''' </summary>
    Private Function View() As (Double, Double, Double, Double)
        Dim current = _editor.GetCurrentView()
        Return (current.CenterPoint.X, current.CenterPoint.Y, current.Width, current.Height)
    End Function

    ''' <summary>
    ''' Coordinates are rounded to 9 decimals so floating-point noise from the arrow's trigonometry
    ''' does not break exact tuple equality.
    ''' </summary>
    Private Function Vectors() As (Double, Double, Double, Double, Integer)()
        Return _editor.TemporaryVectors.Select(Function(v) (Math.Round(v.FromPoint.X, 9), Math.Round(v.FromPoint.Y, 9), Math.Round(v.ToPoint.X, 9), Math.Round(v.ToPoint.Y, 9), v.Color)).ToArray()
    End Function

    <Fact>
    Public Sub DisplayPosition_RecentresAndMarksThePoint()
        SetView(0, 0, 600, 300)
        ' (1000, 0) is outside the 600 by 300 view centred on the origin, so the view moves its
        ' centre there and keeps its size; the mark is four arms from 30 to 5 units out plus a
        ' 3-unit cross, all colour 2.
        GrDraw.DisplayPosition(1000, 0)
        Assert.Equal((1000.0, 0.0, 600.0, 300.0), View())
        Assert.Equal({(1000.0, -30.0, 1000.0, -5.0, 2), (1000.0, 30.0, 1000.0, 5.0, 2), (970.0, 0.0, 995.0, 0.0, 2),
                      (1030.0, 0.0, 1005.0, 0.0, 2), (1000.0, -1.5, 1000.0, 1.5, 2), (998.5, 0.0, 1001.5, 0.0, 2)}, Vectors())
    End Sub

    <Fact>
    Public Sub DisplayPosition_KeepsTheViewOnAPointInsideAndGrowsASmallOne()
        SetView(0, 0, 600, 300)
        ' (10, 10) already lies inside the view, so centre and size stay as they were.
        GrDraw.DisplayPosition(10, 10)
        Assert.Equal((0.0, 0.0, 600.0, 300.0), View())
        SetView(0, 0, 4, 6)
        ' Here the 4 by 6 view is both recentred and enlarged to 10 by 10.
        GrDraw.DisplayPosition(100, 100)
        Assert.Equal((100.0, 100.0, 10.0, 10.0), View())
    End Sub

    <Fact>
    Public Sub DisplayDirection_DrawsAnArrowTowardsTheDirectionPoint()
        SetView(0, 0, 600, 300)
        ' The shaft ends at (1, 0), one unit from the base, although the direction point is 5
        ' units away.
        GrDraw.DisplayDirection(0, 0, 5, 0)
        ' 0.5 times sin 60 degrees, about 0.433, is the sideways offset of each barb's start,
        ' matching the values the vectors are rounded to.
        Dim barb = Math.Round(0.5 * Math.Sin(Math.PI / 3), 9)
        Assert.Equal({(0.0, 0.0, 1.0, 0.0, 2), (-0.25, barb, 1.0, 0.0, 2), (-0.25, -barb, 1.0, 0.0, 2)}, Vectors())
    End Sub

End Class
