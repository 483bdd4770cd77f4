' Stand-in for the viclib imaging library, which can't be had here: the members that HPrint calls,
' written from their callers. System.Drawing decodes the TIFF pixels; printimagenoeject draws
' nothing and writes what it was handed to standard error.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Namespace viclib
    Public Module vicwin
        Public Structure TiffData
            Public width As Integer
            Public length As Integer
            Public vbitcount As Integer
        End Structure

        Public Structure imgdes
            Public buffwidth As Integer
            Public stx As Integer
            Public sty As Integer
            Public endx As Integer
            Public endy As Integer
            Friend width As Integer
            Friend length As Integer
            Friend bitcount As Integer
            Friend ibuff() As Byte
        End Structure

        Public Structure RECT
            Public left As Integer
            Public top As Integer
            Public right As Integer
            Public bottom As Integer
        End Structure

        Public Structure BITMAPINFOHEADER
            Public biSize As Integer
        End Structure

        ' Byte sizes of the TIFF field types 0 to 12.
        Private ReadOnly Sizes() As Integer = {0, 1, 1, 2, 4, 8, 1, 1, 2, 4, 8, 4, 8}

        Private Function Number(ByRef buff As Byte, ByVal at As Integer, ByVal size As Integer, ByVal intel As Boolean) As Integer
            Dim n As Long = 0
            For i As Integer = 0 To size - 1
                n = n * 256 + Unsafe.Add(buff, If(intel, at + size - 1 - i, at + i))
            Next
            Return CInt(Math.Min(n, Integer.MaxValue))
        End Function

        ' Byte size of one item of the IFD entry at pos, from its field type.
        Private Function ItemSize(ByRef buff As Byte, ByVal pos As Integer, ByVal intel As Boolean) As Integer
            Return Sizes(Math.Min(Number(buff, pos + 2, 2, intel), 12))
        End Function

        ' Item i of the IFD entry at pos: in the entry when it fits in four bytes, else at its offset.
        Private Function Item(ByRef buff As Byte, ByVal pos As Integer, ByVal i As Integer, ByVal intel As Boolean) As Integer
            Dim size As Integer = ItemSize(buff, pos, intel)
            Dim at As Integer = pos + 8
            If size * Number(buff, pos + 4, 4, intel) > 4 Then at = Number(buff, pos + 8, 4, intel)
            Return Number(buff, at + i * size, size, intel)
        End Function

        ' Reads the header and first IFD into info; returns how far the TIFF's offsets reach, 0 if it is none.
        Private Function ReadTiff(ByRef buff As Byte, ByRef info As TiffData) As Integer
            info = New TiffData
            Dim intel As Boolean = Unsafe.Add(buff, 0) = 73
            If Unsafe.Add(buff, 1) <> Unsafe.Add(buff, 0) OrElse Not intel AndAlso Unsafe.Add(buff, 0) <> 77 OrElse Number(buff, 2, 2, intel) <> 42 Then Return 0
            Dim ifd As Integer = Number(buff, 4, 4, intel)
            Dim count As Integer = Number(buff, ifd, 2, intel)
            Dim extent As Integer = ifd + 6 + 12 * count
            Dim found(400) As Integer
            For pos As Integer = ifd + 2 To ifd + 12 * count - 10 Step 12
                Dim tag As Integer = Number(buff, pos, 2, intel)
                If tag <= 400 Then found(tag) = pos
                Dim size As Integer = ItemSize(buff, pos, intel) * Number(buff, pos + 4, 4, intel)
                If size > 4 Then extent = Math.Max(extent, Number(buff, pos + 8, 4, intel) + size)
            Next
            ' Strips (273, 279) and tiles (324, 325): offsets and byte counts.
            For Each pair() As Integer In {New Integer() {273, 279}, New Integer() {324, 325}}
                If found(pair(0)) > 0 AndAlso found(pair(1)) > 0 Then
                    For i As Integer = 0 To Number(buff, found(pair(0)) + 4, 4, intel) - 1
                        extent = Math.Max(extent, Item(buff, found(pair(0)), i, intel) + Item(buff, found(pair(1)), i, intel))
                    Next
                End If
            Next
            If found(256) = 0 OrElse found(257) = 0 Then Return 0
            info.width = Item(buff, found(256), 0, intel)
            info.length = Item(buff, found(257), 0, intel)
            info.vbitcount = If(found(258) > 0, Item(buff, found(258), 0, intel), 1) * If(found(277) > 0, Item(buff, found(277), 0, intel), 1)
            Return extent
        End Function

        Private Function ReadFile(ByVal filename As String) As Byte()
            Try
                Return File.ReadAllBytes(filename)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Public Function tiffinfofrombuffer(ByRef buff As Byte, ByRef info As TiffData) As Integer
            Return If(ReadTiff(buff, info) > 0, 0, -6)
        End Function

        Public Function tiffinfo(ByVal filename As String, ByRef info As TiffData) As Integer
            Dim data() As Byte = ReadFile(filename)
            info = New TiffData
            If data Is Nothing Then Return -4
            If data.Length < 8 Then Return -6
            Return tiffinfofrombuffer(data(0), info)
        End Function

        ' Bilevel images keep 1 bit a pixel, grey ones 8 and all others 24 (R, G, B).
        Public Function allocimage(ByRef image As imgdes, ByVal width As Integer, ByVal length As Integer, ByVal bitcount As Integer) As Integer
            If width <= 0 OrElse length <= 0 Then Return -1
            image = New imgdes
            image.bitcount = If(bitcount <= 1, 1, If(bitcount <= 8, 8, 24))
            image.buffwidth = (width * image.bitcount + 7) \ 8
            image.ibuff = New Byte(image.buffwidth * length - 1) {}
            image.width = width
            image.length = length
            image.endx = width - 1
            image.endy = length - 1
            Return 0
        End Function

        Public Sub freeimage(ByRef image As imgdes)
            image.ibuff = Nothing
            image.buffwidth = 0
        End Sub

        Public Function loadtiffrombuffer(ByRef buff As Byte, ByRef image As imgdes) As Integer
            If image.buffwidth = 0 Then Return -42
            Dim info As TiffData
            Dim data(ReadTiff(buff, info) - 1) As Byte
            If data.Length = 0 Then Return -6
            Unsafe.CopyBlock(data(0), buff, CUInt(data.Length))
            Dim bmp As Bitmap
            Try
                bmp = New Bitmap(New MemoryStream(data))
            Catch ex As ArgumentException
                Return -6
            End Try
            Dim w As Integer = Math.Min(bmp.Width, image.width)
            Dim h As Integer = Math.Min(bmp.Height, image.length)
            Dim bd As BitmapData = bmp.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)
            Dim bgr(bd.Stride * h - 1) As Byte
            Marshal.Copy(bd.Scan0, bgr, 0, bgr.Length)
            bmp.UnlockBits(bd)
            bmp.Dispose()
            Array.Clear(image.ibuff, 0, image.ibuff.Length)
            For y As Integer = 0 To h - 1
                Dim q As Integer = y * image.buffwidth
                For x As Integer = 0 To w - 1
                    Dim p As Integer = y * bd.Stride + 3 * x
                    Dim grey As Integer = (CInt(bgr(p)) + bgr(p + 1) + bgr(p + 2)) \ 3
                    Select Case image.bitcount
                        Case 1
                            If grey >= 128 Then image.ibuff(q + x \ 8) = image.ibuff(q + x \ 8) Or CByte(128 >> (x Mod 8))
                        Case 8
                            image.ibuff(q + x) = CByte(grey)
                        Case Else
                            image.ibuff(q + 3 * x) = bgr(p + 2)
                            image.ibuff(q + 3 * x + 1) = bgr(p + 1)
                            image.ibuff(q + 3 * x + 2) = bgr(p)
                    End Select
                Next
            Next
            Return 0
        End Function

        Public Function loadtif(ByVal filename As String, ByRef image As imgdes) As Integer
            Dim data() As Byte = ReadFile(filename)
            If data Is Nothing Then Return -4
            If data.Length < 8 Then Return -6
            Return loadtiffrombuffer(data(0), image)
        End Function

        ' Bilevel: 0 black, 1 white; grey: the level; colour: R + G * 256 + B * 65536.
        Public Function getpixelcolor(ByRef image As imgdes, ByVal x As Integer, ByVal y As Integer) As Integer
            If x < 0 OrElse y < 0 OrElse x >= image.width OrElse y >= image.length Then Return -1
            Dim q As Integer = y * image.buffwidth
            Select Case image.bitcount
                Case 1
                    Return (image.ibuff(q + x \ 8) >> (7 - x Mod 8)) And 1
                Case 8
                    Return image.ibuff(q + x)
                Case Else
                    Return image.ibuff(q + 3 * x) + 256 * image.ibuff(q + 3 * x + 1) + 65536 * image.ibuff(q + 3 * x + 2)
            End Select
        End Function

        ' Draws nothing: under Mono no drawing reaches the page through hdc. Writes what reached the printer.
        Public Function printimagenoeject(ByVal hwnd As Object, ByVal hdc As Integer, ByVal mode As Integer, ByRef image As imgdes, ByRef rect As RECT, ByVal color As Integer, ByVal flag As Integer) As Integer
            If image.buffwidth = 0 Then Return -42
            If rect.right <= rect.left OrElse rect.bottom <= rect.top Then Return -1
            ' The hwnd, hdc, mode, color and flag arguments are ignored here. The real library
            ' uses hdc to draw the image area from stx,sty to endx,endy into rect on the printer's
            ' device context.
            Console.Error.WriteLine("printimagenoeject: region {0},{1}-{2},{3} rect {4},{5}-{6},{7}", image.stx, image.sty, image.endx, image.endy, rect.left, rect.top, rect.right, rect.bottom)
            Return 0
        End Function
    End Module
End Namespace
