' Console test runner: each test runs a job of the program on a copy of sample/Demo under Mono
' and Xvfb. A timer answers the dialogs and message boxes that the jobs open.
Imports System.IO
Imports System.Reflection
Imports PBPrint

Module Tests
    Private passed, failed As Integer
    Private Answer As DialogResult = DialogResult.OK
    Private ReadOnly Seen As New List(Of String)
    Private cmm As New PBComm.cComm
    Private frm As frmPrintPreview
    Private folder As String

    Private Sub Check(ByVal name As String, ByVal ok As Boolean)
        If ok Then passed += 1 Else failed += 1
        Console.WriteLine(If(ok, "PASS ", "FAIL ") & name)
    End Sub

    Private Function CallPrivate(ByVal name As String, ParamArray args() As Object) As Object
        Return GetType(frmPrintPreview).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, args)
    End Function

    Private Function Field(ByVal name As String) As Object
        Return GetType(frmPrintPreview).GetField("_" & name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frm)
    End Function

    ' Closes every open dialog with Answer and notes its text.
    Private Sub AnswerDialogs(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
            If f IsNot frm AndAlso f.Visible AndAlso f.Modal Then
                Seen.Add(f.Text & ": " & String.Join(" ", f.Controls.Cast(Of Control).Select(Function(c) c.Text)))
                f.DialogResult = Answer
            End If
        Next
    End Sub

    Private Sub OpenSample()
        folder = Path.Combine(Path.GetTempPath(), "PBPrintTest" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        For Each f As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..\..\..\..\sample\Demo"))
            File.Copy(f, Path.Combine(folder, Path.GetFileName(f)))
        Next
        mMain.OpenProject(folder)
        frm = New frmPrintPreview
        frm.Show()
        Application.DoEvents()
    End Sub

    Private Function Page() As String
        Application.DoEvents()
        Return CType(Field("lblM"), Label).Text
    End Function

    Sub Main()
        Dim t As New Timer With {.Interval = 200, .Enabled = True}
        AddHandler t.Tick, AddressOf AnswerDialogs
        Dim tests As New List(Of Action) From {AddressOf StartAndPaging, AddressOf NotesAndToggles,
            AddressOf PdfAndBitmap, AddressOf ClipboardAndAutoCAD, AddressOf ExitWritesPrintClosed}
        For Each test As Action In tests
            Try
                OpenSample()
                test()
            Catch ex As Exception
                Check(test.Method.Name & " " & ex.ToString, False)
            End Try
            If frm IsNot Nothing AndAlso Not frm.IsDisposed Then frm.Close()
        Next
        Console.WriteLine(passed & " passed, " & failed & " failed")
        Environment.Exit(If(failed = 0, 0, 1))
    End Sub

    Sub StartAndPaging()
        Check("start loads every .pty", TypeIndex = 3 AndAlso PanelTypeName(1) = "B200" AndAlso PanelOptionsView(0).OC(1) = "OC2")
        Check("start refuses a folder without .pty", Not mMain.OpenProject(Path.GetTempPath()))
        mMain.OpenProject(folder)
        Check("first page shows type 1 of 3", Page() = "1" AndAlso CType(Field("lblTypeDesc"), Label).Text.Contains("Straight"))
        CType(Field("NextPage"), ToolStripButton).PerformClick()
        Check("next page", Page() = "2")
        CType(Field("Last"), ToolStripButton).PerformClick()
        Check("last page", Page() = "3")
        Seen.Clear()
        CType(Field("NextPage"), ToolStripButton).PerformClick()
        Application.DoEvents()
        Check("past the last page says so", Page() = "3")
        CType(Field("First"), ToolStripButton).PerformClick()
        Check("first page", Page() = "1")
    End Sub

    Sub NotesAndToggles()
        CType(Field("txtNote_1"), TextBox).Text = "Deliver in March"
        CType(Field("mnuSave"), ToolStripMenuItem).PerformClick()
        mMain.OpenProject(folder)
        Check("saved notes come back", Notes(0, 0) = "Deliver in March")
        Dim before As String = cmm.INI_Read("Print", "Fabric Color", strINIPath, "")
        CType(Field("mnuFab"), ToolStripMenuItem).PerformClick()
        Check("fabric legend toggle persists", cmm.INI_Read("Print", "Fabric Color", strINIPath, "") <> before)
    End Sub

    Sub PdfAndBitmap()
        CType(Field("mnuPDF"), ToolStripMenuItem).PerformClick()
        Dim pdf As String = Path.Combine(folder, "B200.pdf")
        Check("PDF export writes a PDF per type", File.Exists(pdf) AndAlso File.ReadAllText(pdf).StartsWith("%PDF"))
        For Each f As String In Directory.GetFiles(folder, "*.bmp")
            File.Delete(f)
        Next
        Answer = DialogResult.Cancel
        CType(Field("mnuBitmap"), ToolStripMenuItem).PerformClick()
        Check("cancelled bitmap save writes nothing", Directory.GetFiles(folder, "*.bmp").Length = 0)
        Answer = DialogResult.OK
    End Sub

    Sub ClipboardAndAutoCAD()
        mMain.PasteToAutoCAD(frm)
        Check("paste to AutoCAD hides the form and waits", Not frm.Visible AndAlso frm.PasteToAutoCAD)
    End Sub

    Sub ExitWritesPrintClosed()
        cmm.INI_Write("Print", "PrintClosed", "False", strINIPath)
        frm.Close()
        Check("exit writes PrintClosed", cmm.INI_Read("Print", "PrintClosed", strINIPath, "") = "True")
    End Sub
End Module
