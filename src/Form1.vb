' Prints one page per entry of a list file named on the command line, then ends the program. Load
' reads each nonblank line as an image address and a citation split at "|", and stores them from
' index 1 in Lines and Citation. It then shows the print dialog. PrintPage runs once per page,
' with CounterVar as the shared cursor. Each page downloads a TIFF into vimage, narrows its area
' when it is wider than 2249 pixels, prints it centred, and draws the citation below it.
Imports viclib.vicwin

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form
    Dim tInfo As viclib.vicwin.TiffData
    Shared rc As Short
    Dim intFile As Short
    Shared SplitOut As Object
    Dim myMemory As Integer
    Dim myHandle As Integer
    Dim tdata As viclib.vicwin.TiffData
    Dim timage As viclib.vicwin.imgdes
    Dim hwnd As Object
    Dim CropIndex As Object
    Dim rcode As Integer
    Dim prect As viclib.vicwin.RECT
    Dim docname As String
    Dim boxsize As Integer
    Dim mode As Integer
    Dim dspfct As Integer
    Dim bm As viclib.vicwin.BITMAPINFOHEADER
    Dim length As Integer
    Dim vbitcount As Integer
    Dim width As Integer
    Dim newwidth As Object
    Dim CropRightDone As Object
    Dim CropCount As Object
    ''' <summary>
    ''' Entries are stored from index 1, so these 3001-slot arrays hold at most 3000 entries; a
    ''' longer list raises an index error while loading.
    ''' </summary>
    Shared Lines(3000) As String
    Shared Citation(3000) As String
    ''' <summary>
    ''' Index of the entry the next PrintPage call prints; Load sets it to 1 before printing starts.
    ''' </summary>
    Shared CounterVar As Integer
    ''' <summary>
    ''' Count of stored entries, which is also the index of the last one.
    ''' </summary>
    Shared LinIndex As Integer
    Public Sub MainWnd_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' Command line arguments can be process here

        PrintDialog1.PrinterSettings.FromPage = 1
        PrintDialog1.PrinterSettings.ToPage = LinIndex
        PrintDialog1.Document = PrintDocument1
        'read config file
        Dim Lin As String
        Dim SplitOut As Object
        ' The whole command line is taken as the list file path, with quotes removed so that a
        ' quoted path containing spaces still opens.
        Lin = Command()
        Lin = Lin.Replace("""", "")
        FileOpen(1, Lin, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
        LinIndex = 0
        Do While Not EOF(1)
            LinIndex = LinIndex + 1
            Lin = LineInput(1)
            'gets rid of any trailing null
            Do While Len(Lin) > 0 AndAlso Asc(Mid(Lin, Len(Lin), 1)) < 32
                Lin = Mid(Lin, 1, Len(Lin) - 1)
            Loop
            ' An empty line holds no entry and is skipped.
            If Len(Lin) = 0 Then
                ' Undoing the increment keeps entries contiguous: lines A, blank, B land in slots
                ' 1 and 2.
                LinIndex = LinIndex - 1
                Continue Do
            End If
            ' A line without "|" yields one element, so reading SplitOut(1) raises an index error;
            ' text after a second "|" is ignored.
            SplitOut = Split(Lin, "|")
            Lines(LinIndex) = SplitOut(0)
            Citation(LinIndex) = SplitOut(1)
        Loop
        FileClose(1)
        CounterVar = 1
        If PrintDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            ' Print returns only after every page has been produced, so End runs after the whole
            ' job.
            AddHandler PrintDocument1.PrintPage, AddressOf PrintDocument1_PrintPage
            PrintDocument1.Print()
            End
        End If
        MsgBox("Message: Printing aborted")
        End

    End Sub
    Private Sub MainWnd_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' A buffer exists only when buffwidth is nonzero, so freeing is skipped if nothing was
        ' allocated.
        If vimage.buffwidth Then
            Call freeimage(vimage)
        End If
        End

    End Sub

    Sub PrintDocument1_PrintPage(ByVal sender As System.Object, ByVal ev As System.Drawing.Printing.PrintPageEventArgs)
        Dim imagebytes() As Byte
        ' If the address cannot be opened or the header read, rcode stays nonzero and the image is
        ' neither loaded nor printed.
        Try
            imagebytes = WebClient1.DownloadData(Lines(CounterVar))
            rcode = tiffinfofrombuffer(imagebytes(0), tdata)
        Catch ex As System.Net.WebException
            rcode = -4
        End Try
        ' If the download failed, tdata keeps the previous page's values, which then feed only the
        ' layout below, since printing is skipped.
        width = tdata.width
        length = tdata.length
        vbitcount = tdata.vbitcount

        If rcode = 0 Then
            rcode = reallocimage(vimage, width, length, vbitcount)
            If rcode = 0 Then
                rcode = loadtiffrombuffer(imagebytes(0), vimage)
            End If
        End If
        newwidth = width
        ' Columns are scanned from the right edge leftward. Each column adds its count of pixels
        ' with color 0 to a running CropCount that is never reset. Scanning stops once that total
        ' exceeds 10 or the width reaches 2249. Example: width 2400, with the first 11 such pixels
        ' in column 2300, stops with newwidth 2299.
        If rcode = 0 And width > 2249 Then
            'Crop to reduce the size if necessary
            newwidth = width - 1
            CropRightDone = 0
            CropCount = 0
            Do While newwidth > 2249 And CropRightDone = 0
                For CropIndex = 1 To length
                    If getpixelcolor(vimage, newwidth, CropIndex) = 0 Then CropCount = CropCount + 1
                Next CropIndex
                If CropCount > 10 Then CropRightDone = 1
                newwidth = newwidth - 1
            Loop
            'ok so we have cropped if needed - we just fiddle vimage to make the image smaller - leave the original alone
            rcode = allocimage(timage, newwidth, length, vbitcount)
            If rcode = 0 Then
                vimage.stx = 0
                vimage.sty = 0
                vimage.endx = newwidth
                vimage.endy = length - 1
                Call freeimage(timage)
            End If
        End If
        'Scale the image to output it to the print return for full page
        prect.top = 0
        'Scale to size of display
        width = newwidth
        If width > 2249 Then
            width = 2249
        End If
        '8.5 x 11 inches
        width = CInt(width * 1000 / 300)
        ' Example: 2249 pixels gives CInt(7496.67) = 7497, and left = 4250 - CInt(3748.5) = 4250 -
        ' 3748 = 502, because CInt rounds halves to even; right is then 7999, centred on 4250,
        ' half of 8500.
        prect.left = 4250 - CInt(width / 2)
        prect.right = prect.left + width
        ' Height uses the same scale and is capped, so 3300 rows gives 11000, which is cut to
        ' 10500.
        prect.bottom = CInt(length * 1000 / 300)
        If prect.bottom > 10500 Then
            prect.bottom = 10500
        End If

        ' The device context must be released before DrawString, since the Graphics object cannot
        ' draw while its HDC is held.
        Dim hDC As IntPtr = ev.Graphics.GetHdc()
        If rcode = 0 Then rcode = printimagenoeject(hwnd, hDC.ToInt32(), 0, vimage, prect, 0, 0)
        ev.Graphics.ReleaseHdc(hDC)


        Dim printfont As New Font("Arial", 12)
        Dim brush As New SolidBrush(System.Drawing.Color.Black)
        ' With centred alignment the text is centred on x; in the printer's default hundredths of
        ' an inch, 425 is mid-page across 8.5 inches and 1000 is 10 inches down.
        Dim xpos As Single = 425
        Dim ypos As Single = 1000
        Dim sf As New StringFormat
        sf.Alignment = StringAlignment.Center

        ev.Graphics.DrawString(Citation(CounterVar), printfont, brush, xpos, ypos, sf)
        printfont.Dispose()
        brush.Dispose()
        sf.Dispose()

        ' A failed page still prints its citation and advances, so one bad address does not stop
        ' the job.
        If rcode <> 0 Then
            Call HPrint.error_handler(rcode, Lines(CounterVar))
        End If

        CounterVar = CounterVar + 1
        If CounterVar > LinIndex Then
            ev.HasMorePages = False
        Else
            ev.HasMorePages = True
        End If
        If rcode Then MsgBox(rcode)
    End Sub
    ''' <summary>
    ''' Frees any existing buffer and allocates the requested size. If that returns nonzero, it
    ''' retries at 256 by 240 and returns the retry's code, so 0 can mean only the smaller buffer
    ''' was obtained.
    ''' </summary>
    Function reallocimage(ByRef image As viclib.vicwin.imgdes, ByRef width As Integer, ByRef length As Integer, ByRef bitcount As Integer) As Short
        If image.buffwidth Then
            Call freeimage(image)
        End If
        reallocimage = allocimage(image, width, length, bitcount)
        If reallocimage Then reallocimage = allocimage(image, 256, 240, bitcount)
    End Function
End Class
