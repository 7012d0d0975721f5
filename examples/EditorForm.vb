' A host program for FootyX: one editor over the form's client area holding the file named on
' the command line, its line count in the title and a context menu of edits.
Public Class EditorForm
    Inherits Form

    Private WithEvents Editor As FootyCtrl

    Public Sub New(ByVal path As String)
        ClientSize = New Drawing.Size(640, 480)
        Editor = New FootyCtrl(Me, 0, 0, ClientSize.Width, ClientSize.Height)
        Dim menu As New ContextMenu()
        menu.MenuItems.Add("Undo", Sub() Editor.Undo())
        menu.MenuItems.Add("Cut", Sub() Editor.Cut())
        menu.MenuItems.Add("Copy", Sub() Editor.Copy())
        menu.MenuItems.Add("Paste", Sub() Editor.Paste())
        menu.MenuItems.Add("Select All", Sub() Editor.SelectAll())
        Editor.ContextMenu = menu
        Editor.Text = If(path = "", "", IO.File.ReadAllText(path))
    End Sub

    Private Sub Editor_TextChanged(ByVal nStatus As FootyCtrl.ChangeStatus) Handles Editor.TextChanged
        Text = Editor.Lines & " lines"
    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        Editor.Dispose()
        MyBase.OnFormClosed(e)
    End Sub

    Public Shared Sub Main(ByVal args() As String)
        Application.Run(New EditorForm(If(args.Length > 0, args(0), "")))
    End Sub
End Class
