Imports viclib.vicwin

''' <summary>
''' One test for each thing HPrint does, then the error paths they rest on. Tests that read the
''' command line or end the process run under Mono in a process of their own, on the display and
''' the PDF printer that .ci/run starts.
''' </summary>
Public Class JobTests
    Private Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Private Shared ReadOnly Pdfs As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")

    ''' <summary>
    ''' Starts exe on list as a user does, presses key on the print dialog and Return on each message
    ''' box, and returns what it wrote: Mono traces the texts that reach MessageBox.Show and DrawString.
    ''' </summary>
    Private Shared Function Run(ByVal exe As String, ByVal list As String, ByVal key As String) As String
        Dim start As New ProcessStartInfo("mono", "--trace=M:System.Windows.Forms.MessageBox:Show,M:System.Drawing.Graphics:DrawString """ & Path.Combine(Folder, exe) & """ """ & list & """")
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        start.RedirectStandardError = True
        Using p As Process = Process.Start(start)
            Dim output = p.StandardOutput.ReadToEndAsync()
            Dim errors = p.StandardError.ReadToEndAsync()
            Dim deadline As Date = Date.Now.AddMinutes(2)
            Do Until p.WaitForExit(500)
                If Date.Now > deadline Then p.Kill()
                Xdotool("search --onlyvisible --name ^Print$ key --window %@ " & key)
                Xdotool("search --onlyvisible --name ""^(HPrint|Error encountered!)$"" key --window %@ Return")
            Loop
            Return output.Result & errors.Result
        End Using
    End Function

    Private Shared Sub Xdotool(ByVal arguments As String)
        Using p As Process = Process.Start(New ProcessStartInfo("xdotool", arguments) With {.UseShellExecute = False})
            p.WaitForExit()
        End Using
    End Sub

    ''' <summary>Writes a list in a folder whose name holds a space; returns its path.</summary>
    Private Shared Function List(ByVal text As String) As String
        Dim name As String = Path.Combine(Path.GetTempPath(), "hprint list " & Guid.NewGuid().ToString(), "list.txt")
        Directory.CreateDirectory(Path.GetDirectoryName(name))
        File.WriteAllText(name, text)
        Return name
    End Function

    ''' <summary>Returns the pages of the newest PDF that the printer wrote after since, 0 if none comes.</summary>
    Private Shared Function PagesPrinted(ByVal since As Date, Optional ByVal seconds As Integer = 60) As Integer
        For tries As Integer = 1 To seconds
            Threading.Thread.Sleep(1000)
            Dim newest As String = If(Directory.Exists(Pdfs), Directory.GetFiles(Pdfs).OrderBy(Function(f) File.GetLastWriteTime(f)).LastOrDefault(), Nothing)
            If newest IsNot Nothing AndAlso File.GetLastWriteTime(newest) >= since Then
                Dim info As Process = Process.Start(New ProcessStartInfo("pdfinfo", """" & newest & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                Dim pages = info.StandardOutput.ReadToEnd().Split({vbLf}, StringSplitOptions.None).FirstOrDefault(Function(l) l.StartsWith("Pages:"))
                If pages IsNot Nothing Then Return CInt(pages.Substring(6))
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Runs action with a timer that closes the message box it shows; returns that box's text.
    ''' </summary>
    Private Shared Function MessageOf(ByVal action As Action) As String
        Dim text As String = Nothing
        Using timer As New Timer With {.Interval = 200}
            AddHandler timer.Tick, Sub()
                                       For Each box As Form In Application.OpenForms
                                           Dim field = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                           If field IsNot Nothing Then
                                               text = CStr(field.GetValue(box))
                                               box.Close()
                                               Exit For
                                           End If
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return text
    End Function

    ' Printing a list, with the list's rules: a quoted path with a space, CR LF line ends, a trailing empty line,
    ' a field after a second pipe, a file URI, the narrowing of a page wider than 2249 px (dark.tif is
    ' black up to column 2350) and the page rectangle.
    <Fact>
    Public Sub PrintsOnePagePerEntry()
        Dim since As Date = Date.Now.AddSeconds(-1)
        Dim output As String = Run("HPrint.exe", List(New Uri(Path.Combine(Folder, "wide.tif")).AbsoluteUri & "|A wide page|dropped" & vbCrLf & Path.Combine(Folder, "dark.tif") & "|A dark page" & vbCrLf & Path.Combine(Folder, "small.tif") & "|A small page" & vbCrLf & vbCrLf), "Return")
        Assert.Contains("region 0,0-2249,3299 rect 502,0-7999,10500", output)
        Assert.Contains("region 0,0-2349,99 rect 502,0-7999,333", output)
        Assert.Contains("region 0,0-599,399 rect 3250,0-5250,1333", output)
        Assert.Contains(":A wide page], ", output)
        Assert.Contains(":A small page], ", output)
        Assert.DoesNotContain("MessageBox:Show", output)
        Assert.Equal(3, PagesPrinted(since))
    End Sub

    ' Cancelling the print dialog.
    <Fact>
    Public Sub CancelledDialogAbortsPrinting()
        Dim since As Date = Date.Now.AddSeconds(-1)
        Dim output As String = Run("HPrint.exe", List(Path.Combine(Folder, "small.tif") & "|A page"), "Escape")
        Assert.Contains(":Message: Printing aborted], ", output)
        Assert.Equal(0, PagesPrinted(since, 5))
    End Sub

    ' An entry that is not a TIFF, or that is not there, is reported in two message boxes with its own
    ' code, and the next entry still prints.
    <Fact>
    Public Sub EntryThatIsNotATiffIsReportedAndPrintingGoesOn()
        Dim since As Date = Date.Now.AddSeconds(-1)
        Dim text As String = List("not an image")
        Dim missing As String = Path.Combine(Folder, "missing.tif")
        Dim output As String = Run("HPrint.exe", List(text & "|Not a TIFF" & vbLf & missing & "|Missing" & vbLf & Path.Combine(Folder, "small.tif") & "|A small page" & vbLf), "Return")
        Assert.Equal(4, output.Split({"ENTER: System.Windows.Forms.MessageBox:Show"}, StringSplitOptions.None).Length - 1)
        Assert.Contains(":Unreadable TIF format: " & text & "], ", output)
        Assert.Contains(":Cannot open " & missing & "], ", output)
        Assert.Contains("region 0,0-599,399 rect 3250,0-5250,1333", output)
        Assert.Equal(3, PagesPrinted(since))
    End Sub

    ' Reporting a library error: a text flagged "1" gets the file name, one flagged "0" does not, an unlisted code.
    <Fact>
    Public Sub ErrorHandlerShowsTheTextOfEachCode()
        Assert.Equal("Cannot open a.tif", MessageOf(Sub() Global.HPrint.HPrint.error_handler(-4, "a.tif")))
        Assert.Equal("Value(s) out of range", MessageOf(Sub() Global.HPrint.HPrint.error_handler(-1, "a.tif")))
        Assert.Equal("Error encountered", MessageOf(Sub() Global.HPrint.HPrint.error_handler(-99, "a.tif")))
    End Sub

    ' Loading a TIFF file, and the names it reports.
    <Fact>
    Public Sub OpenFileLoadsATiffIntoTheSharedImage()
        Dim name As String = Path.Combine(Folder, "wide.tif")
        Assert.Null(MessageOf(Sub() Call New Global.HPrint.HPrint().OpenFile(name)))
        Assert.Equal(2549, Global.HPrint.vimage.endx)
        Assert.Equal(3299, Global.HPrint.vimage.endy)
        Assert.Equal(0, getpixelcolor(Global.HPrint.vimage, 200, 200))
        Assert.Equal(1, getpixelcolor(Global.HPrint.vimage, 2400, 200))
        Dim other As String = Path.Combine(Folder, "wide.png")
        Assert.Equal("Invalid filetype: " & other, MessageOf(Sub() Call New Global.HPrint.HPrint().OpenFile(other)))
        Dim missing As String = Path.Combine(Folder, "missing.TIF")
        Assert.Equal("Cannot open " & missing, MessageOf(Sub() Call New Global.HPrint.HPrint().OpenFile(missing)))
    End Sub

    ' Checking a list file.
    <Fact>
    Public Sub MainReadsTheList()
        ' HPrint.Main keeps the quotes that Mono puts round a path with a space, so this path has none.
        Dim list As String = Path.GetTempFileName()
        File.WriteAllText(list, "a.tif|A" & vbCrLf & "b.tif|B" & vbCrLf & vbCrLf)
        Dim output As String = Run("HPrint.Tests.exe", list, "Return")
        Assert.Contains(":seems to have read the config file], ", output)
    End Sub
End Class
