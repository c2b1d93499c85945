' Stand-in for the CAD host's application: one active document with its drawing, and an editor
' that keeps the current view and the temporary vectors that the native acedGrDraw stand-in
' (accore.c) hands back. Nothing is shown on a screen.
Imports System.Runtime.InteropServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace Global.IntelliCAD.ApplicationServices.Core

    Public NotInheritable Class Application
        <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
        Private Delegate Sub GrDrawSink(fromPoint As IntPtr, toPoint As IntPtr, color As Integer, highlight As Integer)

        <DllImport("accore.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Sub acedSetGrDrawSink(sink As GrDrawSink)
        End Sub

        ' Kept in a field, so that the collector leaves the delegate that native code calls.
        Private Shared ReadOnly Sink As GrDrawSink = AddressOf KeepVector

        Shared Sub New()
            acedSetGrDrawSink(Sink)
        End Sub

        Public Shared ReadOnly Property DocumentManager As New DocumentCollection

        Public Shared ReadOnly Property Version As New System.Version(19, 1)

        Public Shared Sub UpdateScreen()
        End Sub

        Private Shared Sub KeepVector(fromPoint As IntPtr, toPoint As IntPtr, color As Integer, highlight As Integer)
            Dim f(2), t(2) As Double
            Marshal.Copy(fromPoint, f, 0, 3)
            Marshal.Copy(toPoint, t, 0, 3)
            DocumentManager.MdiActiveDocument.Editor.TemporaryVectors.Add((New Point3d(f(0), f(1), f(2)), New Point3d(t(0), t(1), t(2)), color))
        End Sub
    End Class

    Public Class DocumentCollection
        Public ReadOnly Property MdiActiveDocument As New Document
    End Class

    Public Class Document
        Public ReadOnly Property Database As New Database
        Public ReadOnly Property Editor As New Editor
    End Class

    Public Class Editor
        Private _view As New ViewTableRecord With {.CenterPoint = New Point2d(0, 0), .Width = 600, .Height = 300}

        ''' <summary>
        ''' What acedGrDraw drew, in order; they are not in the database.
        ''' </summary>
        Public ReadOnly Property TemporaryVectors As New List(Of (FromPoint As Point3d, ToPoint As Point3d, Color As Integer))

        Public Function GetCurrentView() As ViewTableRecord
            Return Copy(_view)
        End Function

        Public Sub SetCurrentView(view As ViewTableRecord)
            _view = Copy(view)
        End Sub

        ' The view is handed out and taken in as a copy, as the host does.
        Private Shared Function Copy(view As ViewTableRecord) As ViewTableRecord
            Return New ViewTableRecord With {.CenterPoint = view.CenterPoint, .Width = view.Width, .Height = view.Height}
        End Function
    End Class

End Namespace
