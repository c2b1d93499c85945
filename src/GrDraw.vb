' Draws temporary on-screen markers in the active IntelliCAD drawing through the native acedGrDraw
' call. DisplayPosition brings a point into view and marks it with a crosshair, and
' DisplayDirection draws a small arrow from one point toward another. Both go through the private
' acedGrDraw wrapper, which picks the native library by host version, and draw in color 2 with
' highlight off.
Imports System.Runtime.InteropServices
Public Module GrDraw
    <DllImport("acad.exe", EntryPoint:="acedGrDraw", CallingConvention:=CallingConvention.Cdecl)>
    Private Function acedGrDraw2012(ByVal fromPoint As Double(), ByVal toPoint As Double(), ByVal color As Integer, ByVal hl As Integer) As Integer
    End Function

    <DllImport("accore.dll", EntryPoint:="acedGrDraw", CallingConvention:=CallingConvention.Cdecl)>
    Private Function acedGrDraw2013(ByVal fromPoint As Double(), ByVal toPoint As Double(), ByVal color As Integer, ByVal hl As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="SetFocus")>
    Private Function SetFocus(ByVal hWnd As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Display the DisplayPosition on the screen
    ''' </summary>
    ''' <param name="x">capture point</param>
    ''' <param name="y">capture point</param>
    Public Sub DisplayPosition(ByVal x As Double, ByVal y As Double)
        Dim editor = IntelliCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor
        Dim view = editor.GetCurrentView()
        ' True when the point lies strictly inside the view rectangle, centre ± half width and
        ' height; otherwise the view is recentred on the point, keeping its size but at least 10
        ' units each way.
        If Not (x < view.CenterPoint.X + view.Width / 2.0 And x > view.CenterPoint.X - view.Width / 2.0 And y < view.CenterPoint.Y + view.Height / 2.0 And y > view.CenterPoint.Y - view.Height / 2.0) Then
            Dim newView = New Teigha.DatabaseServices.ViewTableRecord()
            newView.CenterPoint = New Teigha.Geometry.Point2d(x, y)
            newView.Width = Math.Max(10, view.Width)
            newView.Height = Math.Max(10, view.Height)
            IntelliCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor.SetCurrentView(newView)
        Else
            IntelliCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor.SetCurrentView(view)
        End If

        ' Sizes come from the original view's smaller side: for a 600 by 400 view each arm runs
        ' from 40 to about 6.7 units from the point, and the centre cross spans ±2 units.
        Dim minOfWidthAndHeight As Double = Math.Min(view.Width, view.Height)
        Dim fp As Double() = New Double(2) {x, y - (minOfWidthAndHeight / 10), 0.0}
        Dim tp As Double() = New Double(2) {x, y - (minOfWidthAndHeight / 60), 0.0}
        acedGrDraw(fp, tp, 2, 0)

        fp = New Double() {x, y + (minOfWidthAndHeight / 10), 0.0}
        tp = New Double() {x, y + (minOfWidthAndHeight / 60), 0.0}
        acedGrDraw(fp, tp, 2, 0)

        fp = New Double() {x - (minOfWidthAndHeight / 10), y, 0.0}
        tp = New Double() {x - (minOfWidthAndHeight / 60), y, 0.0}
        acedGrDraw(fp, tp, 2, 0)

        fp = New Double() {x + (minOfWidthAndHeight / 10), y, 0.0}
        tp = New Double() {x + (minOfWidthAndHeight / 60), y, 0.0}
        acedGrDraw(fp, tp, 2, 0)

        fp = New Double() {x, y - (minOfWidthAndHeight / 200), 0.0}
        tp = New Double() {x, y + (minOfWidthAndHeight / 200), 0.0}
        acedGrDraw(fp, tp, 2, 0)

        fp = New Double() {x - (minOfWidthAndHeight / 200), y, 0.0}
        tp = New Double() {x + (minOfWidthAndHeight / 200), y, 0.0}
        acedGrDraw(fp, tp, 2, 0)
        ' Refreshes the display so the vectors appear, then releases the view record from
        ' GetCurrentView.
        IntelliCAD.ApplicationServices.Core.Application.UpdateScreen()
        view.Dispose()
    End Sub

    ''' <summary>
    ''' Position display Input
    ''' </summary>
    ''' <param name="x">capture point</param>
    ''' <param name="y">capture point</param>
    ''' <param name="directionX">Capture down one point</param>
    ''' <param name="directionY">Capture down one point</param>
    Public Sub DisplayDirection(ByVal x As Double, ByVal y As Double, ByVal directionX As Double, ByVal directionY As Double)
        ' Atan2 takes dx first, so the angle runs from +Y toward +X, hence Sin for X and Cos for
        ' Y. A target straight above gives ang 0, tip (x, y + 1) and barb ends (x ∓ 0.433, y −
        ' 0.25); sizes are fixed drawing units.
        Dim ang = Math.Atan2(directionX - x, directionY - y)
        Dim fp As Double() = New Double(2) {}
        Dim tp As Double() = New Double(2) {}
        fp(0) = x
        fp(1) = y
        tp(0) = x + Math.Sin(ang) * 1.0
        tp(1) = y + Math.Cos(ang) * 1.0
        acedGrDraw(fp, tp, 2, 0)
        fp(0) = x + Math.Sin(ang - Math.PI * 120.0 / 180.0) * 0.5
        fp(1) = y + Math.Cos(ang - Math.PI * 120.0 / 180.0) * 0.5
        acedGrDraw(fp, tp, 2, 0)
        fp(0) = x + Math.Sin(ang + Math.PI * 120.0 / 180.0) * 0.5
        fp(1) = y + Math.Cos(ang + Math.PI * 120.0 / 180.0) * 0.5
        acedGrDraw(fp, tp, 2, 0)
    End Sub

    ''' <summary>
    ''' Major version 19 or later binds the accore.dll entry point, earlier ones acad.exe; the
    ''' native result is discarded, so callers get 0.
    ''' </summary>
    Private Function acedGrDraw(ByVal fromPoint As Double(), ByVal toPoint As Double(), ByVal color As Integer, ByVal hl As Integer) As Integer
        '版本选择
        If IntelliCAD.ApplicationServices.Core.Application.Version.Major >= 19 Then
            acedGrDraw2013(fromPoint, toPoint, color, hl)
        Else
            acedGrDraw2012(fromPoint, toPoint, color, hl)
        End If
    End Function

End Module
