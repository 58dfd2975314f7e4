' Keeps an off-screen frame that game drawing goes into before it is copied to the screen
' graphics, and supplies helpers that load, scale, crop, label and recolour sprite images.
' Load_Drawing must run first: it sizes DrScr from Diablo.ResType and creates DrGr, which
' DiabDrawImage, DiabDrawImagePart, WriteGametext and BltDrawImage draw through. DrawToScreen then
' copies DrScr onto Diablo.DGr. Images from DiabGetImage are halved at ResType 1, and DrawOverlay,
' DiabDrawImage and WriteGametext double the x and y they get at ResType 2. Most recolour
' functions lock a bitmap as 24bpp, copy it into a packed byte array through CopyRows, rewrite
' pixels in blue, green, red byte order while skipping the transparency key, and write the bytes
' back into the same bitmap they return.
Imports System.Runtime.InteropServices

Public Module Drawing

    ''' <summary>
    ''' Off-screen frame that DrGr draws into. UpdateTopScreenRed reassigns it, but AddToChannel
    ''' returns the same object, so DrGr still targets it afterwards.
    ''' </summary>
    Dim DrScr As Bitmap
    ''' <summary>
    ''' Nothing until Load_Drawing runs, so every helper that draws through it depends on that call
    ''' coming first.
    ''' </summary>
    Public DrGr As Graphics


    Public Declare Function BitBlt Lib "coredll.dll" (ByVal hdc As IntPtr, ByVal nXDest As Integer, ByVal nYDest As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hdcSrc As IntPtr, ByVal nXSrc As Integer, ByVal nYSrc As Integer, ByVal dwRop As Integer) As Boolean
    ''' <summary>
    ''' Copies the source rectangle to the destination and leaves out every pixel of
    ''' TransparentColor, given as 0x00BBGGRR.
    ''' </summary>
    Public Declare Function TransparentImage Lib "coredll.dll" (ByVal hdcDest As IntPtr, ByVal DstX As Integer, ByVal DstY As Integer, ByVal DstCx As Integer, ByVal DstCy As Integer, ByVal hSrc As IntPtr, ByVal SrcX As Integer, ByVal SrcY As Integer, ByVal SrcCx As Integer, ByVal SrcCy As Integer, ByVal TransparentColor As Integer) As Boolean
    ''' <summary>
    ''' Raster operation code for a straight copy of source pixels onto the destination, as passed
    ''' to BitBlt.
    ''' </summary>
    Private SRCCOPY As Integer = &HCC0020
    Private PATINVERT As Integer = &H5A0049

    ''' <summary>
    ''' Must run before any drawing through DrGr or any DrawToScreen call.
    ''' </summary>
    Public Sub Load_Drawing()

        ' ResType 1 gives a 320x240 frame. Any other value, including 2, gives 640x480.
        If Diablo.ResType = 1 Then
            DrScr = New Bitmap(320, 240)
        Else
            DrScr = New Bitmap(640, 480)
        End If
        ' DrGr is bound to this DrScr, so anything drawn through it changes DrScr in place.
        DrGr = Graphics.FromImage(DrScr)

    End Sub

    ''' <summary>
    ''' Draws the Region part of myBitmap onto g at (x, y) at the same size, with the colour 202,
    ''' 206, 234 made transparent through an ImageAttributes colour key.
    ''' </summary>
    Public Sub DrawOverlay(ByVal g As Graphics, ByVal Region As Rectangle, ByVal myBitmap As Image, ByVal x As Short, ByVal y As Short)
        ' x * 2 is worked out as Integer and narrowed back into the Short, so 100 becomes 200,
        ' while a value over 16383 no longer fits and raises an overflow.
        If Diablo.ResType = 2 Then x = x * 2 : y = y * 2
        Dim imgAttrib As New Imaging.ImageAttributes
        Dim FromPos As New Rectangle(x, y, Region.Width, Region.Height)
        ' The low and high keys are the same colour, so only that exact RGB value is dropped, not
        ' nearby shades.
        imgAttrib.SetColorKey(Color.FromArgb(202, 206, 234), Color.FromArgb(202, 206, 234))
        ' Destination and source rectangles have the same width and height, so the part is copied
        ' pixel for pixel with no scaling.
        g.DrawImage(myBitmap, FromPos, Region.X, Region.Y, Region.Width, Region.Height, GraphicsUnit.Pixel, imgAttrib)
    End Sub

    ''' <summary>
    ''' Draws the whole image into DrScr with its top-left corner at (x, y).
    ''' </summary>
    Public Sub DiabDrawImage(ByVal DiabImg As Image, ByVal x As Short, ByVal y As Short)

        If Diablo.ResType = 2 Then x = x * 2 : y = y * 2

        DrGr.DrawImage(DiabImg, x, y)

    End Sub

    ''' <summary>
    ''' Unlike DiabDrawImage, x and y are not doubled at ResType 2. Region is given in the image's
    ''' own pixels and is drawn at its own size.
    ''' </summary>
    Public Sub DiabDrawImagePart(ByVal DiabImg As Image, ByVal x As Short, ByVal y As Short, ByVal Region As Rectangle)

        DrGr.DrawImage(DiabImg, x, y, Region, GraphicsUnit.Pixel)

    End Sub

    ''' <summary>
    ''' Copies the whole off-screen frame to the origin of Diablo.DGr. Drawing into DrGr shows up on
    ''' screen only after this call.
    ''' </summary>
    Public Sub DrawToScreen()

        Diablo.DGr.DrawImage(DrScr, 0, 0)

    End Sub


    Public Function DiabGetImage(ByVal ImgPath As String) As Image
        ' ImgLoc and ImgPath are joined as plain text, so ImgLoc needs its own trailing separator
        ' unless ImgPath starts with one. Every backslash then becomes
        ' IO.Path.DirectorySeparatorChar, which leaves the path unchanged on Windows.
        Dim DiabImg As New Bitmap((Diablo.ImgLoc & ImgPath).Replace("\"c, IO.Path.DirectorySeparatorChar))

        If Diablo.ResType = 1 Then
            ' PicScale disposes the loaded bitmap and returns a new one at half size, so 64x48
            ' becomes 32x24. A 1x1 image comes back unchanged.
            DiabImg = PicScale(0.5, DiabImg)
        End If
        Return DiabImg
    End Function

    ''' <summary>
    ''' Returns a new bitmap of the source size times Scale and disposes the source, so the caller
    ''' owns only the result. CInt rounds each side half to even: at Scale 0.5, 33x20 gives 16x10. A
    ''' side that rounds to 0, such as 1x3 at 0.5, makes the Bitmap constructor throw.
    ''' </summary>
    Public Function PicScale(ByVal Scale As Double, ByVal bm_source As Image) As Image
        ' Only an exact 1x1 image skips scaling. It is returned as the same object and is not
        ' disposed.
        If bm_source.Width = 1 And bm_source.Height = 1 Then Return bm_source

        Dim bm_dest As New Bitmap(CInt(bm_source.Width * Scale), CInt(bm_source.Height * Scale))
        Dim gr_dest As Graphics = Graphics.FromImage(bm_dest)
        gr_dest.DrawImage(bm_source, New Rectangle(0, 0, bm_dest.Width, bm_dest.Height), _
            New Rectangle(0, 0, bm_source.Width, bm_source.Height), GraphicsUnit.Pixel)
        ' The source is disposed before the result is handed back, so any other reference the
        ' caller kept to it can no longer be drawn.
        bm_source.Dispose()
        PicScale = bm_dest
        gr_dest.Dispose()
    End Function

    ''' <summary>
    ''' Copies the Width by Height rectangle at (PicX, PicY) of Pic to 0,0 of a new bitmap of that
    ''' size. Pic is neither changed nor disposed, and any part of the rectangle outside Pic stays
    ''' transparent in the new bitmap.
    ''' </summary>
    Public Function GetPicSection(ByVal Pic As Image, ByVal PicX As Short, ByVal PicY As Short, ByVal Width As Short, ByVal Height As Short) As Image
        Dim Region As New Rectangle(PicX, PicY, Width, Height)

        Dim NewImg As Image = New Bitmap(Width, Height)
        Dim g As Graphics = Graphics.FromImage(NewImg)
        g.DrawImage(Pic, 0, 0, Region, GraphicsUnit.Pixel)
        g.Dispose()

        Return NewImg
    End Function

    ''' <summary>
    ''' X and Y are doubled at ResType 2, but FSize is not. A new Font and SolidBrush are created on
    ''' every call and disposed after drawing.
    ''' </summary>
    Public Sub WriteGametext(ByVal WriteText As String, ByVal X As Short, ByVal Y As Short, ByVal FSize As Byte, ByVal FontColor As Color)
        If Diablo.ResType = 2 Then X = X * 2 : Y = Y * 2
        ' The Font constructor measures FSize in points by default. DrawString places the top-left
        ' of the text layout at X, Y in DrScr.
        Using TextFont As New Font("Arial", FSize, FontStyle.Regular), TextBrush As New SolidBrush(FontColor)
            DrGr.DrawString(WriteText, TextFont, TextBrush, X, Y)
        End Using
    End Sub


    ''' <summary>
    ''' Adds Intensity to one channel of every pixel, capped at 255, and changes and returns the
    ''' same bitmap. RGBValue picks the start byte in blue, green, red order, so 2 means red. With 2
    ''' and 115, a red byte of 100 becomes 215 and one of 200 becomes 255.
    ''' </summary>
    Private Function AddToChannel(ByVal bmp As Bitmap, ByVal RGBValue As Integer, ByVal Intensity As Integer) As Image

        Dim myPixelFormat As Imaging.PixelFormat = Imaging.PixelFormat.Format24bppRgb
        Dim lockBitmap As New Rectangle(0, 0, bmp.Width, bmp.Height)
        ' Locking as Format24bppRgb gives 3 bytes a pixel in blue, green, red order, whatever
        ' format the bitmap is stored in, which is why offset 2 reaches red.
        Dim bmpData As Imaging.BitmapData = bmp.LockBits(lockBitmap, Imaging.ImageLockMode.ReadWrite, myPixelFormat)
        Dim ptr As IntPtr = bmpData.Scan0
        Dim bytCnt As Integer = bmp.Width * bmp.Height * 3
        ' An array declared with upper bound bytCnt has bytCnt + 1 elements. Only the first bytCnt
        ' are copied in and out, so the extra last byte never reaches the bitmap.
        Dim GrabBytes(bytCnt) As Byte
        Marshal.Copy(ptr, GrabBytes, 0, bytCnt)

        Dim b As Integer

        For b = RGBValue To GrabBytes.Length - 1 Step 3

            ' GrabBytes(b) + Intensity is computed as Integer, so a sum such as 300 is caught here
            ' before it would have to fit back into a Byte.
            If (GrabBytes(b) + Intensity) > 255 Then
                GrabBytes(b) = 255
            Else
                GrabBytes(b) += Intensity
            End If

        Next

        Marshal.Copy(GrabBytes, 0, ptr, bytCnt)
        ' Unlocking after the copy back is what commits the edited bytes to the bitmap, because
        ' the lock was taken ReadWrite.
        bmp.UnlockBits(bmpData)

        Return bmp
    End Function


    ''' <summary>
    ''' Tints the whole off-screen frame toward red by adding 115 to the red byte of each pixel,
    ''' capped at 255.
    ''' </summary>
    Public Sub UpdateTopScreenRed()

        DrScr = AddToChannel(DrScr, 2, 115)

    End Sub


    ''' <summary>
    ''' Copies the locked rows out to GrabBytes, or back in when ToBitmap is True, as Width * 3
    ''' bytes a row with no gap, so the recolour loops can step by 3 through every row. Locked
    ''' 24bpp rows are padded to a multiple of four bytes: a width of 5 gives 15 bytes of pixels in
    ''' a stride of 16.
    ''' </summary>
    Private Sub CopyRows(ByVal bmpData As Imaging.BitmapData, ByVal GrabBytes() As Byte, ByVal ToBitmap As Boolean)
        Dim RowLen As Integer = bmpData.Width * 3
        For y As Integer = 0 To bmpData.Height - 1
            ' Rows start Stride bytes apart in the locked buffer but RowLen bytes apart in
            ' GrabBytes. With a width of 5 and a stride of 16, row 2 starts 32 bytes past Scan0
            ' and lands at offset 30 in the array.
            Dim RowPtr As New IntPtr(bmpData.Scan0.ToInt64 + y * bmpData.Stride)
            If ToBitmap Then
                Marshal.Copy(GrabBytes, y * RowLen, RowPtr, RowLen)
            Else
                Marshal.Copy(RowPtr, GrabBytes, y * RowLen, RowLen)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Recolours bmp in place and returns it, with RGBValue choosing the mode. 4 flattens mid-tones
    ''' to one grey. 0 turns each pixel into a grey built from one of its channels. 1 or 2 add
    ''' Intensity to the green or red byte, clamped to 0 through 255, so a negative Intensity
    ''' darkens that channel.
    ''' </summary>
    Public Function UpdateMonsterColour(ByVal bmp As Bitmap, ByVal RGBValue As Integer, ByVal Intensity As Integer) As Image

        Dim Blu As Integer
        Dim Grn As Integer
        Dim Red As Integer

        Dim myPixelFormat As Imaging.PixelFormat = Imaging.PixelFormat.Format24bppRgb


        Dim lockBitmap As New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim bmpData As Imaging.BitmapData = bmp.LockBits(lockBitmap, Imaging.ImageLockMode.ReadWrite, myPixelFormat)

        Dim bytCnt As Integer = bmp.Width * bmp.Height * 3
        Dim GrabBytes(bytCnt) As Byte
        CopyRows(bmpData, GrabBytes, False)

        Dim b As Integer

        If RGBValue = 4 Then
            Dim r As Integer
            For r = 0 To GrabBytes.Length - 3 Step 3
                Blu = GrabBytes(r)
                Grn = GrabBytes(r + 1)
                Red = GrabBytes(r + 2)
                ' Dark pixels (all channels under 120), near-white pixels (all over 240) and the
                ' band around the transparency key keep their colour. Every other pixel becomes
                ' the flat grey 209, 209, 209.
                If Red < 120 And Grn < 120 And Blu < 120 Then
                ElseIf Red > 240 And Grn > 240 And Blu > 240 Then
                ElseIf Red >= 200 And Red <= 206 And Grn >= 204 And Grn <= 208 And Blu >= 232 And Blu <= 240 Then
                Else
                    ' For example, 150, 150, 150 is neither dark nor near-white and becomes 209,
                    ' 209, 209. So does 100, 200, 50, because its green is not under 120.
                    GrabBytes(r) = 209
                    GrabBytes(r + 1) = 209
                    GrabBytes(r + 2) = 209
                End If
            Next
        Else
            ' In these modes b points at the chosen channel, so b - RGBValue is the blue byte of
            ' the same pixel, and the last pixel's channel is at bytCnt - 3 + RGBValue.
            For b = RGBValue To bytCnt - 3 + RGBValue Step 3
                Blu = GrabBytes(b - RGBValue)
                Grn = GrabBytes(b - RGBValue + 1)
                Red = GrabBytes(b - RGBValue + 2)
                ' Pixels in the key band keep their bytes in every mode, so the colour 202, 206,
                ' 234 still matches the colour key used by DrawOverlay and DrawTransparent.
                If Red >= 200 And Red <= 206 And Grn >= 204 And Grn <= 208 And Blu >= 232 And Blu <= 240 Then GoTo Skip

                If RGBValue = 0 Then
                    If Blu > Grn And Blu > Red Then
                        Grn = Blu
                        Red = Blu
                    ElseIf Grn > Blu And Grn > Red Then
                        Blu = Grn
                        Red = Grn
                    Else
                        Grn = Red
                        Blu = Red
                    End If


                    GrabBytes(b - RGBValue) = Blu
                    GrabBytes(b - RGBValue + 1) = Grn
                    GrabBytes(b - RGBValue + 2) = Red
                    ' The jump keeps mode 0 from also adding Intensity to the blue byte that b
                    ' points at.
                    GoTo Skip
                End If
                ' The sum is an Integer, so both clamps see values like 300 or -30 before the Byte
                ' store. With an Intensity of -50, a byte of 30 becomes 0.
                If (GrabBytes(b) + Intensity) > 255 Then
                    GrabBytes(b) = 255
                ElseIf (GrabBytes(b) + Intensity) < 0 Then
                    GrabBytes(b) = 0
                Else
                    GrabBytes(b) += Intensity
                End If
Skip:
            Next
        End If
        ' The copy back has to come before UnlockBits, since it writes into the locked buffer
        ' behind Scan0.
        CopyRows(bmpData, GrabBytes, True)
        bmp.UnlockBits(bmpData)

        Return bmp
    End Function

    ''' <summary>
    ''' Turns strongly red pixels grey at their red level. When red exceeds blue and green by more
    ''' than 50 each, both are set to red, so red 200, green 40, blue 30 becomes 200, 200, 200. Pure
    ''' red, with green and blue both 0, keeps its colour.
    ''' </summary>
    Public Function RedToWhite(ByVal bmp As Bitmap) As Image

        Dim Blu As Byte
        Dim Grn As Byte
        Dim Red As Byte

        Dim myPixelFormat As Imaging.PixelFormat = Imaging.PixelFormat.Format24bppRgb
        Dim lockBitmap As New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim bmpData As Imaging.BitmapData = bmp.LockBits(lockBitmap, Imaging.ImageLockMode.ReadWrite, myPixelFormat)
        Dim bytCnt As Integer = bmp.Width * bmp.Height * 3
        Dim GrabBytes(bytCnt) As Byte
        CopyRows(bmpData, GrabBytes, False)

        Dim b As Integer

        For b = 0 To GrabBytes.Length - 3 Step 3
            Blu = GrabBytes(b)
            Grn = GrabBytes(b + 1)
            Red = GrabBytes(b + 2)
            ' Only these two exact colours are protected here. Other colours in the key band are
            ' left alone anyway, because their red never leads blue by more than 50.
            If Red = 202 And Grn = 206 And Blu = 234 Then GoTo Skip
            If Red = 200 And Grn = 204 And Blu = 232 Then GoTo Skip
            ' Blu + 50 is worked out as Integer, so a blue of 220 gives 270 with no Byte overflow,
            ' and the test is simply false.
            If Red > Blu + 50 And Red > Grn + 50 Then
                If Not (Grn = 0 And Blu = 0) Then
                    Blu = Red
                    Grn = Red
                End If
            End If
            GrabBytes(b) = Blu
            GrabBytes(b + 1) = Grn
            GrabBytes(b + 2) = Red
Skip:
        Next

        CopyRows(bmpData, GrabBytes, True)
        bmp.UnlockBits(bmpData)

        Return bmp
    End Function


    ''' <summary>
    ''' Darkens exact greys by 150, with a floor of 0: 200, 200, 200 becomes 50, 50, 50 and 120
    ''' becomes 0. Colours whose three channels are not equal pass through unchanged.
    ''' </summary>
    Public Function WhiteToGray(ByVal bmp As Bitmap, Optional ByVal Goat As Boolean = False) As Image

        Dim Blu As Byte
        Dim Grn As Byte
        Dim Red As Byte

        Dim myPixelFormat As Imaging.PixelFormat = Imaging.PixelFormat.Format24bppRgb
        Dim lockBitmap As New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim bmpData As Imaging.BitmapData = bmp.LockBits(lockBitmap, Imaging.ImageLockMode.ReadWrite, myPixelFormat)
        Dim bytCnt As Integer = bmp.Width * bmp.Height * 3
        Dim GrabBytes(bytCnt) As Byte
        CopyRows(bmpData, GrabBytes, False)

        Dim b As Integer

        For b = 0 To GrabBytes.Length - 3 Step 3
            Blu = GrabBytes(b)
            Grn = GrabBytes(b + 1)
            Red = GrabBytes(b + 2)
            If Red >= 200 And Red <= 206 And Grn >= 204 And Grn <= 208 And Blu >= 232 And Blu <= 240 Then GoTo Skip
            If Goat And (Grn < Blu - 10 Or Grn > Blu + 10) Then GoTo Skip

            If Red = Blu And Red = Grn Then
                ' Since red, green and blue are already equal, this test excludes black, which
                ' stays 0, 0, 0.
                If Not (Grn = 0 And Blu = 0) Then
                    If Red < 150 Then
                        Red = 0
                    Else
                        Red -= 150
                    End If
                    Blu = Red
                    Grn = Red
                End If
            End If

            GrabBytes(b) = Blu
            GrabBytes(b + 1) = Grn
            GrabBytes(b + 2) = Red
Skip:
        Next

        CopyRows(bmpData, GrabBytes, True)
        bmp.UnlockBits(bmpData)

        Return bmp
    End Function


    ''' <summary>
    ''' Exact greys under 110 become black, and greys from 110 up are raised by 110, capped at 255,
    ''' so 120 becomes 230 and 200 becomes 255.
    ''' </summary>
    Public Function BlackToGray(ByVal bmp As Bitmap, Optional ByVal Goat As Boolean = False) As Image

        Dim Blu As Byte
        Dim Grn As Byte
        Dim Red As Byte

        Dim myPixelFormat As Imaging.PixelFormat = Imaging.PixelFormat.Format24bppRgb
        Dim lockBitmap As New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim bmpData As Imaging.BitmapData = bmp.LockBits(lockBitmap, Imaging.ImageLockMode.ReadWrite, myPixelFormat)
        Dim bytCnt As Integer = bmp.Width * bmp.Height * 3
        Dim GrabBytes(bytCnt) As Byte
        CopyRows(bmpData, GrabBytes, False)

        Dim b As Integer

        For b = 0 To GrabBytes.Length - 3 Step 3
            Blu = GrabBytes(b)
            Grn = GrabBytes(b + 1)
            Red = GrabBytes(b + 2)
            If Red >= 200 And Red <= 206 And Grn >= 204 And Grn <= 208 And Blu >= 232 And Blu <= 240 Then GoTo Skip
            If Goat And (Grn < Blu - 10 Or Grn > Blu + 10) Then GoTo Skip

            If Red = Blu And Red = Grn Then
                If Not (Grn = 0 And Blu = 0) Then
                    If Red < 110 Then
                        Red = 0
                    ElseIf Red >= 145 Then
                        Red = 255
                    Else
                        Red += 110
                    End If
                    Blu = Red
                    Grn = Red
                End If
            End If

            GrabBytes(b) = Blu
            GrabBytes(b + 1) = Grn
            GrabBytes(b + 2) = Red
Skip:
        Next

        CopyRows(bmpData, GrabBytes, True)
        bmp.UnlockBits(bmpData)

        Return bmp
    End Function


    ''' <summary>
    ''' Works like RedToWhite, but a pixel whose green and blue differ by more than 10 is kept. Red
    ''' 200, green 40, blue 35 becomes 200, 200, 200, while 200, 60, 30 stays as it is.
    ''' </summary>
    Public Function GoatRedToWhite(ByVal bmp As Bitmap) As Image

        Dim Blu As Byte
        Dim Grn As Byte
        Dim Red As Byte

        Dim myPixelFormat As Imaging.PixelFormat = Imaging.PixelFormat.Format24bppRgb
        Dim lockBitmap As New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim bmpData As Imaging.BitmapData = bmp.LockBits(lockBitmap, Imaging.ImageLockMode.ReadWrite, myPixelFormat)
        Dim bytCnt As Integer = bmp.Width * bmp.Height * 3
        Dim GrabBytes(bytCnt) As Byte
        CopyRows(bmpData, GrabBytes, False)

        Dim b As Integer

        For b = 0 To GrabBytes.Length - 3 Step 3
            Blu = GrabBytes(b)
            Grn = GrabBytes(b + 1)
            Red = GrabBytes(b + 2)
            If Red = 202 And Grn = 206 And Blu = 234 Then GoTo Skip
            If Red = 200 And Grn = 204 And Blu = 232 Then GoTo Skip
            ' Blu - 10 and Blu + 10 are Integer, so a blue under 10 gives a negative bound rather
            ' than a wrapped Byte.
            If Grn < Blu - 10 Or Grn > Blu + 10 Then GoTo Skip
            If Red > Blu + 50 And Red > Grn + 50 Then
                If Not (Grn = 0 And Blu = 0) Then
                    Blu = Red
                    Grn = Red
                End If
            End If
            GrabBytes(b) = Blu
            GrabBytes(b + 1) = Grn
            GrabBytes(b + 2) = Red
Skip:
        Next

        CopyRows(bmpData, GrabBytes, True)
        bmp.UnlockBits(bmpData)

        Return bmp
    End Function

    ''' <summary>
    ''' For reds that pass the same filters as GoatRedToWhite, only the red byte rises by 50, capped
    ''' at 255. Red 150, green 40, blue 40 becomes 200, 40, 40, and a red of 220 goes to 255.
    ''' </summary>
    Public Function GoatRedToOrange(ByVal bmp As Bitmap) As Image

        Dim Blu As Byte
        Dim Grn As Byte
        Dim Red As Byte

        Dim myPixelFormat As Imaging.PixelFormat = Imaging.PixelFormat.Format24bppRgb
        Dim lockBitmap As New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim bmpData As Imaging.BitmapData = bmp.LockBits(lockBitmap, Imaging.ImageLockMode.ReadWrite, myPixelFormat)
        Dim bytCnt As Integer = bmp.Width * bmp.Height * 3
        Dim GrabBytes(bytCnt) As Byte
        CopyRows(bmpData, GrabBytes, False)

        Dim b As Integer

        For b = 0 To GrabBytes.Length - 3 Step 3
            Blu = GrabBytes(b)
            Grn = GrabBytes(b + 1)
            Red = GrabBytes(b + 2)
            If Red = 202 And Grn = 206 And Blu = 234 Then GoTo Skip
            If Red = 200 And Grn = 204 And Blu = 232 Then GoTo Skip
            If Grn < Blu - 10 Or Grn > Blu + 10 Then GoTo Skip
            If Red > Blu + 50 And Red > Grn + 50 Then
                If Not (Grn = 0 And Blu = 0) Then
                    ' 205 + 50 = 255, so from 205 up red is set to 255 directly instead of
                    ' overflowing the Byte.
                    If Red >= 205 Then
                        Red = 255
                    Else
                        Red += 50
                    End If
                End If
            End If
            GrabBytes(b) = Blu
            GrabBytes(b + 1) = Grn
            GrabBytes(b + 2) = Red
Skip:
        Next

        CopyRows(bmpData, GrabBytes, True)
        bmp.UnlockBits(bmpData)

        Return bmp
    End Function

    ''' <summary>
    ''' Swaps red and blue on reddish pixels, with a margin of 30 rather than 50. Red 120, green 60,
    ''' blue 70 passes, since 120 is over 100 and over 90, and becomes 70, 60, 120.
    ''' </summary>
    Public Function GoatRedToBlue(ByVal bmp As Bitmap) As Image

        Dim Blu As Byte
        Dim Grn As Byte
        Dim Red As Byte

        Dim myPixelFormat As Imaging.PixelFormat = Imaging.PixelFormat.Format24bppRgb
        Dim lockBitmap As New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim bmpData As Imaging.BitmapData = bmp.LockBits(lockBitmap, Imaging.ImageLockMode.ReadWrite, myPixelFormat)
        Dim bytCnt As Integer = bmp.Width * bmp.Height * 3
        Dim GrabBytes(bytCnt) As Byte
        CopyRows(bmpData, GrabBytes, False)

        Dim b As Integer

        For b = 0 To GrabBytes.Length - 3 Step 3
            Blu = GrabBytes(b)
            Grn = GrabBytes(b + 1)
            Red = GrabBytes(b + 2)
            If Red = 202 And Grn = 206 And Blu = 234 Then GoTo Skip
            If Red = 200 And Grn = 204 And Blu = 232 Then GoTo Skip
            If Grn < Blu - 10 Or Grn > Blu + 10 Then GoTo Skip
            If Red > Blu + 30 And Red > Grn + 30 Then
                If Not (Grn = 0 And Blu = 0) Then
                    Dim Temp As Byte = Blu
                    Blu = Red
                    Red = Temp
                End If
            End If
            GrabBytes(b) = Blu
            GrabBytes(b + 1) = Grn
            GrabBytes(b + 2) = Red
Skip:
        Next

        CopyRows(bmpData, GrabBytes, True)
        bmp.UnlockBits(bmpData)

        Return bmp
    End Function

    ''' <summary>
    ''' Swaps red and blue for any pixel whose red leads both other channels by more than 50, pure
    ''' red included, so 255, 0, 0 becomes 0, 0, 255. Only the two exact key colours are protected.
    ''' </summary>
    Public Function RedToBlue(ByVal bmp As Bitmap) As Image

        Dim Blu As Byte
        Dim Grn As Byte
        Dim Red As Byte

        Dim myPixelFormat As Imaging.PixelFormat = Imaging.PixelFormat.Format24bppRgb
        Dim lockBitmap As New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim bmpData As Imaging.BitmapData = bmp.LockBits(lockBitmap, Imaging.ImageLockMode.ReadWrite, myPixelFormat)
        Dim bytCnt As Integer = bmp.Width * bmp.Height * 3
        Dim GrabBytes(bytCnt) As Byte
        CopyRows(bmpData, GrabBytes, False)

        Dim b As Integer

        For b = 0 To GrabBytes.Length - 3 Step 3
            Blu = GrabBytes(b)
            Grn = GrabBytes(b + 1)
            Red = GrabBytes(b + 2)
            If Red = 202 And Grn = 206 And Blu = 234 Then GoTo Skip
            If Red = 200 And Grn = 204 And Blu = 232 Then GoTo Skip
            If Red > Blu + 50 And Red > Grn + 50 Then
                Dim Temp As Byte = Blu
                Blu = Red
                Red = Temp
            End If
            GrabBytes(b) = Blu
            GrabBytes(b + 1) = Grn
            GrabBytes(b + 2) = Red
Skip:
        Next

        CopyRows(bmpData, GrabBytes, True)
        bmp.UnlockBits(bmpData)

        Return bmp
    End Function

    ''' <summary>
    ''' Swaps red and green on pixels whose red leads both other channels by more than 50, and skips
    ''' the whole key band. Red 200, green 30, blue 10 becomes 30, 200, 10.
    ''' </summary>
    Public Function RedToGreen(ByVal bmp As Bitmap) As Image

        Dim Blu As Byte
        Dim Grn As Byte
        Dim Red As Byte

        Dim myPixelFormat As Imaging.PixelFormat = Imaging.PixelFormat.Format24bppRgb
        Dim lockBitmap As New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim bmpData As Imaging.BitmapData = bmp.LockBits(lockBitmap, Imaging.ImageLockMode.ReadWrite, myPixelFormat)
        Dim bytCnt As Integer = bmp.Width * bmp.Height * 3
        Dim GrabBytes(bytCnt) As Byte
        CopyRows(bmpData, GrabBytes, False)

        Dim b As Integer

        For b = 0 To GrabBytes.Length - 3 Step 3
            Blu = GrabBytes(b)
            Grn = GrabBytes(b + 1)
            Red = GrabBytes(b + 2)
            If Red >= 200 And Red <= 206 And Grn >= 204 And Grn <= 208 And Blu >= 232 And Blu <= 240 Then GoTo Skip
            If Red > Blu + 50 And Red > Grn + 50 Then
                Dim Temp As Byte = Grn
                Grn = Red
                Red = Temp
            End If
            GrabBytes(b) = Blu
            GrabBytes(b + 1) = Grn
            GrabBytes(b + 2) = Red
Skip:
        Next

        CopyRows(bmpData, GrabBytes, True)
        bmp.UnlockBits(bmpData)

        Return bmp
    End Function

    ''' <summary>
    ''' On strongly red pixels that are not pure red, lowers red by 60 with a floor of 0 and raises
    ''' green by 40 with a cap of 255. Red 220, green 80, blue 40 becomes 160, 120, 40.
    ''' </summary>
    Public Function RedToYellow(ByVal bmp As Bitmap) As Image

        Dim Blu As Byte
        Dim Grn As Byte
        Dim Red As Byte

        Dim myPixelFormat As Imaging.PixelFormat = Imaging.PixelFormat.Format24bppRgb
        Dim lockBitmap As New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim bmpData As Imaging.BitmapData = bmp.LockBits(lockBitmap, Imaging.ImageLockMode.ReadWrite, myPixelFormat)
        Dim bytCnt As Integer = bmp.Width * bmp.Height * 3
        Dim GrabBytes(bytCnt) As Byte
        CopyRows(bmpData, GrabBytes, False)

        Dim b As Integer

        For b = 0 To GrabBytes.Length - 3 Step 3
            Blu = GrabBytes(b)
            Grn = GrabBytes(b + 1)
            Red = GrabBytes(b + 2)
            If Red = 202 And Grn = 206 And Blu = 234 Then GoTo Skip
            If Red = 200 And Grn = 204 And Blu = 232 Then GoTo Skip
            If Red > Blu + 50 And Red > Grn + 50 Then
                If Not (Grn = 0 And Blu = 0) Then
                    If Red <= 60 Then
                        Red = 0
                    Else
                        Red -= 60
                    End If
                    ' 215 + 40 = 255, so from 215 up green is set to 255 rather than overflowing.
                    If Grn >= 215 Then
                        Grn = 255
                    Else
                        Grn += 40
                    End If
                End If
            End If
            GrabBytes(b) = Blu
            GrabBytes(b + 1) = Grn
            GrabBytes(b + 2) = Red
Skip:
        Next

        CopyRows(bmpData, GrabBytes, True)
        bmp.UnlockBits(bmpData)

        Return bmp
    End Function

    ''' <summary>
    ''' Turns strongly red pixels into a grey of red minus 100, with a floor of 0. Red 180, green
    ''' 40, blue 40 becomes 80, 80, 80, and 90, 20, 30 becomes black.
    ''' </summary>
    Public Function RedToBlack(ByVal bmp As Bitmap, Optional ByVal Goat As Boolean = False) As Image

        Dim Blu As Byte
        Dim Grn As Byte
        Dim Red As Byte

        Dim myPixelFormat As Imaging.PixelFormat = Imaging.PixelFormat.Format24bppRgb
        Dim lockBitmap As New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim bmpData As Imaging.BitmapData = bmp.LockBits(lockBitmap, Imaging.ImageLockMode.ReadWrite, myPixelFormat)
        Dim bytCnt As Integer = bmp.Width * bmp.Height * 3
        Dim GrabBytes(bytCnt) As Byte
        CopyRows(bmpData, GrabBytes, False)

        Dim b As Integer

        For b = 0 To GrabBytes.Length - 3 Step 3
            Blu = GrabBytes(b)
            Grn = GrabBytes(b + 1)
            Red = GrabBytes(b + 2)
            If Red >= 200 And Red <= 206 And Grn >= 204 And Grn <= 208 And Blu >= 232 And Blu <= 240 Then GoTo Skip
            If Goat And (Grn < Blu - 10 Or Grn > Blu + 10) Then GoTo Skip
            If Red > Blu + 50 And Red > Grn + 50 Then
                If Not (Grn = 0 And Blu = 0) Then
                    ' Red - 100 is Integer, so a red of 90 gives -10 here instead of wrapping
                    ' around as a Byte.
                    If Red - 100 < 0 Then
                        Red = 0
                    Else
                        Red -= 100
                    End If
                    Blu = Red
                    Grn = Red
                End If
            End If
            GrabBytes(b) = Blu
            GrabBytes(b + 1) = Grn
            GrabBytes(b + 2) = Red
Skip:
        Next

        CopyRows(bmpData, GrabBytes, True)
        bmp.UnlockBits(bmpData)

        Return bmp
    End Function

    ''' <summary>
    ''' Acts on pixels whose red leads blue and green by more than 50, and swaps their green and
    ''' blue bytes. Red 200, green 30, blue 10 becomes 200, 10, 30.
    ''' </summary>
    Public Function BlueToGreen(ByVal bmp As Bitmap) As Image

        Dim Blu As Byte
        Dim Grn As Byte
        Dim Red As Byte

        Dim myPixelFormat As Imaging.PixelFormat = Imaging.PixelFormat.Format24bppRgb
        Dim lockBitmap As New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim bmpData As Imaging.BitmapData = bmp.LockBits(lockBitmap, Imaging.ImageLockMode.ReadWrite, myPixelFormat)
        Dim bytCnt As Integer = bmp.Width * bmp.Height * 3
        Dim GrabBytes(bytCnt) As Byte
        CopyRows(bmpData, GrabBytes, False)

        Dim b As Integer
        For b = 0 To GrabBytes.Length - 3 Step 3
            Blu = GrabBytes(b)
            Grn = GrabBytes(b + 1)
            Red = GrabBytes(b + 2)
            If Red >= 200 And Red <= 206 And Grn >= 204 And Grn <= 208 And Blu >= 232 And Blu <= 240 Then GoTo Skip
            If Red > Blu + 50 And Red > Grn + 50 Then
                Dim Temp As Byte = Grn
                Grn = Blu
                Blu = Temp
            End If
            GrabBytes(b) = Blu
            GrabBytes(b + 1) = Grn
            GrabBytes(b + 2) = Red
Skip:
        Next

        CopyRows(bmpData, GrabBytes, True)
        bmp.UnlockBits(bmpData)

        Return bmp
    End Function

    ''' <summary>
    ''' Pixels whose blue leads red and green by more than 50 become a grey of blue minus 100, with
    ''' a floor of 0. Red 40, green 40, blue 180 becomes 80, 80, 80.
    ''' </summary>
    Public Function BlueToBlack(ByVal bmp As Bitmap, Optional ByVal Goat As Boolean = False) As Image

        Dim Blu As Byte
        Dim Grn As Byte
        Dim Red As Byte

        Dim myPixelFormat As Imaging.PixelFormat = Imaging.PixelFormat.Format24bppRgb
        Dim lockBitmap As New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim bmpData As Imaging.BitmapData = bmp.LockBits(lockBitmap, Imaging.ImageLockMode.ReadWrite, myPixelFormat)
        Dim bytCnt As Integer = bmp.Width * bmp.Height * 3
        Dim GrabBytes(bytCnt) As Byte
        CopyRows(bmpData, GrabBytes, False)

        Dim b As Integer
        For b = 0 To GrabBytes.Length - 3 Step 3
            Blu = GrabBytes(b)
            Grn = GrabBytes(b + 1)
            Red = GrabBytes(b + 2)
            If Red >= 200 And Red <= 206 And Grn >= 204 And Grn <= 208 And Blu >= 232 And Blu <= 240 Then GoTo Skip
            If Goat And (Grn < Blu - 10 Or Grn > Blu + 10) Then GoTo Skip
            If Blu > Red + 50 And Blu > Grn + 50 Then
                If Not (Grn = 0 And Blu = 0) Then
                    If Blu - 100 < 0 Then
                        Blu = 0
                    Else
                        Blu -= 100
                    End If
                    Red = Blu
                    Grn = Blu
                End If
            End If
            GrabBytes(b) = Blu
            GrabBytes(b + 1) = Grn
            GrabBytes(b + 2) = Red
Skip:
        Next

        CopyRows(bmpData, GrabBytes, True)
        bmp.UnlockBits(bmpData)

        Return bmp
    End Function

    ''' <summary>
    ''' Swaps red and blue on every pixel outside the key band, then raises the new red by 50,
    ''' capped at 255. Red 30, green 60, blue 180 becomes 230, 60, 30.
    ''' </summary>
    Public Function BlueToOrange(ByVal bmp As Bitmap) As Image

        Dim Blu As Byte
        Dim Grn As Byte
        Dim Red As Byte

        Dim myPixelFormat As Imaging.PixelFormat = Imaging.PixelFormat.Format24bppRgb
        Dim lockBitmap As New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim bmpData As Imaging.BitmapData = bmp.LockBits(lockBitmap, Imaging.ImageLockMode.ReadWrite, myPixelFormat)
        Dim bytCnt As Integer = bmp.Width * bmp.Height * 3
        Dim GrabBytes(bytCnt) As Byte
        CopyRows(bmpData, GrabBytes, False)

        Dim b As Integer
        For b = 0 To GrabBytes.Length - 3 Step 3
            Blu = GrabBytes(b)
            Grn = GrabBytes(b + 1)
            Red = GrabBytes(b + 2)
            If Red >= 200 And Red <= 206 And Grn >= 204 And Grn <= 208 And Blu >= 232 And Blu <= 240 Then GoTo Skip
            Dim Temp As Byte = Blu
            Blu = Red
            Red = Temp
            ' 205 is the cap threshold because 205 + 50 = 255.
            If Red >= 205 Then
                Red = 255
            Else
                Red += 50
            End If

            GrabBytes(b) = Blu
            GrabBytes(b + 1) = Grn
            GrabBytes(b + 2) = Red
Skip:
        Next

        CopyRows(bmpData, GrabBytes, True)
        bmp.UnlockBits(bmpData)

        Return bmp
    End Function

    ''' <summary>
    ''' Acts on pixels whose red leads both other channels by more than 50 and exchanges green with
    ''' blue. Red 200, green 30, blue 10 becomes 200, 10, 30.
    ''' </summary>
    Public Function GreenToBlue(ByVal bmp As Bitmap) As Image

        Dim Blu As Byte
        Dim Grn As Byte
        Dim Red As Byte

        Dim myPixelFormat As Imaging.PixelFormat = Imaging.PixelFormat.Format24bppRgb
        Dim lockBitmap As New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim bmpData As Imaging.BitmapData = bmp.LockBits(lockBitmap, Imaging.ImageLockMode.ReadWrite, myPixelFormat)
        Dim bytCnt As Integer = bmp.Width * bmp.Height * 3
        Dim GrabBytes(bytCnt) As Byte
        CopyRows(bmpData, GrabBytes, False)

        Dim b As Integer
        For b = 0 To GrabBytes.Length - 3 Step 3
            Blu = GrabBytes(b)
            Grn = GrabBytes(b + 1)
            Red = GrabBytes(b + 2)
            If Red >= 200 And Red <= 206 And Grn >= 204 And Grn <= 208 And Blu >= 232 And Blu <= 240 Then GoTo Skip
            If Red > Blu + 50 And Red > Grn + 50 Then
                Dim Temp As Byte = Blu
                Blu = Grn
                Grn = Temp
            End If
            GrabBytes(b) = Blu
            GrabBytes(b + 1) = Grn
            GrabBytes(b + 2) = Red
Skip:
        Next

        CopyRows(bmpData, GrabBytes, True)
        bmp.UnlockBits(bmpData)

        Return bmp
    End Function

    ''' <summary>
    ''' Swaps red and green when red leads both other channels by more than 50, so 200, 30, 10
    ''' becomes 30, 200, 10.
    ''' </summary>
    Public Function GreenToRed(ByVal bmp As Bitmap) As Image

        Dim Blu As Byte
        Dim Grn As Byte
        Dim Red As Byte

        Dim myPixelFormat As Imaging.PixelFormat = Imaging.PixelFormat.Format24bppRgb
        Dim lockBitmap As New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim bmpData As Imaging.BitmapData = bmp.LockBits(lockBitmap, Imaging.ImageLockMode.ReadWrite, myPixelFormat)
        Dim bytCnt As Integer = bmp.Width * bmp.Height * 3
        Dim GrabBytes(bytCnt) As Byte
        CopyRows(bmpData, GrabBytes, False)

        Dim b As Integer
        For b = 0 To GrabBytes.Length - 3 Step 3
            Blu = GrabBytes(b)
            Grn = GrabBytes(b + 1)
            Red = GrabBytes(b + 2)
            If Red >= 200 And Red <= 206 And Grn >= 204 And Grn <= 208 And Blu >= 232 And Blu <= 240 Then GoTo Skip
            If Red > Blu + 50 And Red > Grn + 50 Then
                Dim Temp As Byte = Red
                Red = Grn
                Grn = Temp
            End If
            GrabBytes(b) = Blu
            GrabBytes(b + 1) = Grn
            GrabBytes(b + 2) = Red
Skip:
        Next

        CopyRows(bmpData, GrabBytes, True)
        bmp.UnlockBits(bmpData)

        Return bmp
    End Function

    ''' <summary>
    ''' Sets the red byte of every pixel outside the key band to 255 and leaves green and blue
    ''' alone. Red 40, green 80, blue 120 becomes 255, 80, 120.
    ''' </summary>
    Public Function InvPicRed(ByVal bmp As Bitmap) As Image

        Dim Blu As Byte
        Dim Grn As Byte
        Dim Red As Byte

        Dim myPixelFormat As Imaging.PixelFormat = Imaging.PixelFormat.Format24bppRgb
        Dim lockBitmap As New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim bmpData As Imaging.BitmapData = bmp.LockBits(lockBitmap, Imaging.ImageLockMode.ReadWrite, myPixelFormat)
        Dim bytCnt As Integer = bmp.Width * bmp.Height * 3
        Dim GrabBytes(bytCnt) As Byte
        CopyRows(bmpData, GrabBytes, False)

        Dim b As Integer
        For b = 0 To GrabBytes.Length - 3 Step 3
            Blu = GrabBytes(b)
            Grn = GrabBytes(b + 1)
            Red = GrabBytes(b + 2)
            If Red >= 200 And Red <= 206 And Grn >= 204 And Grn <= 208 And Blu >= 232 And Blu <= 240 Then GoTo Skip
            Red = 255
            GrabBytes(b + 2) = Red
Skip:
        Next
        CopyRows(bmpData, GrabBytes, True)
        bmp.UnlockBits(bmpData)
        Return bmp
    End Function

    ''' <summary>
    ''' Scales all three channels of each pixel outside the key band by ShadeLvl percent. CByte
    ''' rounds half to even, so at 50 a channel of 101 gives 50.5 and becomes 50, while 103 gives
    ''' 51.5 and becomes 52. Above 100, a product over 255 makes CByte throw an overflow.
    ''' </summary>
    Public Function CellShader(ByVal bmp As Bitmap, ByVal ShadeLvl As Byte) As Image
        Dim Blu As Integer
        Dim Grn As Integer
        Dim Red As Integer

        Dim myPixelFormat As Imaging.PixelFormat = Imaging.PixelFormat.Format24bppRgb
        Dim lockBitmap As New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim bmpData As Imaging.BitmapData = bmp.LockBits(lockBitmap, Imaging.ImageLockMode.ReadWrite, myPixelFormat)
        Dim bytCnt As Integer = bmp.Width * bmp.Height * 3
        Dim GrabBytes(bytCnt) As Byte
        CopyRows(bmpData, GrabBytes, False)

        ' The / operator divides as Double, so a ShadeLvl of 75 gives 0.75, not 0.
        Dim FormPercent As Double = ShadeLvl / 100

        Dim b As Integer

        For b = 0 To GrabBytes.Length - 3 Step 3
            Blu = GrabBytes(b)
            Grn = GrabBytes(b + 1)
            Red = GrabBytes(b + 2)

            If Red >= 200 And Red <= 206 And Grn >= 204 And Grn <= 208 And Blu >= 232 And Blu <= 240 Then GoTo Skip

            Blu = CByte(Blu * FormPercent)
            Grn = CByte(Grn * FormPercent)
            Red = CByte(Red * FormPercent)

            GrabBytes(b) = Blu
            GrabBytes(b + 1) = Grn
            GrabBytes(b + 2) = Red
Skip:
        Next
        CopyRows(bmpData, GrabBytes, True)
        bmp.UnlockBits(bmpData)
        Return bmp
    End Function

    ''' <summary>
    ''' Draws part of myBitmap onto g through the native TransparentImage call. The Graphics opened
    ''' on myBitmap is disposed here, while g stays with the caller.
    ''' </summary>
    Public Sub DrawTransparent(ByVal g As Graphics, ByVal Region As Rectangle, ByVal myBitmap As Bitmap, ByVal x As Short, ByVal y As Short)
        Dim srcGraph As Graphics = Graphics.FromImage(myBitmap)
        ' Region sets the source rectangle and the size. x and y are not doubled at ResType 2.
        ' Pixels of the key colour 202, 206, 234 (&HEACECA as 0x00BBGGRR) are left undrawn, as in
        ' DrawOverlay. Both device contexts are released, so both graphics can draw again.
        Dim hdc As IntPtr = g.GetHdc, srcHdc As IntPtr = srcGraph.GetHdc
        TransparentImage(hdc, x, y, Region.Width, Region.Height, srcHdc, Region.X, Region.Y, Region.Width, Region.Height, &HEACECA)
        g.ReleaseHdc(hdc)
        srcGraph.ReleaseHdc(srcHdc)
        srcGraph.Dispose()
    End Sub

    ''' <summary>
    ''' Copies the whole image into DrScr at (x, y) with BitBlt and SRCCOPY, with no transparency
    ''' and no doubling at ResType 2. Graphics.FromImage throws for images in an indexed pixel
    ''' format.
    ''' </summary>
    Private Sub BltDrawImage(ByVal DiabImg As Image, ByVal x As Short, ByVal y As Short)
        Dim srcGraph As Graphics = Graphics.FromImage(DiabImg)
        Dim hdc As IntPtr = DrGr.GetHdc, srcHdc As IntPtr = srcGraph.GetHdc
        BitBlt(hdc, x, y, DiabImg.Width, DiabImg.Height, srcHdc, 0, 0, SRCCOPY)
        ' A Graphics cannot draw while its HDC is held, so both HDCs are released before srcGraph
        ' is disposed.
        DrGr.ReleaseHdc(hdc)
        srcGraph.ReleaseHdc(srcHdc)

        srcGraph.Dispose()
    End Sub

    ''' <summary>
    ''' Copies the rect area of the surface behind gx into a new bitmap of rect's size, reading from
    ''' rect.Left, rect.Top and writing at 0,0. The caller owns the returned bitmap, and gx is
    ''' released but not disposed.
    ''' </summary>
    Private Function GetControlBitmap(ByVal gx As Graphics, ByVal rect As Rectangle) As Bitmap
        Dim allBits As New Bitmap(rect.Width, rect.Height)
        ' Get its Graphics.
        Dim g_all As Graphics = Graphics.FromImage(allBits)
        Dim hdc As IntPtr = g_all.GetHdc, srcHdc As IntPtr = gx.GetHdc
        BitBlt(hdc, 0, 0, rect.Width, rect.Height, srcHdc, rect.Left, rect.Top, SRCCOPY)
        g_all.ReleaseHdc(hdc)
        ' Until this release, gx cannot be drawn on or have its HDC taken again.
        gx.ReleaseHdc(srcHdc)
        g_all.Dispose()
        Return allBits
    End Function

End Module
