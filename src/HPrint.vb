' Provides a TIFF file loader, a translator from image-library error codes to message boxes, and
' an entry point that reads the same pipe-separated list format as Form1. OpenFile accepts only
' names ending in "tif". It reads the header for size and bit depth, reallocates vimage, loads the
' file, and hands any nonzero code to error_handler. Main fills this class's own shared Lines and
' Citation arrays, which are separate from Form1's, and sets CounterVar to 1. error_handler is
' shared and is also called by Form1 when a page fails.
Imports viclib.vicwin

Friend Class HPrint
    Dim tInfo As viclib.vicwin.TiffData
    Shared rc As Short
    Dim intFile As Short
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
    ''' Works like Form1's version: it frees the buffer, allocates, and on a nonzero code retries at
    ''' 256 by 240, returning the retry's code.
    ''' </summary>
    Function reallocimage(ByRef image As viclib.vicwin.imgdes, ByRef width As Integer, ByRef length As Integer, ByRef bitcount As Integer) As Short
        If image.buffwidth Then
            Call freeimage(image)
        End If
        reallocimage = allocimage(image, width, length, bitcount)
        If reallocimage Then reallocimage = allocimage(image, 256, 240, bitcount)
    End Function

    ''' <summary>
    ''' Each message starts with a flag character: "1" means the file name is appended and "0" means
    ''' it is not, and the flag is removed afterwards. Example: -4 with "a.tif" builds "1Cannot open
    ''' a.tif", which is shown as "Cannot open a.tif".
    ''' </summary>
    Public Shared Sub error_handler(ByVal errcode As Integer, ByRef filname As String)
        Dim errst As String
        ' Zero means success, so nothing is shown.
        If errcode Then
            Select Case errcode
                Case 0
                    errst = "0"
                Case -1
                    errst = "0Value(s) out of range"
                Case -2
                    errst = "0Error in receiving image"
                Case -3
                    errst = "1Disk full, file not written: "
                Case -4
                    errst = "1Cannot open "
                Case -5
                    errst = "0Invalid Data"
                Case -6
                    errst = "1Unreadable TIF format: "
                Case -8
                    errst = "0Unsupported TIF bits per sample"
                Case -9
                    errst = "0Unsupported compression scheme"
                Case -10
                    errst = "1Cannot create "
                Case -11
                    errst = "1Invalid filetype: "
                Case -12
                    errst = "0DIB is compressed and can not be processed"
                Case -14
                    errst = "0Insufficient memory"
                Case -16
                    errst = "1Unreadable PCX format: "
                Case -17
                    errst = "1Unreadable GIF format: "
                Case -18
                    errst = "0Printer error"
                Case -19
                    errst = "0Scanner error"
                Case -25
                    errst = "1Unreadable Targa format: "
                Case -26
                    errst = "0Image bits per pixel not supported by function"
                Case -27
                    errst = "1Unreadable BMP format: "
                Case -33
                    errst = "0No data from device"
                Case -34
                    errst = "0Function timed out"
                Case -41
                    errst = "0Print function is busy"
                Case -42
                    errst = "0Invalid image buffer address"
                Case -51
                    errst = "0TIF page not found"
                Case -44
                    errst = "0Image is too complex to complete operation"
                    'Tiff LZW compression got an error
                Case -50
                    errst = "0Function not available due to missing module"
                Case -45
                    errst = "0Paper could not be unloaded from ADF"
                Case -46
                    errst = "0ADF lid was opened"
                Case -47
                    errst = "0ADF bin is empty"
                Case -48
                    errst = "0ADF is not connected"
                Case -49
                    errst = "0ADF is connected but not ready"

                ' Codes not listed, such as -7 or any positive value, get the generic text.
                Case Else
                    errst = "0Error encountered"
            End Select
            If Left(errst, 1) <> "0" Then
                errst = errst & filname
            End If
            ' Drops the leading flag; every branch supplies one, so at least one character
            ' remains.
            errst = Right(errst, Len(errst) - 1)
            MsgBox(errst, MsgBoxStyle.Critical, "Error encountered!")
        End If
    End Sub

    Public Sub OpenFile(ByRef Filename As String)
        ' Any run-time error skips to the next statement, so retcode keeps its last assigned
        ' value.
        On Error Resume Next
        Dim ext As String
        Dim filetype, imglength As Integer
        ' Starting at -11 means any name not ending in "tif" is reported as an invalid filetype,
        ' with the name appended.
        Dim retcode As Integer = -11
        filetype = 0
        ' Only the last three characters are compared, ignoring case: "scan.TIF" matches, while
        ' "scan.tiff" gives "iff" and is rejected.
        ext = LCase(Right(Filename, 3))
        Dim info As viclib.vicwin.TiffData
        Dim bitcount, imgwidth As Integer
        If ext = "tif" Then
            filetype = 3
            retcode = tiffinfo(Filename, info)
            imgwidth = info.width
            imglength = info.length
            bitcount = info.vbitcount
        End If
        If retcode = 0 Then
            ' vimage is sized from the header before loading; if reallocimage fell back to 256 by
            ' 240, it returns 0 and loadtif still runs on that buffer.
            retcode = reallocimage(vimage, imgwidth, imglength, bitcount)
            If retcode = 0 Then
                If filetype = 3 Then
                    retcode = loadtif(Filename, vimage)
                End If
            End If
        End If
        If retcode <> 0 Then
            Call error_handler(retcode, Filename)
        End If
    End Sub

    Public Shared Sub Main()
        Dim listfile As String
        ' Unlike Form1, quotes are not stripped here, so a quoted path reaches FileOpen unchanged.
        listfile = Command()
        FileOpen(1, listfile, OpenMode.Input)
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
                ' Undoing the increment keeps stored entries contiguous from index 1.
                LinIndex = LinIndex - 1
                Continue Do
            End If
            ' As in Form1, a line with no "|" raises an index error at SplitOut(1).
            SplitOut = Split(Lin, "|")
            Lines(LinIndex) = SplitOut(0)
            Citation(LinIndex) = SplitOut(1)

        Loop
        FileClose(1)
        rc = MsgBox("seems to have read the config file")
        CounterVar = 1
    End Sub
    ''' <summary>
    ''' Shared storage filled by Main; entries start at index 1, so at most 3000 fit.
    ''' </summary>
    Shared Lines(3000) As String
    Shared Citation(3000) As String
    Shared Lin As String
    Shared CounterVar As Integer
    Shared SplitOut As Object
    Shared LinIndex As Integer

End Class
