Imports System.Web
Imports System
Imports System.IO

Imports System.Drawing
Imports System.Drawing.Image
Imports System.Drawing.Bitmap
Imports System.Drawing.Graphics
Imports System.Drawing.Imaging

''' <summary>
''' Handles posted files for the site. Upload_Files checks each file against image, audio or "All"
''' rules, saves it under a GUID-based or original name, and makes resized copies. It returns an
''' HTML form that re-posts the request's fields together with a comma list of saved names.
''' Library_Upload stores a single file in LibraryDir, converting videos and resizing images.
''' </summary>
Public Class clsUpload

    ''' <summary>
    ''' Taken from HttpContext.Current when the object is constructed, so an instance belongs to one
    ''' request. Library_Upload reads HttpContext.Current directly instead.
    ''' </summary>
    Dim context As HttpContext = HttpContext.Current
    Dim control As New clsDBOpen
    Dim component As New clsFunctions
    Const GetModuleID As Long = 0

    ''' <summary>
    ''' Shared between methods. Image_Load_Sizes writes both values, and Resize_Image reads them and
    ''' then overwrites them with derived sizes. A zero means that dimension is derived from the
    ''' other one, keeping the aspect ratio.
    ''' </summary>
    Dim iWidth As Integer = 85
    Dim iHeight As Integer = 0


    ''' <summary>
    ''' Builds messages and markup in sb and the saved names in sFileName, then returns the HTML.
    ''' Under On Error Resume Next a failing statement is skipped rather than thrown, so save
    ''' failures are detected through Err.Number further down.
    ''' </summary>
    Function Upload_Files() As String
        On Error Resume Next
        Dim index As Integer
        Dim arrSPLIT() As String
        Dim bError As Boolean
        Dim oFile As HttpPostedFile = Nothing
        Dim bTheme As Boolean

        Dim sb As New StringBlock
        Dim sUploadFile, sExtension, sFileName, sUploadDIR As String
        Dim lMaxImageSize As Long
        Dim sFieldValue As String
        Dim sFileExt As String

        sUploadDIR = component.GetDirValue(component.Request("UploadDirectory", True), False)
        sFileName = ""
        sUploadFile = ""
        sExtension = ""
        sFieldValue = ""
        arrSPLIT = Nothing
        bError = False

        bTheme = False
        Dim FileObject As New FSOScript.FileSystemObject

        If InStr(component.Request("PageName", True), "/cwadmin/", CompareMethod.Text) > 0 Or component.Request("PageName", True) = "uploadimages.aspx" Then
            bTheme = True
        End If

        If InStr(component.Request("UploadDirectory", True), ":\", CompareMethod.Text) > 0 Or Path.IsPathRooted(component.Request("UploadDirectory", True)) Then
            If component.Upload_Folder_Allowed(component.Request("UploadDirectory", True)) Then sUploadDIR = component.Request("UploadDirectory", True)
        End If

        lMaxImageSize = CLng(Val(component.Setup(992, "MaxImageSize")))
        If lMaxImageSize = 0 Then lMaxImageSize = 256

        ' Raised so that long uploads and resizing are not cut off by the script timeout.
        context.Server.ScriptTimeout = 999999999

        If context.Request.Files.Count > 0 Then

            For index = 0 To context.Request.Files.Count - 1

                ' Reset for each file so a rejected or empty entry adds an empty slot to the list.
                ' Positions then match the Files order: with the second of three files rejected,
                ' the list is "a.jpg,,c.jpg".
                sUploadFile = ""
                If index = 0 Then
                    oFile = context.Request.Files.Get(0)
                Else
                    oFile = context.Request.Files.Get(index)
                End If

                ' An empty FileName (a file input left blank) skips every check and save but still
                ' adds its empty slot below.
                If oFile.FileName <> "" Then
                    sFileExt = ""
                    ' Lower-cased so that ".JPG" compares equal to ".jpg" in the checks below.
                    sFileExt = LCase(Path.GetExtension(oFile.FileName))
                    'Check that Image is image
                    If ((LCase(oFile.ContentType) <> "image/pjpeg" And LCase(oFile.ContentType) <> "image/gif" And _
                       LCase(oFile.ContentType) <> "image/jpeg" And LCase(oFile.ContentType) <> "image/jpg" And _
                       LCase(oFile.ContentType) <> "image/png" And LCase(oFile.ContentType) <> "image/x-png") Or _
                       (sFileExt <> ".gif" And sFileExt <> ".png" And sFileExt <> ".jpg" And sFileExt <> ".jpeg")) And _
                       component.Request("FileType", True) <> "All" And component.Request("FileType", True) <> "Audio" Then
                        ' In image mode (FileType neither "All" nor "Audio") both the content type
                        ' and the extension must be on the lists. For example, photo.jpg sent as
                        ' application/octet-stream is rejected.
                        sb.Send(component.LangText("File is not a valid image file (Only gif, png and jpeg files are allowed)", True) & "<br/>" & _
                                component.LangText("Content Type:", True) & " " & oFile.ContentType & "<br/>")
                        bError = True
                    ElseIf ((LCase(oFile.ContentType) <> "audio/mp3" And LCase(oFile.ContentType) <> "audio/mpeg") Or sFileExt <> ".mp3") And component.Request("FileType", True) = "Audio" Then
                        sb.Send(component.LangText("File is not a valid audio file (Only MP3 files are allowed)", True) & "<br/>" & _
                                component.LangText("Content Type:", True) & " " & oFile.ContentType & "<br/>")
                        bError = True
                    ElseIf component.Request("FileType", True) = "All" And Not component.Upload_Type_Allowed(oFile.FileName) Then
                        sb.Send(component.LangText("File type is not allowed", True) & "<br/>")
                        bError = True
                    Else

                        ' The size limit applies only in image mode, and only while
                        ' CompareKeys("2", False, "") returns False.
                        If oFile.ContentLength > (lMaxImageSize * 1024) And component.CompareKeys("2", False, "") = False And component.Request("FileType", True) <> "All" And component.Request("FileType", True) <> "Audio" Then
                            sb.Send(component.LangText("File is bigger than ~~" & lMaxImageSize & "~~ KB", True) & "<br/>")
                            bError = True
                        Else

                        ' Splitting on backslash keeps the last segment when the client sends a
                        ' full Windows path, e.g. C:\pics\a.jpg gives a.jpg.
                        If component.Request("NoRename", True) = "True" Then
                            arrSPLIT = Split(oFile.FileName, "\")
                            sUploadFile = Path.GetFileName(arrSPLIT(UBound(arrSPLIT)))
                        Else
                            ' Right takes the last five characters of the name, so "photo.gif"
                            ' becomes "<guid>o.gif". The extension survives for Resize_Image,
                            ' which reads the text after the last dot.
                            sExtension = Right(oFile.FileName, 5)
                            sUploadFile = Path.GetFileName(Guid.NewGuid().ToString & sExtension)
                        End If

                        ' Cleared so that the Err.Number test below reflects only the save, resize
                        ' and copy steps. An error raised inside Resize_Image returns here and
                        ' execution resumes after the call.
                        Err.Clear()
                        oFile.SaveAs(sUploadDIR & sUploadFile)

                        If component.Request("FileType", True) <> "All" And component.Request("NoResize", True) <> "True" And component.Request("FileType", True) <> "Audio" Then
                            ' ModuleID and UploadVar together choose the size section "MODULE" &
                            ' ModuleID & UploadVar in Image_Load_Sizes.
                            Call Resize_Image(sUploadDIR, sUploadFile, CLng(Val(component.Request("ModuleID", True))), component.Request("UploadVar", True))
                        End If

                        ' With NoResize, the original is copied under the thumb_ and large_ names,
                        ' so pages that use those prefixes still find a file; no slarge_ copy is
                        ' made here.
                        If component.Request("NoResize", True) = "True" And component.Request("FileType", True) <> "All" And component.Request("FileType", True) <> "Audio" Then
                            FileObject.CopyFile(sUploadDIR & sUploadFile, sUploadDIR & "thumb_" & sUploadFile)
                            FileObject.CopyFile(sUploadDIR & sUploadFile, sUploadDIR & "large_" & sUploadFile)
                        End If

                        ' The name stays in sUploadFile, so it is still added to the list. bError
                        ' stops the automatic submit, so the user sees the message.
                        If Err.Number <> 0 Then
                            sb.Send(component.LangText("File could not be saved", True) & "<br/>")
                            bError = True
                            Err.Clear()
                        End If
                        End If

                    End If
                End If

                If index = 0 Then
                    sFileName = sFileName & sUploadFile
                Else
                    sFileName = sFileName & "," & sUploadFile
                End If
            Next
        End If

        FileObject = Nothing

        ' The form posts back to PageName with DoAction, and adds PortalID only when it is
        ' positive. The values are HTML-encoded because they sit inside an attribute.
        If component.intPortalID > 0 Then
            sb.Send("<form action=""" & clsEncoding.HTMLEncode(component.Request("PageName", True)) & "?DoAction=" & clsEncoding.HTMLEncode(component.Request("DoAction", True)) & "&PortalID=" & CInt(Val(component.intPortalID)) & """ name=""frmUpload"" method=""Post"">")
        Else
            sb.Send("<form action=""" & clsEncoding.HTMLEncode(component.Request("PageName", True)) & "?DoAction=" & clsEncoding.HTMLEncode(component.Request("DoAction", True)) & """ name=""frmUpload"" method=""Post"">")
        End If

        ' Every posted form field is re-emitted as a hidden input, so the target page receives the
        ' original fields plus FileName.
        For index = 0 To context.Request.Form.Count - 1
            sFieldValue = context.Request.Form.GetKey(index)
            sb.Send(component.insHidden(sFieldValue, context.Request(sFieldValue), ""))
        Next

        ' Both branches emit FileName, so the field is present even when nothing was saved.
        If sFileName <> "" Then
            sb.Send(component.insHidden("FileName", sFileName, ""))
        Else
            sb.Send(component.insHidden("FileName", "", ""))
        End If

        sb.Send("</form>")

        ' When any file failed, its messages stay on screen and the form is left unsubmitted.
        If bError = False Then sb.Send(component.LangText("File is Uploading...", True))

        If bError = False Then
            sb.Send("<script type=""text/javascript"" language=""JavaScript"">document.frmUpload.submit();</script>")
        End If

        Return sb.HTMLsource

    End Function


    ''' <summary>
    ''' Writes three scaled copies next to the source image: thumb_ at the configured size, large_
    ''' at 250 px wide and slarge_ at 550 px wide. Heights follow the source aspect ratio, and the
    ''' output format is chosen from the extension.
    ''' </summary>
    Sub Resize_Image(ByVal sDir As String, ByVal sImage As String, ByVal iModuleID As Long, Optional ByVal sVariable As String = "")
        ' Must run first because it sets iWidth and iHeight for the thumbnail.
        Call Image_Load_Sizes(iModuleID, sVariable)

        Dim arrSPLIT() As String
        Dim iYPercent As Integer = 0
        Dim ow As Integer = 0
        ' img supplies the source dimensions for all three passes. bm is a separate Bitmap of the
        ' same file that is actually drawn.
        Dim img As Image = System.Drawing.Image.FromFile(sDir & sImage)

        Dim bm As Bitmap
        bm = New System.Drawing.Bitmap(sDir & sImage)

        ' Width from height: ow is the whole-percent reduction. For a 400x200 image with iHeight
        ' 100, ow = 50 and iWidth = (40000 - 20000) / 100 = 200.
        If iWidth = 0 Then
            ow = 100 - ((iHeight / img.Height) * 100)
            iWidth = ((img.Width * 100) - (img.Width * ow)) / 100
        End If
        ' Height from width. For a 400x300 image with iWidth 85, the percent is 78.75, stored in
        ' the Integer as 79, so iHeight = (30000 - 23700) / 100 = 63. The exact value would be
        ' 63.75.
        If iHeight = 0 Then
            iYPercent = 100 - ((iWidth / img.Width) * 100)
            iHeight = ((img.Height * 100) - (img.Height * iYPercent)) / 100
        End If

        Dim OutStream As Bitmap
        OutStream = New System.Drawing.Bitmap(iWidth, iHeight)

        Dim Graphic As Graphics
        Graphic = Graphics.FromImage(OutStream)

        Dim FileType As String
        arrSPLIT = Nothing
        FileType = ""

        If iWidth > 0 Or iHeight > 0 Then

            ' FileType is the text after the last dot, compared case-sensitively. "a.PNG" falls to
            ' Case Else and is written as JPEG.
            arrSPLIT = Split(sImage, ".")
            FileType = arrSPLIT(UBound(arrSPLIT))

            Graphic.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
            ' The background is painted first, so transparent areas of a PNG or GIF come out
            ' AliceBlue rather than transparent.
            Graphic.FillRectangle(Brushes.AliceBlue, 0, 0, iWidth, iHeight)

            ' Scales the whole source rectangle into the target size.
            Graphic.DrawImage(bm, New Rectangle(0, 0, iWidth, iHeight), New Rectangle(0, 0, bm.Width, bm.Height), GraphicsUnit.Pixel)

            Graphic.Dispose()

            Select Case FileType
                Case "jpeg", "jpg"
                    OutStream.Save(sDir & "thumb_" & sImage, Imaging.ImageFormat.Jpeg)
                Case "gif"
                    ' Through a stream: given a file name, Mono's GIF encoder creates it readable by its owner alone.
                    Using objFile As New FileStream(sDir & "thumb_" & sImage, FileMode.Create)
                        OutStream.Save(objFile, Imaging.ImageFormat.Gif)
                    End Using
                Case "png"
                    OutStream.Save(sDir & "thumb_" & sImage, Imaging.ImageFormat.Png)
                Case "bmp"
                    OutStream.Save(sDir & "thumb_" & sImage, Imaging.ImageFormat.Bmp)
                Case "tiff"
                    OutStream.Save(sDir & "thumb_" & sImage, Imaging.ImageFormat.Tiff)
                Case Else
                    OutStream.Save(sDir & "thumb_" & sImage, Imaging.ImageFormat.Jpeg)
            End Select

            'Create Large size
            bm.Dispose()
            ' Disposed before the next pass, which reloads the source into a fresh Bitmap.
            OutStream.Dispose()
            ' The same whole-percent formula at a fixed width of 250. A 400x300 image gives 37.5,
            ' stored as 38, so the height is (30000 - 11400) / 100 = 186. Sources narrower than
            ' 250 get a negative percent and are enlarged.
            iYPercent = 100 - ((250 / img.Width) * 100)
            iHeight = ((img.Height * 100) - (img.Height * iYPercent)) / 100
            bm = New Bitmap(sDir & sImage)
            ' This pass overwrites the iHeight field, so after the call the field holds the
            ' slarge_ height until Image_Load_Sizes runs again.
            OutStream = New Bitmap(250, iHeight)
            Graphic = Graphics.FromImage(OutStream)
            Graphic.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
            Graphic.DrawImage(bm, New Rectangle(0, 0, 250, iHeight), New Rectangle(0, 0, bm.Width, bm.Height), GraphicsUnit.Pixel)
            Graphic.Dispose()
            Select Case FileType
                Case "jpeg", "jpg"
                    OutStream.Save(sDir & "large_" & sImage, Imaging.ImageFormat.Jpeg)
                Case "gif"
                    Using objFile As New FileStream(sDir & "large_" & sImage, FileMode.Create)
                        OutStream.Save(objFile, Imaging.ImageFormat.Gif)
                    End Using
                Case "png"
                    OutStream.Save(sDir & "large_" & sImage, Imaging.ImageFormat.Png)
                Case "bmp"
                    OutStream.Save(sDir & "large_" & sImage, Imaging.ImageFormat.Bmp)
                Case "tiff"
                    OutStream.Save(sDir & "large_" & sImage, Imaging.ImageFormat.Tiff)
                Case Else
                    OutStream.Save(sDir & "large_" & sImage, Imaging.ImageFormat.Jpeg)
            End Select


            'get Super Large size
            bm.Dispose()
            OutStream.Dispose()
            ' The third pass repeats the large_ steps at a width of 550 and writes the slarge_
            ' files.
            iYPercent = 100 - ((550 / img.Width) * 100)
            iHeight = ((img.Height * 100) - (img.Height * iYPercent)) / 100
            bm = New Bitmap(sDir & sImage)
            OutStream = New Bitmap(550, iHeight)
            Graphic = Graphics.FromImage(OutStream)
            Graphic.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
            Graphic.DrawImage(bm, New Rectangle(0, 0, 550, iHeight), New Rectangle(0, 0, bm.Width, bm.Height), GraphicsUnit.Pixel)
            Graphic.Dispose()
            Select Case FileType
                Case "jpeg", "jpg"
                    OutStream.Save(sDir & "slarge_" & sImage, Imaging.ImageFormat.Jpeg)
                Case "gif"
                    Using objFile As New FileStream(sDir & "slarge_" & sImage, FileMode.Create)
                        OutStream.Save(objFile, Imaging.ImageFormat.Gif)
                    End Using
                Case "png"
                    OutStream.Save(sDir & "slarge_" & sImage, Imaging.ImageFormat.Png)
                Case "bmp"
                    OutStream.Save(sDir & "slarge_" & sImage, Imaging.ImageFormat.Bmp)
                Case "tiff"
                    OutStream.Save(sDir & "slarge_" & sImage, Imaging.ImageFormat.Tiff)
                Case Else
                    OutStream.Save(sDir & "slarge_" & sImage, Imaging.ImageFormat.Jpeg)
            End Select

            bm.Dispose()
            OutStream.Dispose()

        End If

        ' Disposed last because img.Width and img.Height feed all three passes.
        img.Dispose()

    End Sub


    ''' <summary>
    ''' Reads the first IMGSIZES script text, or the built-in defaults when there is none, and
    ''' narrows it to the section for this module and variant. For example, module 45 with "TEAM"
    ''' selects MODULE45TEAM, giving width 250 and height 0.
    ''' </summary>
    Sub Image_Load_Sizes(ByVal iModuleID As Long, Optional ByVal sVariable As String = "")
        Dim objDS As New DataSet
        Dim sLoadString As String
        sLoadString = ""

        'Load Default Image settings
        objDS = control.ExecuteSQL(1, "SELECT ScriptText FROM Scripts WHERE ScriptType='IMGSIZES'")

        ' With no stored row, the defaults below are used, in the same XML shape.
        If objDS.Tables(0).Rows.Count = 0 Then
            sLoadString = Image_Load_Sizes_Default()
        Else
            sLoadString = component.openNull(objDS.Tables(0).Rows(0).Item("ScriptText"), False)
        End If

        objDS.Dispose()

        sLoadString = component.ParseXML("MODULE" & iModuleID & sVariable, sLoadString)

        ' Reset before reading, so sizes left by an earlier call or by Resize_Image do not carry
        ' over. Unless ENABLE is "Yes", the thumbnail is 85 wide with the height derived.
        iWidth = 85
        iHeight = 0

        If component.ParseXML("ENABLE", sLoadString) = "Yes" Then
            ' Val gives 0 for a missing or non-numeric entry, which makes Resize_Image derive that
            ' dimension.
            iWidth = Val(component.ParseXML("WIDTH", sLoadString))
            iHeight = Val(component.ParseXML("HEIGHT", sLoadString))
        End If

    End Sub


    ''' <summary>
    ''' Built-in size sections, one per module. Each is enabled with height 0, so every height is
    ''' derived from the width listed.
    ''' </summary>
    Function Image_Load_Sizes_Default() As String
        Dim sb As New StringBlock

        sb.Send("<MODULE63>")
        sb.Send("<ENABLE>Yes</ENABLE>")
        sb.Send("<HEIGHT>0</HEIGHT>")
        sb.Send("<WIDTH>80</WIDTH>")
        sb.Send("</MODULE63>")

        'Article logo
        sb.Send("<MODULE10>")
        sb.Send("<ENABLE>Yes</ENABLE>")
        sb.Send("<HEIGHT>0</HEIGHT>")
        sb.Send("<WIDTH>85</WIDTH>")
        sb.Send("</MODULE10>")

        sb.Send("<MODULE32>")
        sb.Send("<ENABLE>Yes</ENABLE>")
        sb.Send("<HEIGHT>0</HEIGHT>")
        sb.Send("<WIDTH>80</WIDTH>")
        sb.Send("</MODULE32>")

        sb.Send("<MODULE41>")
        sb.Send("<ENABLE>Yes</ENABLE>")
        sb.Send("<HEIGHT>0</HEIGHT>")
        sb.Send("<WIDTH>150</WIDTH>")
        sb.Send("</MODULE41>")

        sb.Send("<MODULE18>")
        sb.Send("<ENABLE>Yes</ENABLE>")
        sb.Send("<HEIGHT>0</HEIGHT>")
        sb.Send("<WIDTH>80</WIDTH>")
        sb.Send("</MODULE18>")

        sb.Send("<MODULE23>")
        sb.Send("<ENABLE>Yes</ENABLE>")
        sb.Send("<HEIGHT>0</HEIGHT>")
        sb.Send("<WIDTH>80</WIDTH>")
        sb.Send("</MODULE23>")

        sb.Send("<MODULE35>")
        sb.Send("<ENABLE>Yes</ENABLE>")
        sb.Send("<HEIGHT>0</HEIGHT>")
        sb.Send("<WIDTH>200</WIDTH>")
        sb.Send("</MODULE35>")

        sb.Send("<MODULE31>")
        sb.Send("<ENABLE>Yes</ENABLE>")
        sb.Send("<HEIGHT>0</HEIGHT>")
        sb.Send("<WIDTH>80</WIDTH>")
        sb.Send("</MODULE31>")

        sb.Send("<MODULE20>")
        sb.Send("<ENABLE>Yes</ENABLE>")
        sb.Send("<HEIGHT>0</HEIGHT>")
        sb.Send("<WIDTH>80</WIDTH>")
        sb.Send("</MODULE20>")

        sb.Send("<MODULE44>")
        sb.Send("<ENABLE>Yes</ENABLE>")
        sb.Send("<HEIGHT>0</HEIGHT>")
        sb.Send("<WIDTH>80</WIDTH>")
        sb.Send("</MODULE44>")

        sb.Send("<MODULE46>")
        sb.Send("<ENABLE>Yes</ENABLE>")
        sb.Send("<HEIGHT>0</HEIGHT>")
        sb.Send("<WIDTH>80</WIDTH>")
        sb.Send("</MODULE46>")

        sb.Send("<MODULE52>")
        sb.Send("<ENABLE>Yes</ENABLE>")
        sb.Send("<HEIGHT>0</HEIGHT>")
        sb.Send("<WIDTH>80</WIDTH>")
        sb.Send("</MODULE52>")

        sb.Send("<MODULE28>")
        sb.Send("<ENABLE>Yes</ENABLE>")
        sb.Send("<HEIGHT>0</HEIGHT>")
        sb.Send("<WIDTH>80</WIDTH>")
        sb.Send("</MODULE28>")

        sb.Send("<MODULE51>")
        sb.Send("<ENABLE>Yes</ENABLE>")
        sb.Send("<HEIGHT>0</HEIGHT>")
        sb.Send("<WIDTH>100</WIDTH>")
        sb.Send("</MODULE51>")

        sb.Send("<MODULE50>")
        sb.Send("<ENABLE>Yes</ENABLE>")
        sb.Send("<HEIGHT>0</HEIGHT>")
        sb.Send("<WIDTH>150</WIDTH>")
        sb.Send("</MODULE50>")

        ' Module 45 has variant sections that are chosen by the sVariable suffix in
        ' Image_Load_Sizes.
        sb.Send("<MODULE45PLAYER>")
        sb.Send("<ENABLE>Yes</ENABLE>")
        sb.Send("<HEIGHT>0</HEIGHT>")
        sb.Send("<WIDTH>150</WIDTH>")
        sb.Send("</MODULE45PLAYER>")

        sb.Send("<MODULE45TEAM>")
        sb.Send("<ENABLE>Yes</ENABLE>")
        sb.Send("<HEIGHT>0</HEIGHT>")
        sb.Send("<WIDTH>250</WIDTH>")
        sb.Send("</MODULE45TEAM>")

        sb.Send("<MODULE45COACH>")
        sb.Send("<ENABLE>Yes</ENABLE>")
        sb.Send("<HEIGHT>0</HEIGHT>")
        sb.Send("<WIDTH>150</WIDTH>")
        sb.Send("</MODULE45COACH>")

        Image_Load_Sizes_Default = sb.HTMLsource

    End Function

    ''' <summary>
    ''' Handles only the first posted file. It saves the file into LibraryDir, converts recognised
    ''' videos to FLV, and resizes images with module 10 settings. It then clears and ends the
    ''' response, so no page output is sent.
    ''' </summary>
    Sub Library_Upload()
        On Error Resume Next

        HttpContext.Current.Server.ScriptTimeout = 999999999

        Dim sLibraryDir As String
        Dim oFile As HttpPostedFile = Nothing
        Dim FileName As String

        sLibraryDir = component.GetDirValue("LibraryDir", False)
        FileName = ""
        ' A separate instance is used for resizing, so its size fields are independent of this
        ' object's.
        Dim objResize As New clsUpload

        HttpContext.Current.Response.Clear()
        HttpContext.Current.Response.Buffer = True

        If HttpContext.Current.Request.Files.Count > 0 Then
            oFile = HttpContext.Current.Request.Files.Get(0)
            ' The name is the FileName request field plus the last five characters of the client
            ' name. For example, "Vid" with holiday.mp4 gives "Vidy.mp4"; Path.GetFileName drops
            ' any directory part.
            FileName = Path.GetFileName(HttpContext.Current.Request("FileName") & Right(oFile.FileName, 5))
            If component.Upload_Type_Allowed(FileName) Then oFile.SaveAs(sLibraryDir & FileName)

            ' Suffix tests are case-sensitive and run on FileName whether or not the save above
            ' took place.
            If Right(FileName, 4) = ".avi" Or Right(FileName, 5) = ".mpeg" Or Right(FileName, 4) = ".wmv" Or Right(FileName, 4) = ".mpg" Or Right(FileName, 4) = ".asf" Or Right(FileName, 4) = ".mov" Or Right(FileName, 5) = ".movi" Or Right(FileName, 4) = ".mp4" Or Right(FileName, 4) = ".swf" Then
                Call Video_to_FLV(FileName)
            End If

            If Right(FileName, 4) = ".jpg" Or Right(FileName, 5) = ".jpeg" Or Right(FileName, 4) = ".png" Or Right(FileName, 4) = ".gif" Then
                ' Module 10 uses the MODULE10 section, which is 85 wide in the defaults.
                Call objResize.Resize_Image(sLibraryDir, FileName, 10, "")
            End If

        End If

        HttpContext.Current.Response.End()

    End Sub


    ''' <summary>
    ''' Converts a library video to a 320x240 FLV with ffmpeg from the application's ffmpeg folder,
    ''' reading from and writing to LibraryDir. The source file is deleted in both outcomes, and the
    ''' FLV is also deleted when encoding reports an error.
    ''' </summary>
    Sub Video_to_FLV(ByVal sFileName As String)
        On Error Resume Next
        Dim objMediaHandler As New MediaHandler
        Dim sExtension() As String = Nothing
        Dim sLibraryDir As String

        sLibraryDir = component.GetDirValue("LibraryDir", False)
        Dim sFile As New FSOScript.FileSystemObject
        Dim videoInfo As VideoInfo

        objMediaHandler.FFMPEGPath = HttpContext.Current.Server.MapPath("~\ffmpeg\ffmpeg.exe")
        objMediaHandler.InputPath = sLibraryDir
        objMediaHandler.OutputPath = sLibraryDir
        objMediaHandler.FileName = sFileName
        ' Element 0 is the text before the first dot, so "my.clip.avi" produces "my.flv".
        sExtension = Split(sFileName, ".")
        objMediaHandler.OutputFileName = sExtension(0) & ".flv"
        objMediaHandler.Video_Bitrate = 500
        objMediaHandler.Audio_Bitrate = 64
        objMediaHandler.Audio_SamplingRate = 22050
        objMediaHandler.Width = 320
        objMediaHandler.Height = 240

        videoInfo = objMediaHandler.Encode_FLV()

        ' ErrorCode 121 is handled the same way as success: only the source is deleted and the FLV
        ' is kept.
        If videoInfo.ErrorCode > 0 AndAlso videoInfo.ErrorCode <> 121 Then
            If sFile.FileExists(sLibraryDir & sFileName) Then
                sFile.DeleteFile(sLibraryDir & sFileName)
            End If
            If sFile.FileExists(sLibraryDir & sExtension(0) & ".flv") Then
                sFile.DeleteFile(sLibraryDir & sExtension(0) & ".flv")
            End If
        Else
            If sFile.FileExists(sLibraryDir & sFileName) Then
                sFile.DeleteFile(sLibraryDir & sFileName)
            End If
        End If

    End Sub


End Class
