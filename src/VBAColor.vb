' Reduces an image file to one colour by scaling it down to a single pixel, then reports that
' colour's HSL brightness, its luminance Y, or its CIELab lightness L. Each image function calls
' FromFile, which loads the file, copies it into a Bitmap and shrinks it with ResizeImg, then
' passes the pixel's R, G and B bytes to the matching per-colour function. Luminance and lightness
' both go through ToXYZ. Each conversion method catches exceptions, calls ErrMsg and returns its
' type's default value.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic


''' <summary>
''' Funções de Cor Para VBA
''' </summary>
<Guid("AAA00961-AA05-AA92-AAAA-000000000203")>
<ClassInterface(ClassInterfaceType.AutoDual)>
<ComVisible(True)> Public Class VBAColor
    ''' <summary>
    ''' Holds XYZ values on a 0–100 scale, where white (255,255,255) gives Y = 100.
    ''' </summary>
    Private Structure XYZ
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
    End Structure

    <ComRegisterFunction()>
    Friend Shared Sub Register(ByVal t As Type)
        Call RegistrationHelper.DeleteOldVersionKeys("AAA00961-AA05-AA92-AAAA-000000000203")
    End Sub

    Public Function ImageGetBrightness(ByVal sFile As String) As Single
        Try
            With FromFile(sFile)
                Return GetBrightness(.R, .G, .B)
            End With
        Catch ex As System.Exception
            ' Stop breaks into the debugger only when ErrMsg returns True; otherwise 0 is
            ' returned, which callers cannot tell apart from a black image.
            If ErrMsg(ex) Then Stop
            Return Nothing
        End Try
    End Function
    Public Function ImageToY(ByVal sFile As String) As Double
        Try
            With FromFile(sFile)
                Return ToY(.R, .G, .B)
            End With
        Catch ex As System.Exception
            If ErrMsg(ex) Then Stop
            Return Nothing
        End Try
    End Function
    Public Function ToCIELab_L(ByVal sFile As String) As Double
        Try
            With FromFile(sFile)
                ' The Byte arguments select the private Byte overload, not this public String
                ' function.
                Return ToCIELab_L(.R, .G, .B)
            End With
        Catch ex As System.Exception
            If ErrMsg(ex) Then Stop
            Return Nothing
        End Try
    End Function

    Private Function FromFile(ByVal sFile As String) As Color
        Try
            ' Each image is disposed, which also releases the file.
            Using vImg As Image = Image.FromFile(sFile), VBmp As New Bitmap(vImg), vPixel As Bitmap = ResizeImg(VBmp, New Size(1, 1))
                Return vPixel.GetPixel(0, 0)
            End Using
        Catch ex As System.Exception
            If ErrMsg(ex) Then Stop
            Return Nothing
        End Try
    End Function

    Private Function ResizeImg(ByVal vBitmap As Bitmap, ByVal vNewSize As Size) As Bitmap
        Try

            Dim vNewBitmap As New Bitmap(vNewSize.Width, vNewSize.Height)
            Using vGr As Graphics = Graphics.FromImage(vNewBitmap)

                ' These high-quality modes make the shrink blend the source pixels rather than
                ' pick a few.
                vGr.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                vGr.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                vGr.CompositingQuality = Drawing2D.CompositingQuality.HighQuality

                vGr.DrawImage(vBitmap, 0, 0, vNewBitmap.Width, vNewBitmap.Height)
            End Using
            ' The caller owns and must dispose the returned bitmap; FromFile does this through its
            ' Using block.
            Return vNewBitmap
        Catch vEx As Exception
            If ErrMsg(vEx) Then Stop
            Return Nothing
        End Try
    End Function

    Public Function GetBrightness(ByVal R As Byte, ByVal G As Byte, ByVal B As Byte) As Single
        Try
            ' Alpha is fixed at 255. GetBrightness returns (max+min)/2 of the channels on 0–1, so
            ' (255,0,0) gives 0.5.
            Return Color.FromArgb(255, R, G, B).GetBrightness
        Catch ex As System.Exception
            If ErrMsg(ex) Then Stop
            Return Nothing
        End Try
    End Function

    Public Function ToY(ByVal R As Byte, ByVal G As Byte, ByVal B As Byte) As Double
        Try
            Return ToXYZ(R, G, B).Y
        Catch ex As System.Exception
            If ErrMsg(ex) Then Stop
            Return Nothing
        End Try
    End Function

    Private Function ToXYZ(ByVal R As Byte, ByVal G As Byte, ByVal B As Byte) As XYZ
        Try
            ' Dividing a Byte with / yields a Double in 0–1.
            Dim var_R As Double = R / 255
            Dim var_G As Double = G / 255
            Dim var_B As Double = B / 255

            ' Above 0.04045 the sRGB gamma curve is undone; below, a linear segment applies. For
            ' example 128/255 ≈ 0.502 becomes ((0.502+0.055)/1.055)^2.4 ≈ 0.216.
            If var_R > 0.04045 Then
                var_R = ((var_R + 0.055) / 1.055) ^ 2.4
            Else
                var_R = var_R / 12.92
            End If
            If var_G > 0.04045 Then
                var_G = ((var_G + 0.055) / 1.055) ^ 2.4
            Else
                var_G = var_G / 12.92
            End If
            If var_B > 0.04045 Then
                var_B = ((var_B + 0.055) / 1.055) ^ 2.4
            Else
                var_B = var_B / 12.92
            End If

            var_R = var_R * 100
            var_G = var_G * 100
            var_B = var_B * 100

            ' The results are rounded to Single before being stored in the Double fields, so only
            ' Single precision survives.
            Dim X As Single = CSng(var_R * 0.4124 + var_G * 0.3576 + var_B * 0.1805)
            ' The Y coefficients sum to 1, so grey 128 gives Y ≈ 0.216 × 100 = 21.6.
            Dim Y As Single = CSng(var_R * 0.2126 + var_G * 0.7152 + var_B * 0.0722)
            Dim Z As Single = CSng(var_R * 0.0193 + var_G * 0.1192 + var_B * 0.9505)

            Return New XYZ With {.X = X, .Y = Y, .Z = Z}
        Catch ex As System.Exception
            If ErrMsg(ex) Then Stop
            Return Nothing
        End Try
    End Function

    ' //CIELab L
    Private Function ToCIELab_L(ByVal R As Byte, ByVal G As Byte, ByVal B As Byte) As Double
        Try
            Dim vXYZ As XYZ = ToXYZ(R, G, B)
            Return ToCIELab_L(vXYZ.X, vXYZ.Y, vXYZ.Z)
        Catch ex As System.Exception
            If ErrMsg(ex) Then Stop
            Return Nothing
        End Try
    End Function

    Private Function ToCIELab_L(ByVal X As Double, ByVal Y As Double, ByVal Z As Double) As Double
        Try
            ' Each value is divided by its D65 white reference, so white maps to about 1.
            Dim var_X As Double = X / 95.047 'Observer= 2, Illuminant= D65
            Dim var_Y As Double = Y / 100.0
            Dim var_Z As Double = Z / 108.883

            ' A cube root is taken above 0.008856; below it, a linear segment keeps small values
            ' finite.
            If var_X > 0.008856 Then
                var_X = var_X ^ (1 / 3)
            Else
                var_X = (7.787 * var_X) + (16 / 116)
            End If
            If var_Y > 0.008856 Then
                var_Y = var_Y ^ (1 / 3)
            Else
                var_Y = (7.787 * var_Y) + (16 / 116)
            End If
            If var_Z > 0.008856 Then
                var_Z = var_Z ^ (1 / 3)
            Else
                var_Z = (7.787 * var_Z) + (16 / 116)
            End If

            ' L depends only on var_Y. Grey 128 gives 116 × 0.6 − 16 ≈ 53.6; white gives 100, and
            ' black takes the linear branch, giving 116 × (16/116) − 16 = 0.
            Return (116 * var_Y) - 16
        Catch ex As System.Exception
            If ErrMsg(ex) Then Stop
            Return Nothing
        End Try
    End Function
End Class
