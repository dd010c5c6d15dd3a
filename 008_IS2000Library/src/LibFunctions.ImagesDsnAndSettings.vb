' These helpers send commands to controllers, convert and resize image files, create ODBC data
' sources, play sounds and documents, and read and write INI-style files, alongside a set of
' settings properties. Most property setters copy the value into a matching g-prefixed variable as
' well as the private field, so LocalPath and RemotePath decide the folders that CMD_Controllers,
' Download_Manager, play_media, read_pro_OLD and read_pm_fields build paths from. Errors are
' mostly swallowed with On Error Resume Next, or shown through SHOW_ERR or a message box and then
' resumed, so callers usually get empty or unchanged results rather than exceptions.
' CMD_Controllers passes its date-time command on to Download_Manager, which either starts
' Download.exe or drops a command file into the shared downloads folder.
Imports ADODB
Imports Microsoft.VisualBasic.ControlChars
Imports System.IO
Imports System.Data.SqlClient
Imports System.Data.SqlClient.SqlConnection
Imports System.Data.SqlClient.SqlCommand
Imports System.Data.SqlClient.SqlDataAdapter
Imports System.Runtime.InteropServices.Marshal
Imports Microsoft.Win32
Imports System.ComponentModel.EditorAttribute
Imports System.IO.Ports
Imports System.Reflection

Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Threading.Thread
Imports System.Object
Imports Newtonsoft.Json
Imports Newtonsoft.Json.JsonConvert
Imports System.Drawing.Bitmap
Imports System.Drawing.Graphics

Partial Public Class LibFunctions


    ''' <summary>
    ''' Single quotes in the role name and password are doubled so both stay inside their SQL string
    ''' literals. Errors are ignored, so a failed call leaves the connection with its existing
    ''' permissions and tells the caller nothing.
    ''' </summary>
    Sub AppRole_Set(ByVal m As Connection, ByVal AppRole As String, ByVal AppPWD As String) 'ver 14.1020.1.0
        On Error Resume Next '09.04
        m.Execute(TSQL("exec sp_setapprole '" & Replace(AppRole, "'", "''") & "', '" & Replace(AppPWD, "'", "''") & "'"))
    End Sub
    ''' <summary>
    ''' adr has the form "driver.controller", for example "3.7". The part before the dot picks the
    ''' folder RemotePath\Drivers\3, and the part after it becomes a three-digit address, "007", for
    ''' the request strings. Nothing happens when adr has no dot or when the driver part is not a
    ''' positive number.
    ''' </summary>
    Public Sub CMD_Controllers(ByVal adr As String, ByVal cmd As Short, Optional ByVal force As Short = 0, Optional ByVal Module_ID As Integer = 11011)
        On Error GoTo L1 '09.02
        Dim ans As Short
        Dim ans_str As String = ""
        Dim msgStyle As Short
        Dim Myadr As String = ""
        Dim Myadr0 As String = ""
        Dim my2adr As String = ""
        Dim mypos As Short
        Dim pD As String = ""
        Dim MyScreen As String = ""
        mypos = InStr(adr, ".")
        If mypos > 0 Then
            Myadr0 = Left(adr, mypos - 1)
            ' Prefixing "0" makes an empty or non-numeric driver part evaluate to 0, which skips
            ' all the work.
            If Val("0" & Myadr0) > 0 Then
                pD = RemotePath & "\Drivers\" & Val("0" & Myadr0)
                ' "7" becomes "007" and "12" becomes "012", but "1234" keeps only its last three
                ' characters, "234".
                Myadr = Right("000" & Mid(adr, mypos + 1), 3)
                Dim p As Double
                Dim H As New Recordset
                H.ActiveConnection = DB_Hardware
                H.CursorType = 0
                H.LockType = 3
                H.CursorLocation = 3
                ' The matching controllers row supplies channel, connection_type and EC_1_Name. If
                ' no row matches, reading a field raises an error, which L1 reports before
                ' execution continues at the next statement.
                H.Open(TSQL("select * from controllers where address = '" & Replace(adr, "'", "''") & "'"))


                Dim ECCTRL_TYPE As Short
                Select Case cmd
                    Case 0 ' reset controller

                        ans_str = Resource_Str(404)
                        msgStyle = vbYesNo + vbQuestion
                        ' ans stays 0 unless the user is asked, so the reset goes ahead only when
                        ' force is 1 or the user answers Yes.
                        If force <> 1 Then

                            ans = MsgBox(ans_str, msgStyle, Resource_Str(407))

                        End If

                        If ans = vbYes Or force = 1 Then

                            ' The type lookup and the audit entry use the unpadded address: "3" &
                            ' "." & Val("007") gives "3.7".
                            ECCTRL_TYPE = Return_Controller_Type(Myadr0 & "." & Val(Myadr))
                            Select Case ECCTRL_TYPE
                                ' Controllers of type 19000 are reset by a hidden VtxTelnet
                                ' process given the controller's EC_1_Name plus "|reset0". Every
                                ' other type gets request 301 through DynScrn_Req.
                                Case 19000

                                    p = Shell(RemotePath & "\VtxTelnet " & H.Fields("EC_1_Name").Value & "|reset0", vbHide, False, -1)
                                Case Else
                                    DynScrn_Req(pD, "301 " & Myadr)
                            End Select
                            ' An audit entry is written only when the reset actually went ahead.
                            Audit_Log(Module_ID, 407, Myadr0 & "." & Val(Myadr))

                        End If

                    Case 1  ' dynamic IP address

                        ' Two requests are sent in order: 207 with the controller's channel, then
                        ' 318 with the padded address repeated.
                        DynScrn_Req(pD, "207 " & Myadr & " " & H.Fields("channel").Value)
                        DynScrn_Req(pD, "318 " & Myadr & " " & Myadr)

                    Case 2  ' IP address

                        Select Case Val("0" & H.Fields("connection_type").Value)
                            Case 1 To 3

                            Case Else

                        End Select
                        DynScrn_Req(pD, "208 " & Myadr & " " & H.Fields("channel").Value)

                    Case 3  ' convert


                    Case 4

                        ' The date-time command is queued with the unpadded address, for example
                        ' "I_datetime 3.7".
                        ans_str = Myadr0 & "." & Val(Myadr)

                        Download_Manager("I_datetime", ans_str)


                End Select

                ' H is opened only inside the positive-driver branch, so it is closed there as
                ' well.
                H.Close()
            End If
        End If
        Exit Sub
L1:
        ' After the error is shown, Resume Next continues at the statement after the one that
        ' failed.
        SHOW_ERR(Err.Number, Err.Description) '09.02
        Resume Next '09.04
    End Sub
    ''' <summary>
    ''' The image is scaled to W by H and saved in BMP format under the same path with every
    ''' underscore removed. For example, "pic_1.jpg" becomes "pic1.jpg", although its content is
    ''' BMP.
    ''' </summary>
    Public Sub ResizeBitmap(ByVal Filename As String, ByVal W As Integer, ByVal H As Integer) '2004
        On Error Resume Next '09.04
        Dim newImage As New Bitmap(Filename)
        Dim bmpNew As New Bitmap(W, H)
        Dim g As Drawing.Graphics = Drawing.Graphics.FromImage(bmpNew)

        ' The destination rectangle is one pixel wider and taller than the canvas, so the scaled
        ' right and bottom edges are drawn past it and clipped.
        g.DrawImage(newImage, 0, 0, bmpNew.Width + 1, bmpNew.Height + 1)
        g.Dispose()
        ' Disposing the source releases its file lock before the save, which matters when the name
        ' has no underscore and the save overwrites the same file.
        newImage.Dispose()

        bmpNew.Save(Replace(Filename, "_", ""), Imaging.ImageFormat.Bmp)
        bmpNew.Dispose()
        bmpNew = Nothing
        newImage = Nothing
        g = Nothing
    End Sub
    ''' <summary>
    ''' The source bitmap is still open while the crop is saved, so Filename2 must be a different
    ''' path. A rectangle outside the image makes Clone fail, and with errors ignored nothing is
    ''' written.
    ''' </summary>
    Public Sub CropBitmap(ByVal Filename As String, ByVal Filename2 As String, ByVal cropX As Integer, ByVal cropY As Integer, ByVal cropWidth As Integer, ByVal cropHeight As Integer) '2004

        On Error Resume Next '01.01
        Dim newImage As New Bitmap(Filename)
        Dim cropArea As New Rectangle(cropX, cropY, cropWidth, cropHeight)
        Dim NewBitmap As Bitmap
        NewBitmap = newImage.Clone(cropArea, newImage.PixelFormat)
        NewBitmap.Save(Filename2)
        NewBitmap.Dispose()
        newImage.Dispose()
        NewBitmap = Nothing
        newImage = Nothing
        cropArea = Nothing
    End Sub
    ''' <summary>
    ''' A JPEG is written beside the source with the same base name and a .jpg extension. The
    ''' function returns False if loading or saving throws.
    ''' </summary>
    Public Function ConvertBMPtoJPG(ByVal BMPFullPath As String) As Boolean
        Dim myImageFormat As Imaging.ImageFormat = Imaging.ImageFormat.Jpeg
        Dim NewName As String
        Try
            Dim image1 As New Bitmap(BMPFullPath.Replace("\", "/"))
            NewName = System.IO.Path.GetDirectoryName(BMPFullPath) & "/" _
                & System.IO.Path.GetFileNameWithoutExtension(BMPFullPath) & ".jpg"
            image1.Save(NewName, myImageFormat)
            image1.Dispose()
            image1 = Nothing
            ConvertBMPtoJPG = True
        Catch
            ConvertBMPtoJPG = False
        End Try
        myImageFormat = Nothing

    End Function
    ''' <summary>
    ''' Any image format that Bitmap can load is accepted. The output always goes to
    ''' LocalPath\Freeze.bmp, replacing any earlier file there.
    ''' </summary>
    Public Function ConvertJPGtoBMP(ByVal JPGFullPath As String) As Boolean
        Dim NewName As String
        Try
            Dim image1 As New Bitmap(JPGFullPath)

            NewName = LocalPath & "\Freeze.bmp"
            image1.Save(NewName, Imaging.ImageFormat.Bmp)
            image1.Dispose()
            image1 = Nothing
            Return True
        Catch
            Return False
        End Try

    End Function
    ''' <summary>
    ''' GDI+ creates a native bitmap from the DIB header pDIB and the pixel data pPix. The
    ''' non-public static FromGDIplus method is then reached through reflection to wrap that handle
    ''' as a managed Bitmap. The result is Nothing if the method is missing, the GDI+ status is not
    ''' 0 (Ok), or no handle comes back.
    ''' </summary>
    Public Function BitmapFromDIB(ByVal pDIB As IntPtr, ByVal pPix As IntPtr) As Bitmap
        On Error Resume Next '01.01
        Dim mi As MethodInfo = _
        GetType(Bitmap).GetMethod("FromGDIplus", _
                                  BindingFlags.Static Or _
                                  BindingFlags.NonPublic)
        If mi Is Nothing Then Return Nothing
        Dim hbmp As IntPtr = IntPtr.Zero
        Dim ret As Integer = _
        GdipCreateBitmapFromGdiDib(pDIB, pPix, hbmp)
        If ret = 0 AndAlso hbmp <> IntPtr.Zero Then
            Return mi.Invoke(Nothing, New Object() {hbmp})
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' XX and YY receive the width and height. If the file cannot be loaded, errors are ignored and
    ''' both keep the caller's values.
    ''' </summary>
    Public Sub GetImageSize(ByVal filename As String, ByRef XX As Integer, ByRef YY As Integer) '2014
        On Error Resume Next
        Dim jpgimage As System.Drawing.Image = System.Drawing.Image.FromFile(filename)
        YY = jpgimage.Size.Height
        XX = jpgimage.Size.Width
        jpgimage.Dispose()
        jpgimage = Nothing
    End Sub
    Public Sub Download_Manager(cmd As String, p1 As String, Optional p2 As String = "", Optional p3 As String = "", Optional p4 As String = "") '2005
        On Error Resume Next
        Dim func As Double
        Dim cmd_str As String = ""
        Dim cmdfn As Short
        Dim cmdFilename As String = ""
        ' Empty optional parameters are skipped, so ("I_datetime", "3.7") produces "I_datetime
        ' 3.7". Only when cmd and p1 are both empty does the trimmed string come out empty and
        ' nothing happen.
        cmd_str = cmd & " " & p1
        If p2 <> "" Then cmd_str = cmd_str & " " & p2
        If p3 <> "" Then cmd_str = cmd_str & " " & p3
        If p4 <> "" Then cmd_str = cmd_str & " " & p4
        If Trim(cmd_str) <> "" Then

            ' When no Download.exe is running, one is started hidden with the command line.
            ' Otherwise the command is written to a local file, copied into RemotePath\downloads,
            ' and the local copy is deleted.
            If Check_if_Running("download.exe") = 0 Then

                func = Shell(LocalPath & "\Download.exe " & cmd_str, vbHide, False, -1)

            Else
                cmdfn = FreeFile
                ' The file name joins ComputerName, the result of lastmod() and "d.cmd".
                cmdFilename = ComputerName & "-" & lastmod() & "d.cmd"
                FileOpen(cmdfn, LocalPath & "\" & cmdFilename, OpenMode.Output)
                PrintLine(cmdfn, cmd_str)
                FileClose(cmdfn)
                FileCopy(LocalPath & "\" & cmdFilename, RemotePath & "\downloads\" & cmdFilename)
                Kill(LocalPath & "\" & cmdFilename)
            End If

        End If
    End Sub
    ''' <summary>
    ''' The Boolean result is discarded, so the caller cannot tell whether the DSN was created.
    ''' db_user is not passed on.
    ''' </summary>
    Public Sub Create_SQL_DSN(ByRef DSN As String, ByRef db_computer As String, ByVal db As String, ByVal db_user As String) '1216
        On Error Resume Next '09.04

        Dim m As Boolean
        m = CreateSQLServerDSN(DSN, db_computer, db)
    End Sub

    Public Sub CreateDSN(ByVal szWantedDSN As String, ByVal db As String, ByVal DB_UserName As String, ByVal DB_ComputerName As String, ByVal DB_Database As String) '04.12
        On Error Resume Next

        Dim mc As Boolean
        ' SQL_Server 0 creates an Access DSN for the db file, and 1 creates a SQL Server DSN on
        ' DB_ComputerName. Any other value creates nothing.
        Select Case SQL_Server
            Case 0
                mc = CreateAccessDSN(szWantedDSN, db)
            Case 1

                mc = CreateSQLServerDSN(szWantedDSN, DB_ComputerName, db)


        End Select


    End Sub
    Public Property Max_Users() As Short '09.01
        Get
            Max_Users = mvarMax_Users
        End Get
        Set(value As Short)
            mvarMax_Users = value
            gMax_Users = value
        End Set
    End Property
    Public Property UserName() As String
        Get
            UserName = mvarUserName
        End Get
        Set(ByVal value As String)
            mvarUserName = value
        End Set
    End Property


    Public Property ComputerName() As String ' 810.50
        Get
            ComputerName = mvarComputerName
        End Get
        Set(ByVal Value As String)
            mvarComputerName = Value
        End Set
    End Property

    Public Property Resource_Language() As String '2112
        Get
            Resource_Language = mvarResource_Language
        End Get
        Set(value As String)
            mvarResource_Language = value
            ' The global is updated before OpenUTF16 runs.
            gResource_Language = mvarResource_Language
            OpenUTF16()
        End Set
    End Property
    Public Property Profile_ID() As Short '607
        Get
            Profile_ID = mvarProfile_ID
        End Get
        Set(ByVal Value As Short)
            mvarProfile_ID = Value
            gProfile_ID = Value
        End Set
    End Property
    Public Property Pro_File() As String
        Get
            Pro_File = mvarPro_File
        End Get
        Set(ByVal Value As String)
            mvarPro_File = Value
            gPro_File = Value
        End Set
    End Property

    Public Function ServiceCheck(Servicey As String) As Boolean
    End Function

    Public Function ServicePath(Servicey As String) As String
        Return ""
    End Function

    Public Property UK_Date() As Short
        Get
            UK_Date = mvarUK_Date
        End Get
        Set(ByVal Value As Short)
            mvarUK_Date = Value
            gUK_Date = Value
        End Set
    End Property
    ''' <summary>
    ''' This is the root for the multimedia folder, Download.exe, the download command files and
    ''' Freeze.bmp.
    ''' </summary>
    Public Property LocalPath() As String
        Get
            LocalPath = mvarLocalPath
        End Get
        Set(ByVal value As String)
            mvarLocalPath = value
            gLocalPath = value
        End Set
    End Property
    ''' <summary>
    ''' This is the root for the driver folders, downloads, profiles and fields.ini.
    ''' </summary>
    Public Property RemotePath() As String
        Get
            RemotePath = mvarRemotePath
        End Get
        Set(ByVal value As String)
            mvarRemotePath = value
            gRemotePath = value
        End Set
    End Property
    Public Property Reporter() As String
        Get
            Reporter = mvarReporter
        End Get
        Set(ByVal value As String)
            mvarReporter = value
            gReporter = value
        End Set
    End Property
    Public Property Date_Format() As String
        Get
            Date_Format = mvarDate_Format
        End Get
        Set(ByVal value As String)
            mvarDate_Format = value
        End Set
    End Property

    ''' <summary>
    ''' The value chooses the Date_Now format and the CreateDSN branch.
    ''' </summary>
    Public Property SQL_Server() As Short
        Get
            SQL_Server = mvarSQL_Server
        End Get
        Set(ByVal value As Short)
            mvarSQL_Server = value
            gSQL_Server = value
        End Set
    End Property
    Public Property SDK_Port() As Integer '19.01
        Get
            SDK_Port = mvarSDK_Port
        End Get
        Set(ByVal value As Integer)
            mvarSDK_Port = value
        End Set
    End Property
    Public Property Web_IP() As String
        Get
            Web_IP = mvarWeb_IP
        End Get
        Set(ByVal Value As String)
            mvarWeb_IP = Value
        End Set
    End Property

    Public Function Date_Now() As String
        On Error Resume Next '09.04
        Dim ans As String = ""
        Dim str As String = ""
        ' For Access (0), UK_Date chooses the order: 1 gives dd/MM/yyyy, 2 gives yyyy/MM/dd, and
        ' anything else gives MM/dd/yyyy. Any other server value gives the eight-digit yyyyMMdd
        ' form. In these custom formats "/" is replaced by the current culture's date separator.
        If SQL_Server = 0 Then
            Select Case UK_Date
                Case 1
                    str = Now.ToString("dd/MM/yyyy")
                Case 2
                    str = Now.ToString("yyyy/MM/dd")
                Case Else
                    str = Now.ToString("MM/dd/yyyy")
            End Select
        Else
            str = Now.ToString("yyyyMMdd")
        End If
        ' Every format produces at most ten characters, so Left does not shorten any of them.
        ans = Left(str, 10)
        Return ans
    End Function
    Public Function read_pro_OLD(ByVal section As Short, ByVal Key As String, Optional ByVal f As String = "") As String
        read_pro_OLD = ""
        On Error GoTo the_end '03.02

        Dim ms As String = ""
        Dim file_name As String = ""
        Dim ts As Integer
        Dim section_ As String = ""
        Dim Key_ As String = ""

        ' f, when given, names a profile in RemotePath\profiles. Otherwise Pro_File is used. When
        ' both are empty the result stays "".
        If f <> "" Then
            file_name = RemotePath & "\profiles\" & f
        Else
            file_name = RemotePath & "\profiles\" & Pro_File
        End If

        If f <> "" Or Pro_File <> "" Then
            ms = Space(5048)
            section_ = CStr(section)
            Key_ = Key
            ' The numeric section is passed as its string form. ts is the count of characters
            ' copied into the 5048-character buffer, so Left keeps only the value, which is then
            ' decrypted.
            ts = GetPrivateProfileString(section_, Key_, "", ms, Len(ms), file_name)

            read_pro_OLD = iDecrypt(Left(ms, ts), "YOUR_CRYPTO_PASSWORD", "", "SHA1", 2, "YOUR_INIT_VECTOR", 256)
        End If


        Exit Function
the_end:

        MsgBox(Err.Description) '08.02.01
        Resume Next
    End Function
    Public Sub play_media(ByVal mmf As String, Optional ByVal looper As Short = 0)
        On Error GoTo L1 '09.02
        Dim ff As Integer
        Dim ps As String = ""
        Dim ans As Integer = 0
        ps = mmf
        ' A name without a backslash is taken as relative to LocalPath\multimedia.
        If InStr(ps, "\") <> 0 Then
        Else
            ps = LocalPath & "\multimedia\" & mmf
        End If
        ' Only the last three characters are checked, case-insensitively. Files ending in wav play
        ' through Play_Sound and set media_flag to 1. Anything else opens through ShellExecute
        ' with an empty verb and sets media_flag to 2.
        Select Case LCase(Right(ps, 3))
            Case "wav"

                Play_Sound(ps, looper)
                media_flag = 1

            Case Else
                Dim vDir As String = ""
                Dim cmd As String = ""
                ans = StartDoc(ps, cmd, vDir)
                media_flag = 2
        End Select
        Exit Sub
L1:
        SHOW_ERR(Err.Number, Err.Description) '09.02
        Resume Next '09.04
    End Sub
    Public Sub Play_Sound(ByVal SoundFile As String, Optional ByVal lp As Short = 0) '1452
        On Error Resume Next '09.04
        Dim ans_str As Object
        ' The path is kept in SoundBuffer before it is passed to sndPlaySound.
        SoundBuffer = SoundFile
        ' With lp = 1 the sound repeats asynchronously until a later sndPlaySound call. Otherwise
        ' it plays once without blocking.
        If lp = 1 Then

            ans_str = sndPlaySound(SoundBuffer, SND_LOOP Or SND_ASYNC)

        Else

            ans_str = sndPlaySound(SoundBuffer, SND_ASYNC)

        End If
        Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub ResPlaySound(ByVal ResourceId As Integer)
    End Sub
    Public Sub EndPlaySound()
        On Error Resume Next '09.04
        Dim ans_str As Object
        ans_str = sndPlaySound(CStr(0), 0)
    End Sub
    Public Function StartDoc(ByRef DocName As String, ByRef cmd As String, Optional ByRef p As String = "") As Integer
        On Error Resume Next '09.04
        Dim vDir As String = ""
        Dim rc As Integer
        vDir = "C:\"
        ' The desktop window is the owner and C:\ is always the working directory. The
        ' ShellExecute return value is passed back unchanged, where values above 32 mean success.
        rc = ShellExecute(GetDesktopWindow, cmd, DocName, p, vDir, SW_SHOWNORMAL)
        Return rc
    End Function
    Public Function read_hw2(t As String, f As String, adr As String) As String
        On Error Resume Next '09.04
        Dim ans As String = ""

        Dim rs As New Recordset
        rs.ActiveConnection = DB_Hardware
        rs.CursorType = 0
        rs.LockType = 3
        rs.CursorLocation = 3
        ' Only adr is quote-escaped. The column f and the table t are inserted into the SQL text
        ' as given.
        rs.Open(TSQL("select " & f & " from " & t & " where address = '" & Replace(adr, "'", "''") & "'"))

        If Not rs.EOF Then
            ' Concatenating with "" turns a NULL column into an empty string. Only the first
            ' matching row is read.
            ans = "" & rs.Fields(f).Value
        Else
            ans = ""
        End If
        rs.Close()
        Return ans
    End Function
    Public Function read_pm_fields(ByRef section As String) As String
        On Error Resume Next '09.04

        Dim ans As String = ""
        Dim ms As String = ""
        Dim file_name As String = ""
        Dim ts As Integer
        Dim Key_ As String = ""
        file_name = RemotePath & "\fields.ini"
        ms = Space(512)
        Key_ = "Field"

        ' The "Field" key of the given section in RemotePath\fields.ini is read into a
        ' 512-character buffer. A missing key gives "".
        ts = GetPrivateProfileString(section, Key_, "", ms, Len(ms), file_name)
        ans = Left(ms, ts)

        Return ans

    End Function
    Public Sub ws_device(ByVal db As String, ByVal ga As String, ByVal fld As String, ByVal dta As String) '209.6
        On Error GoTo L0 '09.02
        Dim fn As Integer
        Dim fng As String = ""
        fng = db & ".dat"
        ' Appending "" turns a Nothing section name into an empty string.
        Dim ga2 As String = ga & ""
        fn = WritePrivateProfileString(ga2, fld, dta, fng)

        Exit Sub
L0:
        SHOW_ERR(Err.Number, Err.Description) '09.02
        Resume Next '09.04
    End Sub

    Public Sub write_info(ByRef APPname As String, ByVal fld As String, ByVal dta As String, ByRef Filename As String)
        On Error GoTo L0 '09.02

        Dim nStatus As Integer
        ' The lock serializes writes that go through this method. ws_device writes without taking
        ' it.
        SyncLock _inilock
            nStatus = WritePrivateProfileString(APPname, fld, dta, Filename)
        End SyncLock


        Exit Sub
L0:
        SHOW_ERR(Err.Number, Err.Description) '09.02
        Resume Next '09.04
    End Sub

End Class
