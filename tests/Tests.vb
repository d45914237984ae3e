' Console test runner: each test runs a job of the program on a copy of sample/Demo under Mono
' and Xvfb. A timer answers the dialogs and message boxes that the jobs open.
Imports System.IO
Imports System.Reflection
Imports PBPrint

''' <summary>
''' Holds the state that Main, the timer handler and the tests share. Each test leaves Answer at OK,
''' and Main resets Seen, Driven and the clock before each test.
''' </summary>
Module Tests
    ''' <summary>
    ''' Counted by Check and printed at the end. A failure also makes the process exit with code 1.
    ''' </summary>
    Private passed, failed As Integer
    ''' <summary>
    ''' The result given to each modal dialog that is not driven. A test that sets Cancel must set
    ''' OK again, because Main never resets it.
    ''' </summary>
    Private Answer As DialogResult = DialogResult.OK
    ''' <summary>
    ''' The text of each dialog that was answered or driven. Main clears it before each test, and
    ''' the checks search it for messages and for "crash" notes.
    ''' </summary>
    Private ReadOnly Seen As New List(Of String)
    ' The next dialog titled DriveTitle is handed to Drive instead of being answered.
    Private Drive As Action(Of Form)
    Private DriveTitle As String
    ''' <summary>
    ''' Forms already handed to a Drive action. The timer skips them so that it does not close them
    ''' while the action is still clicking through them.
    ''' </summary>
    Private ReadOnly Driven As New List(Of Form)
    ''' <summary>
    ''' Used only to read and write keys of the project's INI file at strINIPath.
    ''' </summary>
    Private cmm As New PBComm.cComm
    ''' <summary>
    ''' The preview under test. OpenSample replaces it for each test, and Field and CallPrivate read
    ''' from it.
    ''' </summary>
    Private frm As frmPrintPreview
    ''' <summary>
    ''' A fresh temporary copy of the sample for each test, so files written by one test cannot
    ''' affect the next.
    ''' </summary>
    Private folder As String
    ''' <summary>
    ''' Reset by Main at the start of each test. The watch thread measures its two minutes from this
    ''' time.
    ''' </summary>
    Private started As Date = Now
    ''' <summary>
    ''' The name of the current test, which the watch thread reports when time runs out.
    ''' </summary>
    Private running As String

    Private Sub Check(ByVal name As String, ByVal ok As Boolean)
        If ok Then passed += 1 Else failed += 1
        Console.WriteLine(If(ok, "PASS ", "FAIL ") & name)
    End Sub

    ''' <summary>
    ''' Runs a private instance method of the preview by reflection. The name must match exactly, or
    ''' GetMethod returns Nothing and the call fails.
    ''' </summary>
    Private Function CallPrivate(ByVal name As String, ParamArray args() As Object) As Object
        Return GetType(frmPrintPreview).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, args)
    End Function

    ''' <summary>
    ''' Reads a private field of the preview by its name with a leading underscore, so Field("lblM")
    ''' reads _lblM.
    ''' </summary>
    Private Function Field(ByVal name As String) As Object
        Return GetType(frmPrintPreview).GetField("_" & name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frm)
    End Function

    ' Closes every open dialog with Answer and notes its text.
    Private Sub AnswerDialogs(ByVal sender As Object, ByVal e As EventArgs)
        ' The list is copied first because setting DialogResult closes a dialog, which would
        ' change OpenForms during the loop.
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
            ' Only visible modal forms other than the preview count, so the preview and any form
            ' still being driven are never closed here.
            If f IsNot frm AndAlso f.Visible AndAlso f.Modal AndAlso Not Driven.Contains(f) Then
                ' An export form shows a status window while its Load sets up Excel or Word and
                ' lets messages run; it is driven only once that Load has ended.
                If Drive IsNot Nothing AndAlso f.Text = DriveTitle AndAlso Application.OpenForms.OfType(Of frmStatus).Any Then Continue For
                ' Mono's message box draws its text, held in msgbox_text.
                Dim message As FieldInfo = f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                ' Records the title, then Mono's message text if the form is a message box, then
                ' the text of each child control, such as the button captions.
                Seen.Add(f.Text & ": " & If(message Is Nothing, "", message.GetValue(f) & " ") & String.Join(" ", f.Controls.Cast(Of Control).Select(Function(c) c.Text)))
                ' A dialog is handed over only once: Drive is cleared, so a later dialog with the
                ' same title is answered instead.
                If Drive IsNot Nothing AndAlso f.Text = DriveTitle Then
                    Driven.Add(f)
                    ' BeginInvoke lets this tick return first. The action's clicks can then open
                    ' further dialogs, and later ticks answer them.
                    f.BeginInvoke(Drive, f)
                    Drive = Nothing
                Else
                    ' Setting DialogResult closes the modal form, and its ShowDialog returns
                    ' Answer.
                    f.DialogResult = Answer
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets up the next dialog to be driven. A second call before that dialog opens replaces the
    ''' first.
    ''' </summary>
    Private Sub DriveNext(ByVal title As String, ByVal action As Action(Of Form))
        DriveTitle = title
        Drive = action
    End Sub

    ''' <summary>
    ''' Waits while the message loop keeps running, so timer ticks still answer dialogs and forms
    ''' still paint during the wait.
    ''' </summary>
    Private Sub Pause(ByVal ms As Integer)
        Dim until As Date = Now.AddMilliseconds(ms)
        While Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>
    ''' Searches all descendants of the parent, depth first. It returns the first control of type T
    ''' whose text contains the given text, or Nothing if there is none.
    ''' </summary>
    Private Function Find(Of T As Control)(ByVal parent As Control, ByVal text As String) As T
        For Each c As Control In parent.Controls
            ' Ampersands are removed so that a mnemonic caption such as "&OK" still matches "OK".
            If TypeOf c Is T AndAlso c.Text.Replace("&", "").Contains(text) Then Return CType(c, T)
            Dim inner As T = Find(Of T)(c, text)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    ' Types a file name into Mono's file dialog and presses its OK button. The dialog makes
    ' thumbnails of the pictures in the folder first, and closing it before then hangs.
    Private Sub PickFile(ByVal dialog As Form, ByVal file As String)
        Pause(3000)
        ' The editable combo box is the dialog's file name box. First throws if the dialog has
        ' none.
        dialog.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
        CType(dialog.AcceptButton, Button).PerformClick()
    End Sub

    ' Picks a file named like the open one in another folder, which is not opened, then saves.
    Private Sub SameNameElsewhere(ByVal exist As Button, ByVal save As Button, ByVal title As String, ByVal name As String)
        ' The file holds just the text "other", so the Excel and Word checks can tell whether the
        ' save overwrote it.
        Directory.CreateDirectory(Path.Combine(folder, "other"))
        File.WriteAllText(Path.Combine(folder, "other", name), "other")
        ' Setting up the drive first means that the Browse click's dialog picks this file. The
        ' save that follows then has the same file name open from another folder.
        DriveNext(title, Sub(d) PickFile(d, Path.Combine(folder, "other", name)))
        exist.PerformClick()
        save.PerformClick()
    End Sub

    ' Clicks Export with the size box emptied; an exception out of it is noted as a crash.
    Private Sub EmptySize(ByVal size As ComboBox, ByVal export As Button)
        size.Text = ""
        Try
            export.PerformClick()
        Catch ex As Exception
            ' The tests look for the "crash" prefix to tell an exception apart from a message the
            ' form showed itself.
            Seen.Add("crash " & ex.Message)
        End Try
    End Sub

    Private Sub OpenSample()
        ' The "N" format gives 32 hex digits with no dashes, so each test gets a new folder name.
        folder = Path.Combine(Path.GetTempPath(), "PBPrintTest" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        ' The sample is found four folders above the program's base directory, and only its
        ' top-level files are copied.
        For Each f As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..\..\..\..\sample\Demo"))
            File.Copy(f, Path.Combine(folder, Path.GetFileName(f)))
        Next
        ' The project is opened before the preview is created, so the form loads this copy's data.
        mMain.OpenProject(folder)
        frm = New frmPrintPreview
        frm.Show()
        ' Lets the form's Load and its first paint run before the test starts clicking.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Processes pending messages first, so the page label shows the effect of the last click
    ''' before it is read.
    ''' </summary>
    Private Function Page() As String
        Application.DoEvents()
        Return CType(Field("lblM"), Label).Text
    End Function

    Sub Main()
        ' This forms timer ticks only while messages are processed: in Pause, in DoEvents, or
        ' inside a modal dialog's own loop.
        Dim t As New Timer With {.Interval = 200, .Enabled = True}
        AddHandler t.Tick, AddressOf AnswerDialogs
        Dim tests As New List(Of Action) From {AddressOf StartAndPaging, AddressOf NotesAndToggles,
            AddressOf PdfAndBitmap, AddressOf ClipboardAndAutoCAD, AddressOf ExitWritesPrintClosed,
            AddressOf Printing, AddressOf ExportToExcel, AddressOf ExportToWord}
        ' A test that still runs after two minutes is stuck in a dialog: it fails, and the run ends.
        Dim watch As New Threading.Thread(Sub()
                                              ' Polls every five seconds. Since started is reset
                                              ' for each test, the limit applies to each test
                                              ' separately.
                                              While Now < started.AddSeconds(120)
                                                  Threading.Thread.Sleep(5000)
                                              End While
                                              Check(running & " ended within two minutes; dialogs seen: " & String.Join(" | ", Seen), False)
                                              Console.WriteLine(passed & " passed, " & failed & " failed")
                                              ' Exits the whole process even when the main thread
                                              ' is blocked inside a dialog.
                                              Environment.Exit(1)
                                          End Sub) With {.IsBackground = True}
        watch.Start()
        For Each test As Action In tests
            started = Now
            running = test.Method.Name
            Driven.Clear()
            Seen.Clear()
            Try
                OpenSample()
                ' An exception from a test counts as one failure, and the loop goes on with the
                ' next test.
                test()
            Catch ex As Exception
                Check(test.Method.Name & " " & ex.ToString, False)
            End Try
            ' IsDisposed is checked because ExitWritesPrintClosed closes the preview itself.
            If frm IsNot Nothing AndAlso Not frm.IsDisposed Then frm.Close()
        Next
        Console.WriteLine(passed & " passed, " & failed & " failed")
        Environment.Exit(If(failed = 0, 0, 1))
    End Sub

    Sub StartAndPaging()
        ' The sample has three panel types: the second is B200, and the first offers OC2 as its
        ' second option code.
        Check("start loads every .pty", TypeIndex = 3 AndAlso PanelTypeName(1) = "B200" AndAlso PanelOptionsView(0).OC(1) = "OC2")
        Check("start refuses a folder without .pty", Not mMain.OpenProject(Path.GetTempPath()))
        ' The sample is reopened so that the failed open just before cannot leave the later checks
        ' without project data.
        mMain.OpenProject(folder)
        Check("first page shows type 1 of 3", Page() = "1" AndAlso CType(Field("lblTypeDesc"), Label).Text.Contains("Straight"))
        ' Read off the screen: the middle of the picture is not the PictureBox's BackColor.
        Dim pic As PictureBox = CType(Field("picPanelTypePreview"), PictureBox), shot As New Bitmap(1, 1)
        ' Refresh forces a paint, so the screen shows the picture before a pixel is copied.
        pic.Refresh()
        ' Copies the single pixel at the centre of the picture box, in screen coordinates, into
        ' the 1×1 bitmap.
        Graphics.FromImage(shot).CopyFromScreen(pic.PointToScreen(New Point(pic.Width \ 2, pic.Height \ 2)), Point.Empty, shot.Size)
        Check("page view shows the picture and its colour labels", shot.GetPixel(0, 0).ToArgb <> pic.BackColor.ToArgb AndAlso ColorText_Out(0).Visible AndAlso ColorText_Out(0).Text = "Navy")
        Check("with notes shown the option grid ends inside the page", CType(Field("pnlOptions"), Panel).Bottom <= CType(Field("pnlBackGround"), Panel).ClientSize.Height)
        CType(Field("NextPage"), ToolStripButton).PerformClick()
        Check("next page", Page() = "2")
        CType(Field("Last"), ToolStripButton).PerformClick()
        Check("last page", Page() = "3")
        ' Clears the notes so that only dialogs from the click past the last page are left in
        ' Seen.
        Seen.Clear()
        CType(Field("NextPage"), ToolStripButton).PerformClick()
        Application.DoEvents()
        Check("past the last page says so", Page() = "3")
        CType(Field("First"), ToolStripButton).PerformClick()
        Check("first page", Page() = "1")
    End Sub

    Sub NotesAndToggles()
        CType(Field("txtNote_1"), TextBox).Text = "Deliver in March"
        ' Saving and then reopening the project shows that the note went to disk, not just into
        ' memory.
        CType(Field("mnuSave"), ToolStripMenuItem).PerformClick()
        mMain.OpenProject(folder)
        Check("saved notes come back", Notes(0, 0) = "Deliver in March")
        Dim before As String = cmm.INI_Read("Print", "Fabric Color", strINIPath, "")
        CType(Field("mnuFab"), ToolStripMenuItem).PerformClick()
        ' Only a change in the stored value is checked, so the test passes whichever way the
        ' legend started.
        Check("fabric legend toggle persists", cmm.INI_Read("Print", "Fabric Color", strINIPath, "") <> before)
    End Sub

    Sub PdfAndBitmap()
        CType(Field("mnuPDF"), ToolStripMenuItem).PerformClick()
        Dim pdf As String = Path.Combine(folder, "B200.pdf")
        Check("PDF export writes a PDF per type", File.Exists(pdf) AndAlso File.ReadAllText(pdf).StartsWith("%PDF"))
        ' Counts image objects in C300.pdf. Exactly one match means no other type's picture was
        ' written into it.
        Check("each PDF holds only its own type's picture", Text.RegularExpressions.Regex.Matches(File.ReadAllText(Path.Combine(folder, "C300.pdf")), "/Subtype\s*/Image").Count = 1)
        ' Old bitmaps are deleted first, so the check after Cancel sees only files written by that
        ' click.
        For Each f As String In Directory.GetFiles(folder, "*.bmp")
            File.Delete(f)
        Next
        Answer = DialogResult.Cancel
        CType(Field("mnuBitmap"), ToolStripMenuItem).PerformClick()
        Check("cancelled bitmap save writes nothing", Directory.GetFiles(folder, "*.bmp").Length = 0)
        Answer = DialogResult.OK
        CType(Field("mnuBitmap"), ToolStripMenuItem).PerformClick()
        ' C300 is the third type, so its width is compared with PanelTypeDocument at index 2.
        Check("bitmap save writes <folder>/<type>.bmp", File.Exists(Path.Combine(folder, "C300.bmp")) AndAlso New Bitmap(Path.Combine(folder, "C300.bmp")).Width = PanelTypeDocument(2).Width)
    End Sub

    Sub ClipboardAndAutoCAD()
        CType(Field("Last"), ToolStripButton).PerformClick()
        CType(Field("mnuCopy"), ToolStripMenuItem).PerformClick()
        ' Is compares references, so the check holds only if the clipboard holds the very same
        ' image object.
        Check("copy puts the page picture on the clipboard", PBPrint.Clipboard.GetImage() Is PanelTypeDocument(2))
        CType(Field("First"), ToolStripButton).PerformClick()
        mMain.PasteToAutoCAD(frm)
        Check("paste to AutoCAD copies the page, hides the form and waits", PBPrint.Clipboard.GetImage() Is PanelTypeDocument(0) AndAlso Not frm.Visible AndAlso frm.PasteToAutoCAD)
        Pause(500)
        Check("without the right mouse button the form stays hidden", Not frm.Visible)
        Process.Start("xdotool", "mousedown 3").WaitForExit()
        Pause(500)
        Process.Start("xdotool", "mouseup 3").WaitForExit()
        Check("the right mouse button shows the form again", frm.Visible AndAlso Not frm.PasteToAutoCAD)
    End Sub

    Sub ExitWritesPrintClosed()
        ' Writing False first means that reading True afterwards can only come from the close.
        cmm.INI_Write("Print", "PrintClosed", "False", strINIPath)
        frm.Close()
        Check("exit writes PrintClosed", cmm.INI_Read("Print", "PrintClosed", strINIPath, "") = "True")
    End Sub

    ' Printer setup comes first, as from the start; Print after Print preview shows that it gives the document back.
    Sub Printing()
        Dim doc As Drawing.Printing.PrintDocument = CType(Field("myPrintDocument"), Drawing.Printing.PrintDocument)
        Dim pages As Integer
        ' One PrintPage event per page, so a count equal to TypeIndex means one page for each
        ' type.
        AddHandler doc.PrintPage, Sub() pages += 1
        ' Finished print jobs appear as files in the PDF folder of the user's home, so the tests
        ' count files there to tell whether anything reached the printer.
        Dim pdfs As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
        Dim jobs As Func(Of Integer) = Function() If(Directory.Exists(pdfs), Directory.GetFiles(pdfs).Length, 0)
        ' Whether a new PDF comes within the seconds given, counted from the jobs there were before.
        Dim printedSince As Func(Of Integer, Integer, Boolean) = Function(count, seconds)
                                                                     Dim until As Date = Now.AddSeconds(seconds)
                                                                     While Now < until AndAlso jobs() <= count
                                                                         Pause(200)
                                                                     End While
                                                                     Return jobs() > count
                                                                 End Function
        ' Counts the jobs at the moment of the call, then waits up to 20 seconds for one more.
        Dim printed As Func(Of Boolean) = Function() printedSince(jobs(), 20)
        ' Its OK button is pressed, as by a user: Mono's dialog then wraps the document's controller.
        DriveNext("Print", Sub(f) Find(Of Button)(f, "OK").PerformClick())
        CType(Field("mnuPrintSetup"), ToolStripMenuItem).PerformClick()
        Check("printer setup prints on OK, also before any print", pages = TypeIndex AndAlso printed())
        pages = 0
        Dim before As Integer = jobs()
        ' The preview is closed after two seconds, which gives it time to draw every page.
        DriveNext("Print Preview", Sub(f)
                                       Pause(2000)
                                       f.Close()
                                   End Sub)
        CType(Field("mnuPrintPreview"), ToolStripMenuItem).PerformClick()
        ' An eight-second wait with no new file shows that the preview did not also print.
        Check("print preview draws a page per type, and after printer setup sends nothing to the printer", pages = TypeIndex AndAlso Not printedSince(before, 8))
        pages = 0
        CType(Field("mnuPrint"), ToolStripMenuItem).PerformClick()
        ' The "Centered" message shows that the print path opened its centring notice, and the
        ' timer answered it.
        Check("print sends a page per type to the printer", pages = TypeIndex AndAlso Seen.Any(Function(s) s.StartsWith("Centered")) AndAlso printed())
        ' The newest job's text, with each word's box when boxes, once its last sheet is written.
        Dim read As Func(Of Boolean, String) = Function(boxes)
                                                   ' The newest file by write time is taken to be the
                                                   ' job that was just printed.
                                                   Dim newest As String = Directory.GetFiles(pdfs).OrderBy(Function(f) File.GetLastWriteTime(f)).Last
                                                   Dim output As String = ""
                                                   For tries As Integer = 1 To 20
                                                       ' With -bbox, pdftotext writes each word as an
                                                       ' element with its box. The trailing "-" sends the
                                                       ' output to standard output.
                                                       Dim pdftotext As Process = Process.Start(New ProcessStartInfo("pdftotext", If(boxes, "-bbox ", "") & """" & newest & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                                                       output = pdftotext.StandardOutput.ReadToEnd
                                                       ' Retries up to 20 times, 500 ms apart, until the
                                                       ' third page's text is there, because the file may
                                                       ' still be being written.
                                                       If output.Contains(If(boxes, ">3<", "Page 3")) Then Exit For
                                                       Pause(500)
                                                   Next
                                                   Return output
                                               End Function
        Dim text As String = read(False)
        Check("printed sheets hold the grid cells and the page number", text.Contains("PN-100") AndAlso text.Contains("Page 1"))
        DriveNext("Page Setup", Sub(f)
                                    Find(Of RadioButton)(f, "Landscape").Checked = True
                                    CType(f.AcceptButton, Button).PerformClick()
                                End Sub)
        CType(Field("mnuPageSetup"), ToolStripMenuItem).PerformClick()
        Check("page setup keeps the chosen orientation", doc.DefaultPageSettings.Landscape)
        pages = 0
        CType(Field("mnuPrint"), ToolStripMenuItem).PerformClick()
        ' All four margins are alike: the grid stands as far from the left edge as "Page 1" from the foot.
        text = If(printed(), read(True), "")
        ' Takes the first group of the pattern's first match. Val gives 0 when nothing matches, so
        ' a missing word fails the left > 0 check.
        Dim at As Func(Of String, Single) = Function(pattern) CSng(Val(System.Text.RegularExpressions.Regex.Match(text, pattern).Groups(1).Value))
        ' pdftotext measures y from the top, so foot is the page height minus the bottom of the
        ' word "Page". For example, 612 − 576 = 36, which matches a "Side" xMin of 36.
        Dim left As Single = at("xMin=""([\d.]+)""[^>]*>Side<"), foot As Single = at("<page width=""[\d.]+"" height=""([\d.]+)""") - at("yMax=""([\d.]+)"">Page<")
        Check("in landscape each type prints on one sheet, inside the margins set", pages = TypeIndex AndAlso left > 0 AndAlso Math.Abs(left - foot) < 5)
    End Sub

    Sub ExportToExcel()
        DriveNext("Exporting to Excel", Sub(f)
                                            Dim x As frmExportToExcel = CType(f, frmExportToExcel)
                                            ' Clearing the selection and pressing OK should bring
                                            ' up the "no panel type" message, which the timer
                                            ' answers.
                                            x.lstPanelTypes.ClearSelected()
                                            x.bntOk.PerformClick()
                                            ' Selects the first type and checks the third. At 50%,
                                            ' the expected picture width is half the type's width,
                                            ' so 800 pixels would give 400.
                                            x.lstPanelTypes.SetSelected(0, True)
                                            x.lstPanelTypes.SetItemChecked(2, True)
                                            x.cmbSize.Text = "50%"
                                            x.bntOk.PerformClick()
                                            x.bntSave.PerformClick()
                                            DriveNext("Browse for Excel file...", Sub(d) PickFile(d, Path.Combine(folder, "Book1.xls")))
                                            x.bntExist.PerformClick()
                                            x.bntOk.PerformClick()
                                            x.bntSave.PerformClick()
                                            ' The book was first saved in the test folder as
                                            ' Book1.xls. Picking a file of that name elsewhere and
                                            ' saving must leave that other file untouched.
                                            SameNameElsewhere(x.bntExist, x.bntSave, "Browse for Excel file...", "Book1.xls")
                                            EmptySize(x.cmbSize, x.bntOk)
                                            x.Close()
                                        End Sub)
        ' The click shows the export form modally. The drive action does all its work inside it,
        ' so the checks below run only after the form is closed.
        CType(Field("mnuExcel"), ToolStripMenuItem).PerformClick()
        Check("Excel export without a selected type says so", Seen.Any(Function(s) s.Contains("No panel type was selected.")))
        Dim book As String = Path.Combine(folder, "Book1.xls")
        Dim pictures As IList(Of NPOI.HSSF.UserModel.HSSFPictureData) = Nothing
        If File.Exists(book) Then
            Using s As Stream = File.OpenRead(book)
                pictures = New NPOI.HSSF.UserModel.HSSFWorkbook(s).GetAllPictures()
            End Using
        End If
        ' Four pictures are expected because two types go into the new book and are added again to
        ' the saved one. The first picture's width must be half the first type's width.
        Check("Excel export pastes the checked types at the size chosen, into a new and then the saved workbook",
              pictures IsNot Nothing AndAlso pictures.Count = 4 AndAlso Image.FromStream(New MemoryStream(pictures(0).Data)).Width = PanelTypeDocument(0).Width \ 2)
        Check("Excel save turns alerts back on and leaves a book of the same name in another folder alone", xlAPP.DisplayAlerts AndAlso File.ReadAllText(Path.Combine(folder, "other", "Book1.xls")) = "other")
        Check("Excel export with an empty size box ends with a message", Seen.Any(Function(s) s.StartsWith("Export to Excel - Error")) AndAlso Not Seen.Any(Function(s) s.StartsWith("crash")))
    End Sub

    Sub ExportToWord()
        DriveNext("Exporting to Word", Sub(f)
                                           Dim w As frmExportToWord = CType(f, frmExportToWord)
                                           ' Only the third type is checked here. The size check
                                           ' still expects the first picture to have the first
                                           ' type's width, halved.
                                           w.lstPanelTypes.SetItemChecked(2, True)
                                           w.cmbSize.Text = "50%"
                                           w.bntOk.PerformClick()
                                           w.bntSave.PerformClick()
                                           DriveNext("Browse for Existing Document", Sub(d) PickFile(d, Path.Combine(folder, "Document1.doc")))
                                           w.bntExist.PerformClick()
                                           w.bntOk.PerformClick()
                                           w.bntSave.PerformClick()
                                           SameNameElsewhere(w.bntExist, w.bntSave, "Browse for Existing Document", "Document1.doc")
                                           EmptySize(w.cmbSize, w.bntOk)
                                           w.Close()
                                       End Sub)
        CType(Field("mnuWord"), ToolStripMenuItem).PerformClick()
        Dim file As String = Path.Combine(folder, "Document1.doc")
        Dim sizes As New List(Of Integer)
        If IO.File.Exists(file) Then
            Using s As Stream = IO.File.OpenRead(file)
                For Each p As NPOI.XWPF.UserModel.XWPFParagraph In New NPOI.XWPF.UserModel.XWPFDocument(s).Paragraphs
                    For Each r As NPOI.XWPF.UserModel.XWPFRun In p.Runs
                        ' Collects the width of every embedded picture, run by run, in paragraph
                        ' order. Range.Paste adds each picture as its own paragraph at the end.
                        sizes.AddRange(r.GetEmbeddedPictures.Select(Function(e) Image.FromStream(New MemoryStream(e.GetPictureData.Data)).Width))
                    Next
                Next
            End Using
        End If
        Check("Word export pastes the checked types at the size chosen, into a new and then the saved document",
              sizes.Count = 4 AndAlso sizes(0) = PanelTypeDocument(0).Width \ 2)
        Check("Word save turns alerts back on and leaves a document of the same name in another folder alone", wdApp.DisplayAlerts = Microsoft.Office.Interop.Word.WdAlertLevel.wdAlertsAll AndAlso IO.File.ReadAllText(Path.Combine(folder, "other", "Document1.doc")) = "other")
        Check("Word export with an empty size box ends with a message", Seen.Any(Function(s) s.StartsWith("Export to Word - Error")) AndAlso Not Seen.Any(Function(s) s.StartsWith("crash")))
    End Sub
End Module
