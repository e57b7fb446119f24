Imports System.Web
Imports System.Web.HttpContext
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Collections
Imports System.Math
Imports System.Security.Cryptography

Public Class clsVerification
 Dim context As HttpContext = HttpContext.Current

 ''' <summary>
 ''' Draws four random bytes as an unsigned integer. Mod 8999999 plus 1000000 gives a seven-digit
 ''' number from 1000000 to 9999998, and Left keeps the first CodeLength digits. For example,
 ''' 20000000 mod 8999999 is 2000002, plus 1000000 is 3000002, and a length of 4 gives "3000".
 ''' </summary>
 Public Function generateVCode (ByVal CodeLength As Integer) As String
  Dim rng As New RNGCryptoServiceProvider()
  Dim bytes(3) As Byte
  rng.GetBytes(bytes)
  Return Left(CStr(1000000 + (BitConverter.ToUInt32(bytes, 0) Mod 8999999UI)), CodeLength)
 End Function

 Public Function generateHatchStyle () As HatchStyle
  Dim styleIndex As Integer
  Dim rnd As Random
  Dim list  As New ArrayList

  Dim style As HatchStyle
  For Each style  In [Enum].GetValues(GetType(HatchStyle))
   list.Add(style)
  Next
  rnd = New Random()
  ' Random.Next(n) returns 0 to n-1, so the index ranges over 0 to Count-2.
  styleIndex = rnd.Next(list.Count - 1)
  Return(CType(list.Item(styleIndex),HatchStyle))
 End Function

 ''' <summary>
 ''' Paints sText in red on a 100x35 hatched background and writes it to the current response as a
 ''' JPEG. It returns sText unchanged.
 ''' </summary>
 Public Function GenerateVCodeImage(ByRef sText As String) As String
  Dim foreColor As Color, backColor As Color
  Dim img As Bitmap = New Bitmap(100, 35, PixelFormat.Format24bppRgb)
  Dim g As Graphics = Graphics.FromImage(img)
  Dim fontName As String = "Comic Sans MS"
  Dim brush As HatchBrush
  Dim font As Font
  Dim br As SolidBrush
  Dim sngPosition As PointF, component As New clsFunctions
  ' Both colours come from setup values when they are set. When neither is set, fore and back are
  ' the same grey, so the hatch pattern cannot be seen.
  If Trim(component.Setup(997, "VerImgFore")) <> "" Then
   foreColor = Color.FromName(Trim(component.Setup(997, "VerImgFore")))
  Else
   foreColor = Color.FromArgb(230, 230, 230)
  End If
  If Trim(component.Setup(997, "VerImgBack")) <> "" Then
   backColor = Color.FromName(Trim(component.Setup(997, "VerImgBack")))
  Else
   backColor = Color.FromArgb(230, 230, 230)
  End If
  brush = New HatchBrush(generateHatchStyle(), foreColor, backColor)
  br = New SolidBrush(Color.Red)
  ' The fill is 50 pixels high on a 35-pixel image, so drawing is clipped to the bitmap.
  g.FillRectangle(brush, 0, 0, 100, 50)
  g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

  font = New Font(fontName, 14)
  sngPosition = New PointF(5, 4)
  g.DrawString(sText, font, br, sngPosition)

  ' The content type is set before the image bytes are written to the output stream.
  context.Response.ContentType = "image/jpeg"
  img.Save(context.Response.OutputStream, ImageFormat.Jpeg)

  font.Dispose()
  br.Dispose()
  brush.Dispose()
  g.Dispose()
  img.Dispose()
  GenerateVCodeImage = sText
 End Function

End Class
