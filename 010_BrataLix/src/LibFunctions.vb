Imports System.Data.Common
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices.Protocols
Imports System.Drawing
Imports System.Net
Imports System.Threading
Imports IS2000_Library
Imports MySqlConnector
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Exposed to COM with the three fixed identifiers below as its class, interface and event
''' interface GUIDs, so COM clients keep binding to this class only while these values stay the
''' same. Most methods come in pairs: the plain form takes an access token as a parameter, while the
''' form ending in 2 picks its authentication from the AccessToken, ClientId and ClientSecret
''' properties. The COM forms turn lists into arrays or delimited strings for callers that can't
''' take generic types.
''' </summary>
<ComClass(LibFunctions.ClassId, LibFunctions.InterfaceId, LibFunctions.EventsId)>
Public Class LibFunctions
    Public Const ClassId As String = "86E9FF7D-9B0B-4ADE-A9EC-57FD09936AEE"
    Public Const InterfaceId As String = "AF9EA750-FCC8-41D7-8F7B-44D7A8F2B8CE"
    Public Const EventsId As String = "323C1AFF-585D-4DFE-8D01-430030141BC3"

    ''' <summary>
    ''' Win32 INI reader bound to the Unicode entry point; it copies the found value into
    ''' lpReturnedString, so a caller has to pass a string already sized to nSize characters.
    ''' </summary>
    Public Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Win32 INI writer used by Write_Info; it stores lpString under key lpKeyName in section
    ''' lpApplicationName of the file lpFileName, creating the section when it is not there.
    ''' </summary>
    Public Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Host for every credential-service request, read through SettingOr when the instance is
    ''' created; both endpoint strings below and the SynchronousRequest calls, which take host and
    ''' port as separate arguments, all use it.
    ''' </summary>
    Private ReadOnly API_DOMAIN As String = SettingOr("STID_Server", "stidmobile-id.com")
    ''' <summary>
    ''' Port for calls that carry an access token in the body or query string; CInt throws on a
    ''' non-numeric setting while the instance is being built.
    ''' </summary>
    Private ReadOnly API_PORT As Integer = CInt(SettingOr("STID_Port", "9090"))
    ''' <summary>
    ''' Port for calls that authenticate with the bearer header, and for the token request made
    ''' inside BearerToken; same host as API_PORT.
    ''' </summary>
    Private ReadOnly OAUTH_API_PORT As Integer = CInt(SettingOr("STID_OAuth_Port", "9092"))
    ''' <summary>
    ''' Path prefix for SynchronousRequest calls, which get host and port separately rather than a
    ''' full URL; for example "/api/" followed by "DeleteVirtualCardV1".
    ''' </summary>
    Private Const API_BASE_PATH As String = "/api/"
    ''' <summary>
    ''' Full base URL for the token-in-body calls: https scheme, API_DOMAIN, API_PORT and "/api";
    ''' callers append "/OperationName/" and, for GETs, the query string.
    ''' </summary>
    Private ReadOnly API_ENDPOINT As String = $"https://{API_DOMAIN}:{API_PORT}/api"
    ''' <summary>
    ''' Same base as API_ENDPOINT but on OAUTH_API_PORT; the methods ending in 2 switch to it when
    ''' AccessToken is empty and send BearerToken as an Authorization header instead.
    ''' </summary>
    Private ReadOnly OAUTH_API_ENDPOINT As String = $"https://{API_DOMAIN}:{OAUTH_API_PORT}/api"

    ''' <summary>
    ''' Processor-time counter over the "_Total" instance, so one value covers all cores; created in
    ''' the constructor and sampled by GetCpu.
    ''' </summary>
    Private CPU_Counter As PerformanceCounter
    ''' <summary>
    ''' Available physical memory in megabytes, created in the constructor and read by GetMemory.
    ''' </summary>
    Private Memory_Counter As PerformanceCounter
    ''' <summary>
    ''' Pixel width of the images written by both GenerateQRCode and GenerateAztecCode; QR_HEIGHT
    ''' below gives their height, so the two stay square at 300 by 300.
    ''' </summary>
    Private ReadOnly QR_WIDTH As Integer = 300
    Private ReadOnly QR_HEIGHT As Integer = 300

    ''' <summary>
    ''' One-shot timer behind the periodic user import: SetupDoordeckTimers creates it and
    ''' ImportDoorDeckCallback re-arms it at the end of every run.
    ''' </summary>
    Protected Property DoordeckTimer As System.Threading.Timer

    ''' <summary>
    ''' When non-empty, the methods ending in 2 send this token in the request body or query to
    ''' API_ENDPOINT; when empty they fall back to BearerToken on OAUTH_API_ENDPOINT.
    ''' </summary>
    Private _accessToken As String
    ''' <summary>
    ''' Together with ClientSecret, the basic-auth pair that BearerToken sends to the token
    ''' endpoint; once it differs from BearerClientId, the next BearerToken read fetches a new
    ''' token.
    ''' </summary>
    Private _clientId As String
    Private _clientSecret As String

    Property AccessToken As String
        Get
            Return _accessToken
        End Get
        Set(value As String)
            _accessToken = value
        End Set
    End Property

    Property ClientId As String
        Get
            Return _clientId
        End Get
        Set(value As String)
            _clientId = value
        End Set
    End Property

    Property ClientSecret As String
        Get
            Return _clientSecret
        End Get
        Set(value As String)
            _clientSecret = value
        End Set
    End Property

    ''' <summary>
    ''' Shared across all instances and assigned by each constructor from the SQL_Server setting;
    ''' the camera lookups use it to make connections, commands and adapters, so it has to be set
    ''' before they run.
    ''' </summary>
    Friend Shared Property DbFactory As DbProviderFactory
    ''' <summary>
    ''' Stays MariaDB until a constructor casts the SQL_Server setting into it.
    ''' </summary>
    Friend Shared Property SqlType As DatabaseType = DatabaseType.MariaDB
    ''' <summary>
    ''' Connection string finished by the constructor; being shared, the most recently constructed
    ''' instance decides it for every instance.
    ''' </summary>
    Friend Shared Property DBConnString As String
    ''' <summary>
    ''' Shared cache of camera-system clients, filled lazily by the camera methods and searched by
    ''' controller id before any database query; it lives for the process and entries are never
    ''' removed here.
    ''' </summary>
    Friend Shared Property VideoControllers As New List(Of Video.BaseWebVms)
    ''' <summary>
    ''' Shared and replaced by each constructor, so the timer callback and the Async methods always
    ''' act on the most recently created account object.
    ''' </summary>
    Friend Shared Property DoorDeckAccount As DoorDeck
    ''' <summary>
    ''' Milliseconds between the end of one timed import and the start of the next: 300000 ms is
    ''' five minutes.
    ''' </summary>
    Protected Shared ReadOnly DOOR_DECK_TIMER_SYNC_INTERVAL As Integer = 300000
    ''' <summary>
    ''' Shared settings library used by SettingOr, by the constructor for the database settings, and
    ''' by the camera lookups to turn stored passwords into usable ones through xKeyShow.
    ''' </summary>
    Friend Shared Property IS2Lib As New IS2000_Library.LibFunctions

    ''' <summary>The registry setting OS\key (a service address that points elsewhere), or dflt when it is empty.</summary>
    Friend Shared Function SettingOr(key As String, dflt As String) As String
        ' Example: SettingOr("STID_Port", "9090") returns "9090" while the OS section has no
        ' STID_Port value, and the stored text otherwise, without checking that it is numeric.
        Dim value As String = IS2Lib.ReadSys1("OS", key)
        Return If(String.IsNullOrEmpty(value), dflt, value)
    End Function

    ''' <summary>
    ''' People asked for per page when listing identities for deletion; page n starts at index n *
    ''' 100.
    ''' </summary>
    Private ReadOnly SAFR_PAGE_SIZE As Integer = 100
    Private _username As String = String.Empty
    Private _password As String = String.Empty
    Private _serverAddress As String = String.Empty
    ''' <summary>
    ''' Port used in local-server people URLs by the Safr methods, and only while IsSafrLocalServer
    ''' is True.
    ''' </summary>
    Private _coviEndpoint As Integer = 8080
    Private _cveEndpoint As Integer = 8082
    Private _virgaEndpoint As Integer = 8084
    Private _cvosEndpoint As Integer = 8086
    Private _isSafrLocalServer As Boolean = False
    ''' <summary>
    ''' Host used by the Safr methods when IsSafrLocalServer is False; those URLs carry no port, so
    ''' the https default applies.
    ''' </summary>
    Private ReadOnly SafrCoviCloudServer As String = SettingOr("SAFR_Cloud_Server", "covi.real.com")
    ''' <summary>
    ''' Cached bearer token; together with InternalTokenExpiration and BearerClientId it lets
    ''' BearerToken reuse one token until it expires or the client changes.
    ''' </summary>
    Private InternalToken As String
    ''' <summary>
    ''' MinValue makes the first BearerToken read treat the cache as expired.
    ''' </summary>
    Private InternalTokenExpiration As DateTime = DateTime.MinValue
    Private BearerClientId As String = String.Empty

    Public Property SafrUsername As String
        Get
            Return _username
        End Get
        Set(value As String)
            _username = value
        End Set
    End Property

    Public Property SafrPassword As String
        Get
            Return _password
        End Get
        Set(value As String)
            _password = value
        End Set
    End Property

    Public Property SafrServer As String
        Get
            Return _serverAddress
        End Get
        Set(value As String)
            _serverAddress = value
        End Set
    End Property

    Public Property SafrCOVIEndpoint As Integer
        Get
            Return _coviEndpoint
        End Get
        Set(value As Integer)
            _coviEndpoint = value
        End Set
    End Property

    Public Property SafrCVEVEndpoint As Integer
        Get
            Return _cveEndpoint
        End Get
        Set(value As Integer)
            _cveEndpoint = value
        End Set
    End Property

    Public Property SafrVIRGAEndpoint As Integer
        Get
            Return _virgaEndpoint
        End Get
        Set(value As Integer)
            _virgaEndpoint = value
        End Set
    End Property

    Public Property SafrCVOSEndpoint As Integer
        Get
            Return _cvosEndpoint
        End Get
        Set(value As Integer)
            _cvosEndpoint = value
        End Set
    End Property

    ''' <summary>
    ''' Chooses the target of every Safr request: True builds URLs from SafrServer and
    ''' SafrCOVIEndpoint, False from SafrCoviCloudServer without a port.
    ''' </summary>
    Public Property IsSafrLocalServer As Boolean
        Get
            Return _isSafrLocalServer
        End Get
        Set(value As Boolean)
            _isSafrLocalServer = value
        End Set
    End Property

    ''' <summary>
    ''' Sent as the X-RPC-AUTHORIZATION header on every Safr request: user name and password joined
    ''' by a colon with no encoding, so "ops" and "pw1" give "ops:pw1".
    ''' </summary>
    Public ReadOnly Property SafrAuth As String
        Get
            Return $"{SafrUsername}:{SafrPassword}"
        End Get
    End Property

    ''' <summary>
    ''' Reads the database settings, builds the shared connection string for the chosen provider,
    ''' then starts the import timer. Order matters: IS2Lib.init runs before the settings are read,
    ''' and DoorDeckAccount must exist before SetupDoordeckTimers tests it.
    ''' </summary>
    Sub New()
        ' Each failing statement is skipped and the next one runs, so a missing counter category
        ' or an unparsable setting leaves a field or the connection string partly built instead of
        ' stopping construction.
        On Error Resume Next
        ' Unlocks the Chilkat component bundle for this process before any Chilkat object below or
        ' in the other methods is used.
        Dim c As New Chilkat.Global
        c.UnlockBundle("CHILKAT_UNLOCK_CODE")
        CPU_Counter = New PerformanceCounter("Processor", "% Processor Time", "_Total")
        Memory_Counter = New PerformanceCounter("Memory", "Available MBytes")
        IS2Lib.init()
        Dim appPassword As String = IS2Lib.ReadSys1("OS", "Database_AppPassword")
        Dim password As String = IS2Lib.ReadSys1("OS", "Database_Passwordn")
        Dim sqlTemp As String = IS2Lib.ReadSys1("OS", "Database_Timeout")
        ' A non-zero Database_Auth means Windows authentication; when Integer.Parse fails, Resume
        ' Next skips the assignment and useWindowsAuth keeps its default False.
        Dim useWindowsAuth As Boolean = (Integer.Parse(IS2Lib.ReadSys1("OS", "Database_Auth")) <> 0)
        Dim sqlApplicationRole As String = IS2Lib.ReadSys1("OS", "SQL_AppRole")
        Dim user As String = IS2Lib.ReadSys1("OS", "Database_UserName")
        ' The stored password passes through IS2Lib.xKeyShow with the key shown; the result is
        ' what goes out as PWD below.
        Dim sqlPassword As String = IS2Lib.xKeyShow(password, "KEY_PLACEHOLDER")
        ' SQL_Server picks both the provider below and, in the check further down, whether UID and
        ' PWD are appended.
        Dim sqlServerType As Integer = Integer.Parse(IS2Lib.ReadSys1("OS", "SQL_Server"))

        Dim sqlConnString As String = IS2Lib.ReadSys1("OS", "Cxn_Access_Control")
        ' An empty SQL_AppRole counts as 0, which allows the OLE DB Services rewrite in the SQL
        ' Server branch.
        Dim role As Integer = If(String.IsNullOrEmpty(sqlApplicationRole), 0, Integer.Parse(sqlApplicationRole))

        ' The number is cast straight into DatabaseType; a value that matches no Case below leaves
        ' DbFactory as it was before this constructor ran.
        LibFunctions.SqlType = CType(sqlServerType, DatabaseType)
        ' Select Case
        Select Case LibFunctions.SqlType
            Case DatabaseType.SqlServer
                DbFactory = System.Data.OleDb.OleDbFactory.Instance
                ' A Trusted_Connection entry is swapped for Integrated Security=SSPI. Example:
                ' "Provider=P;Trusted_Connection=Yes;Data Source=S" loses
                ' "Trusted_Connection=Yes", leaving "Provider=P;;Data Source=S", and the doubled
                ' semicolon then becomes ";Integrated Security=SSPI;". This needs the entry after
                ' index 0 and followed by a semicolon.
                Dim authStart = sqlConnString.IndexOf("Trusted_Connection")
                If authStart > 0 Then
                    Dim authEnd = sqlConnString.IndexOf(";", authStart)
                    sqlConnString = sqlConnString.Remove(authStart, authEnd - authStart)
                    sqlConnString = sqlConnString.Replace(";;", ";Integrated Security=SSPI;")
                Else
                    ' Without such an entry, integrated security is appended at the end instead.
                    sqlConnString &= ";Integrated Security=SSPI;"
                End If
                ' Only without an application role is OLE DB Services=-2 rewritten to -1; with a
                ' role the value is kept. VB's And evaluates both sides here.
                If sqlConnString.Contains("OLE DB Services=-2") And role = 0 Then
                    sqlConnString = sqlConnString.Replace("OLE DB Services=-2", "OLE DB Services=-1")
                End If
            Case DatabaseType.MariaDB
                DbFactory = MySqlConnectorFactory.Instance
                ' The stored string is reshaped by position for MySqlConnector: part 0 is dropped,
                ' then the part now at index 3 (originally 4), and DB becomes Database in part 1.
                ' Example: "A;Server=h;DB=acs;B;C;Port=3306" becomes
                ' "Server=h;Database=acs;B;Port=3306". With fewer than five parts a RemoveAt fails
                ' and Resume Next continues with the next line.
                Dim connStringParts As New List(Of String)(sqlConnString.Split(";"c))
                connStringParts.RemoveAt(0)
                connStringParts.RemoveAt(3)
                ' Replace changes every "DB" inside that part, not only the key name.
                connStringParts(1) = connStringParts(1).Replace("DB", "Database")
                ' Zero dates are converted instead of raising errors, and @-variables are allowed
                ' in command text; both are MySqlConnector options.
                connStringParts.Add("ConvertZeroDateTime=true")
                connStringParts.Add("Allow User Variables=True")
                sqlConnString = String.Join(";", connStringParts)
                ' The loopback address is spelled as localhost in the final string.
                sqlConnString = sqlConnString.Replace("127.0.0.1", "localhost")
            ' PostgreSql gets neither a factory nor a rewrite in this method.
            Case DatabaseType.PostgreSql
        End Select

        ' Credentials are appended unless SQL_Server is 1 with Windows authentication on. Example:
        ' type 1 with Database_Auth 0, or type 2 with any auth value, both end in
        ' ";UID=user;PWD=password".
        If (useWindowsAuth = False And sqlServerType = 1) Or sqlServerType <> 1 Then
            sqlConnString = $"{sqlConnString};UID={user};PWD={sqlPassword}"
        End If

        ' Published to the shared property only after every rewrite, so camera lookups never see a
        ' half-built string from this constructor.
        LibFunctions.DBConnString = sqlConnString
        DoorDeckAccount = New DoorDeck()
        ' Runs last because it reads the DoorDeckAccount just assigned.
        Call SetupDoordeckTimers()
    End Sub

    Public Function Features_Fixes() As String

        Dim uri As Uri
        Dim jsonData As String
        Dim jsonDataBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(jsonData)
        Features_Fixes = SendRequest(uri, jsonDataBytes, "application/json", "POST")

    End Function

    ''' <summary>
    ''' Sends a request with a byte body and returns the response body as text. Length, type and
    ''' verb are set before GetRequestStream because they can't change once the stream is open;
    ''' GetResponse throws for HTTP error statuses, so callers get an exception rather than an error
    ''' body.
    ''' </summary>
    Private Function SendRequest(uri As Uri, jsonDataBytes As Byte(), contentType As String, method As String) As String

        Dim response As String
        Dim webReqest As WebRequest = WebRequest.Create(uri)

        webReqest.ContentLength = jsonDataBytes.Length
        webReqest.ContentType = contentType
        webReqest.Method = method
        Using PostStream As System.IO.Stream = webReqest.GetRequestStream()
            PostStream.Write(jsonDataBytes, 0, jsonDataBytes.Length)
            PostStream.Close()

            ' Response, stream and reader are each disposed by their Using blocks once the text is
            ' read.
            Using responseStream = webReqest.GetResponse().GetResponseStream()
                Using ResponseStreamReader = New IO.StreamReader(responseStream)
                    response = ResponseStreamReader.ReadToEnd()

                End Using
            End Using
        End Using

        Return response
    End Function

    ''' <summary>
    ''' Returns "width|height|value", where value is property item 274 read as a 16-bit integer from
    ''' its first two bytes, or empty when the image has no such item; for example "640|480|6".
    ''' </summary>
    Public Function Image_Dim(ByVal fn As String) As String
        Dim myBitmap As Bitmap
        myBitmap = New Bitmap(fn)
        Dim branches = ""
        For Each prop As System.Drawing.Imaging.PropertyItem In myBitmap.PropertyItems
            ' When the item occurs more than once, the last occurrence wins.
            If (prop.Id = 274) Then
                branches = CStr(System.BitConverter.ToInt16(prop.Value, 0)) & ""
            End If
        Next
        Image_Dim = CStr(myBitmap.Width) + "|" + CStr(myBitmap.Height) + "|" + CStr(branches)
        ' The bitmap holds the file open until this Dispose runs.
        myBitmap.Dispose()
    End Function
    Public Sub JsonToIni(source As String, save As String, imagePath As String)
        ' Conversion work is delegated to BadgeConverter with the same three arguments in the same
        ' order; IniToJson below does the reverse.
        BadgeConverter.JsonToIni(source, save, imagePath)
    End Sub
    Public Sub IniToJson(sourced As String, save As String, imagePath As String)
        BadgeConverter.IniToJson(sourced, save, imagePath)
    End Sub
    ''' <summary>
    ''' Decodes any image GDI+ can read; Save(string) picks the encoder from the bitmap itself, not
    ''' from the extension of saveFilename. Any failure is ignored and leaves the output file absent
    ''' or as it was.
    ''' </summary>
    Public Sub ConvertWmfToPng(fileName As String, saveFilename As String)
        Try
            Dim InputBitmap As Bitmap = New Bitmap(fileName)
            InputBitmap.Save(saveFilename)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Looks up a string in the UnityResource table by lowercased name with the invariant culture
    ''' and no fallback to parent cultures; an unknown name gives Nothing, and an exception gives
    ''' "".
    ''' </summary>
    Public Function Web_Page(ByVal strResourceName As String) As String
        Dim strResult As String = ""
        Try
            strResult = My.Resources.UnityResource.ResourceManager.GetResourceSet(Globalization.CultureInfo.InvariantCulture, True, False).GetString(strResourceName.ToLower)

        Catch ex As Exception

        End Try
        Return strResult


    End Function
    Public Sub RebootPC()
        ' "-r" restarts and "-t 0" sets no delay; the method returns as soon as shutdown.exe has
        ' started.
        System.Diagnostics.Process.Start("shutdown.exe", "-r -t 0")
    End Sub
    ''' <summary>
    ''' The counter's first NextValue returns 0, since a rate needs two samples; later calls give
    ''' the processor percentage over the time since the previous call.
    ''' </summary>
    Public Function GetCpu() As Single
        ' An error at any line is skipped; if sampling fails, res keeps "0" and 0 is returned.
        On Error Resume Next
        Dim res As String
        Dim intusage As Single
        res = "0"

        res = CStr(CPU_Counter.NextValue) & ""

        intusage = CType(res, Single)
        Return intusage

    End Function

    ''' <summary>
    ''' Writes input as a 300 by 300 PNG QR code; PureBarcode leaves out the text line under the
    ''' symbol. Any failure is printed and gives False, and True means the file was saved.
    ''' </summary>
    Function GenerateQRCode(ByVal input As String, ByVal filename As String) As Boolean

        Dim l_oReturnValue As Boolean = False

        Try
            Dim l_oEncodingOptions As New ZXing.Common.EncodingOptions
            Dim l_oWriter As New ZXing.BarcodeWriter()

            l_oEncodingOptions.Width = QR_WIDTH
            l_oEncodingOptions.Height = QR_HEIGHT
            l_oEncodingOptions.PureBarcode = True
            l_oWriter.Options = l_oEncodingOptions
            l_oWriter.Format = ZXing.BarcodeFormat.QR_CODE

            Dim l_oBitmap = l_oWriter.Write(input)
            ' An existing file is deleted before saving so the new image replaces it.
            If IO.File.Exists(filename) Then
                IO.File.Delete(filename)
            End If
            l_oBitmap.Save(filename, System.Drawing.Imaging.ImageFormat.Png)

            l_oReturnValue = True

        Catch ex As Exception
            Console.Write(ex.Message())

        End Try

        Return l_oReturnValue
    End Function

    ''' <summary>
    ''' Same steps as GenerateQRCode, with the Aztec symbology instead of QR; an existing file is
    ''' likewise deleted first.
    ''' </summary>
    Function GenerateAztecCode(ByVal input As String, ByVal filename As String) As Boolean

        Dim l_oReturnValue As Boolean = False

        Try
            Dim l_oEncodingOptions As New ZXing.Common.EncodingOptions
            Dim l_oWriter As New ZXing.BarcodeWriter()

            l_oEncodingOptions.Width = QR_WIDTH
            l_oEncodingOptions.Height = QR_HEIGHT
            l_oEncodingOptions.PureBarcode = True
            l_oWriter.Options = l_oEncodingOptions
            l_oWriter.Format = ZXing.BarcodeFormat.AZTEC

            Dim l_oBitmap = l_oWriter.Write(input)
            If IO.File.Exists(filename) Then
                IO.File.Delete(filename)
            End If
            l_oBitmap.Save(filename, System.Drawing.Imaging.ImageFormat.Png)

            l_oReturnValue = True
        Catch ex As Exception
            Console.Write(ex.Message())

        End Try

        Return l_oReturnValue
    End Function
    ''' <summary>
    ''' Sends one message through Chilkat. Info of the form "host|user|password|port", with at least
    ''' four fields, supplies the SMTP account; otherwise the EMail section of the system settings
    ''' does. SSL and STARTTLS are set in both cases.
    ''' </summary>
    Public Function Send_Mail(txtTo As String, txtFrom As String, txtSubject As String, txtBody As String, txtcc As String, Info As String, Optional txtAtt As String = "", Optional attach2 As String = "", Optional attach3 As String = "", Optional attach4 As String = "", Optional attach5 As String = "") As Double
        ' Any error jumps to L0, whose Resume Next continues at the statement after the one that
        ' failed, so a failed step doesn't stop the rest of the send.
        On Error GoTo L0

        If InStr(LCase(txtTo), "alvaro") <> 0 Then txtTo = "notify@mailhost.example"
        Dim l_s As String
        Dim ii As Integer
        Dim kk As Long

        Dim MailMan As Chilkat.MailMan
        MailMan = New Chilkat.MailMan

        Dim xx() As String
        xx = Split(Info, "|")

        ' Example: "mail.host|u|p|465" splits into host, user, password and port 465; a fifth
        ' field and beyond are ignored.
        If UBound(xx) >= 3 Then
            MailMan.SmtpHost = xx(0)
            MailMan.SmtpUsername = xx(1)
            MailMan.SmtpPassword = xx(2)
            MailMan.SmtpSsl = True
            MailMan.StartTLS = True
            MailMan.SmtpPort = CInt(xx(3))
            MailMan.AutoFix = True
        Else

            ' Without an account in Info, the account of the system's mail settings (port 587 where none is set).
            MailMan.SmtpHost = IS2Lib.ReadSys2("EMail", "SMTP")
            MailMan.SmtpUsername = IS2Lib.ReadSys2("EMail", "SMTP_UserName")
            MailMan.SmtpPassword = IS2Lib.ReadSys2("EMail", "SMTP_Password")
            MailMan.SmtpSsl = True
            MailMan.StartTLS = True
            ' The leading "0" keeps Val from seeing an empty string: an unset port gives Val("0")
            ' = 0, and "25" gives Val("025") = 25.
            MailMan.SmtpPort = Val("0" & IS2Lib.ReadSys2("EMail", "SMTP_Port"))
            If MailMan.SmtpPort = 0 Then MailMan.SmtpPort = 587
            MailMan.AutoFix = True
        End If

        Dim emailx As New Chilkat.Email
        ' Each non-empty attachment path is added in order; the first one Chilkat reports as
        ' failed ends the function before anything is sent.
        If txtAtt <> "" Then
            emailx.AddFileAttachment(txtAtt)
            If emailx.LastMethodSuccess <> True Then Exit Function
        End If

        If attach2 <> "" Then
            emailx.AddFileAttachment(attach2)
            If emailx.LastMethodSuccess <> True Then Exit Function
        End If
        If attach3 <> "" Then
            emailx.AddFileAttachment(attach3)
            If emailx.LastMethodSuccess <> True Then Exit Function
        End If

        If attach4 <> "" Then
            emailx.AddFileAttachment(attach4)
            If emailx.LastMethodSuccess <> True Then Exit Function
        End If


        If attach5 <> "" Then
            emailx.AddFileAttachment(attach5)
            If emailx.LastMethodSuccess <> True Then Exit Function
        End If

        emailx.Subject = txtSubject
        txtTo = Replace(txtTo, ",", ";")
        xx = Split(txtTo, ";")
        For ii = 0 To UBound(xx)
            kk = emailx.AddTo("", xx(ii))
        Next

        emailx.From = txtFrom

        Call emailx.ClearCC()
        ' txtcc is added as a single address and is not split like txtTo.
        If txtcc <> "" Then
            kk = emailx.AddCC("", txtcc)
        End If

        ' The same text is given as both the plain and the HTML alternative, so clients showing
        ' either part show the body.
        kk = emailx.AddPlainTextAlternativeBody(txtBody)
        l_s = txtBody
        kk = emailx.AddHtmlAlternativeBody(l_s)
        kk = MailMan.SendEmail(emailx)


        ' A failed send returns here, before CloseSmtpConnection is called.
        If kk = 0 Then
            Exit Function
        End If

        kk = MailMan.CloseSmtpConnection
        If kk = 0 Then
            Exit Function
        End If

        Exit Function

L0:
        Resume Next

    End Function
    Public Function GetMemory() As Single
        ' Megabytes of available memory; unlike the processor counter this one needs no earlier
        ' sample.
        Return Memory_Counter.NextValue()
    End Function
    Public Function TotalRAM() As Single
        ' Total physical memory in bytes, converted to Single, which keeps about seven significant
        ' digits.
        TotalRAM = CSng(CType(New Microsoft.VisualBasic.Devices.ComputerInfo(), Microsoft.VisualBasic.Devices.ComputerInfo).TotalPhysicalMemory)
    End Function
    ''' <summary>
    ''' Sums NumberOfCores over every Win32_Processor instance: two sockets with 8 cores each give
    ''' 16, and no instances give 0. A non-numeric value throws to the caller.
    ''' </summary>
    Public Function CPUCoreCount() As Integer
        Dim coreCount As Integer = 0
        For Each item In New System.Management.ManagementObjectSearcher("Select NumberOfCores from Win32_Processor").Get()
            coreCount += Integer.Parse(item("NumberOfCores").ToString())
        Next

        Return coreCount
    End Function

    ''' <summary>
    ''' Collects attachments from unread INBOX messages into attachmentPath, then marks those
    ''' messages seen so the next run skips them. Any failure to connect, log in, select, search or
    ''' fetch ends the method quietly.
    ''' </summary>
    Public Sub ScanAndSaveAttachment(attachmentPath As String, imapServerAddress As String, emailUserName As String, emailUserPassword As String)
        Dim imap As New Chilkat.Imap
        imap.Ssl = True
        ' Port 993 with Ssl set means TLS from the start of the connection.
        imap.Port = 993

        Try
            Dim strippath = DateTime.Now.ToString("yyyy-MM")
            Dim success As Boolean
            Dim submissionHistoryMessageSet As New Chilkat.MessageSet
            submissionHistoryMessageSet.HasUids = True

            If imap.Connect(imapServerAddress) <> True Then
                Exit Sub
            End If

            If imap.Login(emailUserName, emailUserPassword) <> True Then
                Exit Sub
            End If

            success = imap.SelectMailbox("INBOX")
            If success <> True Then
                Exit Sub
            End If

            ' With PeekMode on, fetching does not set the seen flag, so only the explicit
            ' SetMailFlag below marks a message as handled.
            imap.PeekMode = True

            'find all the unseen emails
            Dim bundle As Chilkat.EmailBundle = Nothing
            Dim messageSet As Chilkat.MessageSet = Nothing

            ' Passing True returns UIDs rather than sequence numbers; that set is what FetchBundle
            ' gets.
            messageSet = imap.Search("NOT SEEN", True)

            If imap.LastMethodSuccess <> True Then
                Exit Sub
            End If

            'get email headers for the returned Chilkat.MessageSet.
            bundle = imap.FetchBundle(messageSet)
            If imap.LastMethodSuccess <> True Then
                Exit Sub
            End If

            'sort the bundle
            bundle.SortByDate(True)

            Dim i As Integer = 0

            For i = 0 To bundle.MessageCount - 1
                ' Each message has its own Try, so one failure doesn't stop the rest; a message
                ' that fails before SetMailFlag stays unseen and is picked up again next time.
                Try
                    ' Get the Email object for the i-th email.
                    Dim email As Chilkat.Email = Nothing
                    email = bundle.GetEmail(i)

                    ' Chilkat stores the IMAP UID of a fetched message in the ckx-imap-uid header.
                    Dim uid = email.GetHeaderField("ckx-imap-uid")

                    If email.NumAttachments > 0 Then
                        ' SaveAllAttachments writes every attachment of the message into
                        ' attachmentPath under its own file name.
                        email.SaveAllAttachments(attachmentPath)

                    End If
                    ' Mark the e-mail as Seen.
                    success = imap.SetMailFlag(email, "SEEN", 1)

                    submissionHistoryMessageSet.InsertId(CInt(uid))
                Catch ex As Exception

                End Try

            Next i
            Dim numMessages As Integer = submissionHistoryMessageSet.Count

            imap.Disconnect()
        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' POSTs the new credential as JSON with the token in the body. On HTTP 200 the VirtualCardId
    ''' of the reply is parsed into vCardId; otherwise vCardId is -1. responseCode carries the HTTP
    ''' status once a response arrives.
    ''' </summary>
    Public Function CreateVirtualCredential(accessToken As String, siteId As Long, newCred As VirtualCredential, ByRef vCardId As Long, ByRef responseCode As Integer) As Boolean
        Try
            Dim wsUri As String = $"{API_ENDPOINT}/{"AddVirtualCardV2"}/"
            Dim qrHttp As New Chilkat.Http
            Dim newCredJson As New JObject()
            newCredJson.Add(New JProperty("ConfigurationId", newCred.ConfigurationId))
            newCredJson.Add(New JProperty("FirstName", newCred.FirstName))
            newCredJson.Add(New JProperty("LastName", newCred.LastName))
            newCredJson.Add(New JProperty("PhoneNumber", newCred.PhoneNumber))
            newCredJson.Add(New JProperty("PrivateorStidId", newCred.PrivateorStidId))
            newCredJson.Add(New JProperty("Email", newCred.Email))
            newCredJson.Add(New JProperty("siteId", siteId))
            newCredJson.Add(New JProperty("accessToken", accessToken))
            newCredJson.Add(New JProperty("Field1", newCred.Field1))
            newCredJson.Add(New JProperty("Field2", newCred.Field2))
            newCredJson.Add(New JProperty("Field3", newCred.Field3))
            newCredJson.Add(New JProperty("Field4", newCred.Field4))
            newCredJson.Add(New JProperty("Field5", newCred.Field5))
            newCredJson.Add(New JProperty("PhotoName", newCred.PhotoName))
            newCredJson.Add(New JProperty("CardLayoutName", newCred.CardLayoutName))

            Dim newCredJsonString As String = newCredJson.ToString

            ' When no response object comes back, reading StatusCode throws and the Catch sets -1
            ' and False, leaving responseCode as the caller passed it.
            Dim resp As Chilkat.HttpResponse = qrHttp.PostJson2(wsUri, "application/json; charset=utf-8", newCredJsonString)

            responseCode = resp.StatusCode

            If responseCode = HttpStatusCode.OK Then
                CreateVirtualCredential = True
                Dim respObj = JObject.Parse(resp.BodyStr)
                ' Long.Parse takes the JToken converted to a string, so a numeric or a quoted id
                ' in the reply both parse.
                vCardId = Long.Parse(respObj("VirtualCardId"))
            Else
                vCardId = -1
                CreateVirtualCredential = False
            End If


        Catch ex As Exception
            vCardId = -1
            CreateVirtualCredential = False
        End Try
    End Function

    ''' <summary>
    ''' Returns the status text "200" on success, the response body on any other status, and the
    ''' exception message with its stack otherwise; the caller tells these apart by content.
    ''' </summary>
    Public Function CreateVirtualCredential2(siteId As Long, newCred As VirtualCredential, ByRef vCardId As String, ByRef responseCode As Integer) As String
        CreateVirtualCredential2 = String.Empty
        Try
            Dim wsUri = String.Empty
            Dim jsonData As String
            Dim qrHttp As New Chilkat.Http
            Dim newCredJson As New JObject()
            newCredJson.Add(New JProperty("ConfigurationId", newCred.ConfigurationId))
            newCredJson.Add(New JProperty("FirstName", newCred.FirstName))
            newCredJson.Add(New JProperty("LastName", newCred.LastName))
            newCredJson.Add(New JProperty("PhoneNumber", newCred.PhoneNumber))
            newCredJson.Add(New JProperty("PrivateorStidId", newCred.PrivateorStidId))
            newCredJson.Add(New JProperty("Email", newCred.Email))
            newCredJson.Add(New JProperty("siteId", siteId))
            newCredJson.Add(New JProperty("Field1", newCred.Field1))
            newCredJson.Add(New JProperty("Field2", newCred.Field2))
            newCredJson.Add(New JProperty("Field3", newCred.Field3))
            newCredJson.Add(New JProperty("Field4", newCred.Field4))
            newCredJson.Add(New JProperty("Field5", newCred.Field5))
            newCredJson.Add(New JProperty("PhotoName", newCred.PhotoName))
            newCredJson.Add(New JProperty("CardLayoutName", newCred.CardLayoutName))

            ' The same choice runs through every method ending in 2: a non-empty AccessToken goes
            ' into the body and the request goes to API_ENDPOINT; otherwise BearerToken supplies
            ' the Authorization header and the request goes to OAUTH_API_ENDPOINT. Reading
            ' BearerToken can itself fetch a token.
            If Not String.IsNullOrEmpty(AccessToken) Then
                wsUri = $"{API_ENDPOINT}/{"AddVirtualCardV2"}/"
                newCredJson.Add(New JProperty("accessToken", AccessToken))
            Else
                qrHttp.AddQuickHeader("Authorization", BearerToken)
                wsUri = $"{OAUTH_API_ENDPOINT}/{"AddVirtualCardV2"}/"
            End If

            jsonData = newCredJson.ToString
            Dim resp As Chilkat.HttpResponse = qrHttp.PostJson2(wsUri, "application/json; charset=utf-8", jsonData)
            responseCode = resp.StatusCode
            If responseCode = HttpStatusCode.OK Then
                Dim respObj = JObject.Parse(resp.BodyStr)
                vCardId = CType(respObj("VirtualCardId"), String)
                CreateVirtualCredential2 = responseCode.ToString
            Else
                vCardId = ""
                CreateVirtualCredential2 = resp.BodyStr
            End If
        Catch ex As Exception
            vCardId = ""
            ' VB has no "\n" escape, so the text holds a backslash and the letter n between
            ' message and stack.
            CreateVirtualCredential2 = "Exception has occurred. message : " & ex.Message & "\n stack : " & ex.StackTrace
        End Try

    End Function


    ''' <summary>
    ''' Deletes the given ids with a DELETE carrying a JSON body: ids 5 and 9 become "ids":["5","9"]
    ''' next to siteId and accessToken. True only for HTTP 200; the reply body isn't read.
    ''' </summary>
    Public Function DeleteVirtualCredential(accessToken As String, siteId As Long, idsToDelete As List(Of Long)) As Boolean
        Try
            Dim jsonData As String
            Dim qrHttp As New Chilkat.Http
            Dim qrReq As New Chilkat.HttpRequest
            Dim qrJObj As New JObject
            Dim jsonItems As New JArray
            For Each i As Long In idsToDelete
                jsonItems.Add(New JValue(i.ToString))
            Next
            qrJObj("ids") = jsonItems
            qrJObj.Add(New JProperty("siteId", siteId))
            qrJObj.Add(New JProperty("accessToken", accessToken))

            jsonData = qrJObj.ToString
            ' An HttpRequest is built by hand here because the DELETE has to carry a body.
            qrReq.Path = $"{API_BASE_PATH}{"DeleteVirtualCardV1"}"
            qrReq.HttpVerb = "DELETE"
            qrReq.ContentType = "application/json; charset=utf-8"
            qrReq.LoadBodyFromString(jsonData, "utf-8")
            ' SynchronousRequest takes host, port and True for TLS separately, which is why
            ' API_BASE_PATH supplies the path.
            Dim resp As Chilkat.HttpResponse = qrHttp.SynchronousRequest(API_DOMAIN, API_PORT, True, qrReq)
            If resp.StatusCode = HttpStatusCode.OK Then
                DeleteVirtualCredential = True
            Else
                DeleteVirtualCredential = False
            End If
        Catch ex As Exception
            DeleteVirtualCredential = False
        End Try
    End Function

    ''' <summary>
    ''' Same DELETE as DeleteVirtualCredential, with the token choice of the methods ending in 2;
    ''' the bearer form goes to OAUTH_API_PORT on the same host.
    ''' </summary>
    Public Function DeleteVirtualCredential2(siteId As Long, idsToDelete As List(Of Long)) As Boolean
        Try
            Dim jsonData As String
            Dim qrHttp As New Chilkat.Http
            Dim qrReq As New Chilkat.HttpRequest
            Dim qrJObj As New JObject
            Dim jsonItems As New JArray
            For Each i As Long In idsToDelete
                jsonItems.Add(New JValue(i.ToString))
            Next
            qrJObj("ids") = jsonItems
            qrJObj.Add(New JProperty("siteId", siteId))
            qrReq.Path = $"{API_BASE_PATH}{"DeleteVirtualCardV1"}"
            qrReq.HttpVerb = "DELETE"
            qrReq.ContentType = "application/json; charset=utf-8"
            Dim resp As Chilkat.HttpResponse
            If Not String.IsNullOrEmpty(AccessToken) Then
                qrJObj.Add(New JProperty("accessToken", AccessToken))
                jsonData = qrJObj.ToString
                qrReq.LoadBodyFromString(jsonData, "utf-8")
                resp = qrHttp.SynchronousRequest(API_DOMAIN, API_PORT, True, qrReq)
            Else
                qrHttp.AddQuickHeader("Authorization", BearerToken)
                jsonData = qrJObj.ToString
                qrReq.LoadBodyFromString(jsonData, "utf-8")
                resp = qrHttp.SynchronousRequest(API_DOMAIN, OAUTH_API_PORT, True, qrReq)
            End If

            If resp.StatusCode = HttpStatusCode.OK Then
                DeleteVirtualCredential2 = True
            Else
                DeleteVirtualCredential2 = False
            End If
        Catch ex As Exception
            DeleteVirtualCredential2 = False
        End Try
    End Function

    ''' <summary>
    ''' POSTs the ids as strings with siteId and the token; success is HTTP 200 alone and the body
    ''' is not examined.
    ''' </summary>
    Public Function RevokeVirtualCredential(accessToken As String, siteId As Long, idsToRevoke As List(Of Long)) As Boolean
        Try
            Dim wsUri As String = $"{API_ENDPOINT}/{"RevokeVirtualCardV1"}/"
            Dim qrHttp As New Chilkat.Http
            Dim jsonRevokeObject As New JObject
            Dim jsonItems As New JArray
            For Each i As Long In idsToRevoke
                jsonItems.Add(New JValue(i.ToString))
            Next
            jsonRevokeObject("ids") = jsonItems
            jsonRevokeObject.Add(New JProperty("siteId", siteId))
            jsonRevokeObject.Add(New JProperty("accessToken", accessToken))
            Dim jsonString As String = jsonRevokeObject.ToString

            Dim resp As Chilkat.HttpResponse = qrHttp.PostJson2(wsUri, "application/json; charset=utf-8", jsonString)
            If resp.StatusCode = 200 Then
                RevokeVirtualCredential = True
            Else
                RevokeVirtualCredential = False
            End If
        Catch ex As Exception
            RevokeVirtualCredential = False
        End Try
    End Function

    ''' <summary>
    ''' Same revoke with the token choice shared by the methods ending in 2.
    ''' </summary>
    Public Function RevokeVirtualCredential2(siteId As Long, idsToRevoke As List(Of Long)) As Boolean
        Try
            Dim wsUri As String = String.Empty
            Dim qrHttp As New Chilkat.Http
            Dim jsonRevokeObject As New JObject
            Dim jsonItems As New JArray
            For Each i As Long In idsToRevoke
                jsonItems.Add(New JValue(i.ToString))
            Next
            jsonRevokeObject("ids") = jsonItems
            jsonRevokeObject.Add(New JProperty("siteId", siteId))
            If Not String.IsNullOrEmpty(AccessToken) Then
                wsUri = $"{API_ENDPOINT}/{"RevokeVirtualCardV1"}/"
                jsonRevokeObject.Add(New JProperty("accessToken", AccessToken))
            Else
                qrHttp.AddQuickHeader("Authorization", BearerToken)
                wsUri = $"{OAUTH_API_ENDPOINT}/{"RevokeVirtualCardV1"}/"
            End If

            Dim jsonString As String = jsonRevokeObject.ToString
            Dim resp As Chilkat.HttpResponse = qrHttp.PostJson2(wsUri, "application/json; charset=utf-8", jsonString)
            If resp.StatusCode = 200 Then
                RevokeVirtualCredential2 = True
            Else
                RevokeVirtualCredential2 = False
            End If
        Catch ex As Exception
            RevokeVirtualCredential2 = False
        End Try
    End Function

    ''' <summary>
    ''' POSTs the ids with siteId and token; the result is HTTP 200 alone. responseCode is set after
    ''' the result, so after an exception it keeps the caller's value.
    ''' </summary>
    Public Function SendVirtualCredential(accessToken As String, siteId As Long, idsToSend As List(Of Long), ByRef responseCode As Integer) As Boolean
        Try
            Dim wsUri As String = $"{API_ENDPOINT}/{"SendVirtualCardV1"}/"
            Dim qrHttp As New Chilkat.Http
            Dim jSendObject As New JObject
            Dim jsonItems As New JArray
            For Each i As Long In idsToSend
                jsonItems.Add(New JValue(i.ToString))
            Next
            jSendObject("ids") = jsonItems
            jSendObject.Add(New JProperty("siteId", siteId))
            jSendObject.Add(New JProperty("accessToken", accessToken))
            Dim jsonString As String = jSendObject.ToString

            Dim resp As Chilkat.HttpResponse = qrHttp.PostJson2(wsUri, "application/json; charset=utf-8", jsonString)
            SendVirtualCredential = (resp.StatusCode = HttpStatusCode.OK)
            responseCode = resp.StatusCode
        Catch ex As Exception
            SendVirtualCredential = False
        End Try
    End Function

    ''' <summary>
    ''' Same send with the token choice of the methods ending in 2; result and responseCode come
    ''' from the HTTP status only.
    ''' </summary>
    Public Function SendVirtualCredential2(siteId As Long, idsToSend As List(Of Long), ByRef responseCode As Integer) As Boolean
        Try
            Dim wsUri As String = String.Empty
            Dim qrHttp As New Chilkat.Http
            Dim jSendObject As New JObject
            Dim jsonItems As New JArray
            For Each i As Long In idsToSend
                jsonItems.Add(New JValue(i.ToString))
            Next
            jSendObject("ids") = jsonItems
            jSendObject.Add(New JProperty("siteId", siteId))
            If Not String.IsNullOrEmpty(AccessToken) Then
                wsUri = $"{API_ENDPOINT}/{"SendVirtualCardV1"}/"
                jSendObject.Add(New JProperty("accessToken", AccessToken))
            Else
                qrHttp.AddQuickHeader("Authorization", BearerToken)
                wsUri = $"{OAUTH_API_ENDPOINT}/{"SendVirtualCardV1"}/"
            End If

            Dim jsonString As String = jSendObject.ToString

            Dim resp As Chilkat.HttpResponse = qrHttp.PostJson2(wsUri, "application/json; charset=utf-8", jsonString)
            SendVirtualCredential2 = (resp.StatusCode = HttpStatusCode.OK)
            responseCode = resp.StatusCode
        Catch ex As Exception
            SendVirtualCredential2 = False
        End Try
    End Function

    ''' <summary>
    ''' GETs the credential list for a site. Any status other than 200, or a failure, returns an
    ''' empty list, and responseCode gets LastStatus in both cases. Token and site id go into the
    ''' query string as given, without escaping.
    ''' </summary>
    Public Function GetVirtualCredentialList(accessToken As String, siteId As Long, ByRef responseCode As Integer) As List(Of VirtualCredential)
        Dim virtualCredentialList As List(Of VirtualCredential) = New List(Of VirtualCredential)
        Dim vcListWsUri As String = $"{API_ENDPOINT}/{"GetVirtualCardListV2"}/?accessToken={accessToken}&SiteId={siteId}"
        Dim vcListHttpRequest As New Chilkat.Http
        Dim vcListJson As String
        Try

            vcListJson = vcListHttpRequest.QuickGetStr(vcListWsUri)

            If vcListHttpRequest.LastStatus = HttpStatusCode.OK Then
                ' Deserializes a JSON array of objects into VirtualCredential by matching property
                ' names.
                virtualCredentialList = JsonConvert.DeserializeObject(Of List(Of VirtualCredential))(vcListJson)
            End If
            responseCode = vcListHttpRequest.LastStatus

        Catch ex As Exception
            If Not IsNothing(vcListHttpRequest) Then
                responseCode = vcListHttpRequest.LastStatus
            End If
        End Try

        Return virtualCredentialList
    End Function

    ''' <summary>
    ''' GETs the site's reader configurations and returns them as ConfigurationId to
    ''' ConfigurationName pairs, in reply order; an empty list means a non-200 status or a failure.
    ''' </summary>
    Public Function GetReaderConfigurationList(accessToken As String, siteId As Long, ByRef responseCode As Integer) As List(Of KeyValuePair(Of String, String))
        Dim outputList As New List(Of KeyValuePair(Of String, String))
        Dim endpoint As String = $"{API_ENDPOINT}/{"GetReaderConfigurationListV1"}/?accessToken={accessToken}&SiteId={siteId}"
        Dim http As New Chilkat.Http
        Try
            Dim jsonData As String = http.QuickGetStr(endpoint)
            If http.LastStatus = HttpStatusCode.OK Then
                Dim configArray As JArray = JArray.Parse(jsonData)
                For Each obj As JToken In configArray.Children()
                    ' Each JToken field converts to String for the pair; a missing field gives
                    ' Nothing for that key or value.
                    Dim r As New KeyValuePair(Of String, String)(obj("ConfigurationId"), obj("ConfigurationName"))
                    outputList.Add(r)
                Next
            End If
            responseCode = http.LastStatus

        Catch ex As Exception
            If Not IsNothing(http) Then
                responseCode = http.LastStatus
            End If

        End Try

        Return outputList
    End Function

    ''' <summary>
    ''' Same as GetReaderConfigurationList, with the token choice of the methods ending in 2; on the
    ''' bearer path the query string carries only SiteId.
    ''' </summary>
    Public Function GetReaderConfigurationList2(siteId As Long, ByRef responseCode As Integer) As List(Of KeyValuePair(Of String, String))
        Dim outputList As New List(Of KeyValuePair(Of String, String))
        Dim endpoint As String = String.Empty
        Dim http As New Chilkat.Http
        If Not String.IsNullOrEmpty(AccessToken) Then
            endpoint = $"{API_ENDPOINT}/{"GetReaderConfigurationListV1"}/?accessToken={AccessToken}&SiteId={siteId}"
        Else
            http.AddQuickHeader("Authorization", BearerToken)
            endpoint = $"{OAUTH_API_ENDPOINT}/{"GetReaderConfigurationListV1"}/?SiteId={siteId}"
        End If

        Try
            Dim jsonData As String = http.QuickGetStr(endpoint)
            If http.LastStatus = HttpStatusCode.OK Then
                Dim configArray As JArray = JArray.Parse(jsonData)
                For Each obj As JToken In configArray.Children()
                    Dim r As New KeyValuePair(Of String, String)(obj("ConfigurationId"), obj("ConfigurationName"))
                    outputList.Add(r)
                Next
            End If
            responseCode = http.LastStatus

        Catch ex As Exception
            If Not IsNothing(http) Then
                responseCode = http.LastStatus
            End If

        End Try

        Return outputList
    End Function

    ''' <summary>
    ''' GETs one credential and returns it re-serialized as JSON, or Nothing when its
    ''' PrivateorStidId is empty or the call fails. The HTTP status is not checked before parsing;
    ''' responseCode gets LastStatus afterwards.
    ''' </summary>
    Public Function GetVirtualCredentialSingle(accessToken As String, siteId As Long, vCardId As Long, ByRef responseCode As Integer) As String
        Dim vcListWsUri As String = $"{API_ENDPOINT}/{"GetVirtualCardDetailV2"}/?accessToken={accessToken}&vcardId={vCardId}&siteId={siteId}"
        Dim virtualCredentialEntry As VirtualCredential
        Dim vcListJson As String
        Dim vcListHttpRequest As New Chilkat.Http
        Try

            vcListJson = vcListHttpRequest.QuickGetStr(vcListWsUri)

            virtualCredentialEntry = JsonConvert.DeserializeObject(Of VirtualCredential)(vcListJson)
            ' IIf evaluates both branches, so the entry is serialized even when Nothing is
            ' returned; a reply that deserializes to Nothing makes the property read throw and the
            ' Catch returns Nothing.
            GetVirtualCredentialSingle = CStr(IIf(String.IsNullOrEmpty(virtualCredentialEntry.PrivateorStidId), Nothing, JsonConvert.SerializeObject(virtualCredentialEntry).ToString))

            responseCode = vcListHttpRequest.LastStatus

        Catch ex As Exception
            If Not IsNothing(vcListHttpRequest) Then
                responseCode = vcListHttpRequest.LastStatus
            End If
            GetVirtualCredentialSingle = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same as GetVirtualCredentialSingle, with the token choice of the methods ending in 2.
    ''' </summary>
    Public Function GetVirtualCredentialSingle2(siteId As Long, vCardId As Long, ByRef responseCode As Integer) As String
        Dim virtualCredentialEntry As VirtualCredential
        Dim vcListWsUri As String = String.Empty
        Dim vcListJson As String
        Dim vcListHttpRequest As New Chilkat.Http
        If Not String.IsNullOrEmpty(AccessToken) Then
            vcListWsUri = $"{API_ENDPOINT}/{"GetVirtualCardDetailV2"}/?accessToken={AccessToken}&vcardId={vCardId}&siteId={siteId}"
        Else
            vcListHttpRequest.AddQuickHeader("Authorization", BearerToken)
            vcListWsUri = $"{OAUTH_API_ENDPOINT}/{"GetVirtualCardDetailV2"}/?vcardId={vCardId}&siteId={siteId}"
        End If
        Try

            vcListJson = vcListHttpRequest.QuickGetStr(vcListWsUri)
            virtualCredentialEntry = JsonConvert.DeserializeObject(Of VirtualCredential)(vcListJson)
            GetVirtualCredentialSingle2 = CStr(IIf(String.IsNullOrEmpty(virtualCredentialEntry.PrivateorStidId), Nothing, JsonConvert.SerializeObject(virtualCredentialEntry).ToString))

            responseCode = vcListHttpRequest.LastStatus
        Catch ex As Exception
            If Not IsNothing(vcListHttpRequest) Then
                responseCode = vcListHttpRequest.LastStatus
            End If
            GetVirtualCredentialSingle2 = Nothing
        End Try
    End Function

    ''' <summary>
    ''' GETs the sites the token can see as SiteId to SiteName pairs; no status is returned, so an
    ''' empty list stands for no sites, a non-200 status and a failure alike.
    ''' </summary>
    Public Function GetSiteList(accessToken As String) As List(Of KeyValuePair(Of String, String))
        Dim outputList As New List(Of KeyValuePair(Of String, String))
        Try
            Dim wsUri As String = $"{API_ENDPOINT}/{"GetSiteListV1"}/?accessToken={accessToken}"
            Dim http As New Chilkat.Http
            Dim jsonData As String = http.QuickGetStr(wsUri)

            If http.LastStatus = HttpStatusCode.OK Then
                Dim siteArray As JArray = JArray.Parse(jsonData)
                For Each obj As JToken In siteArray.Children()
                    Dim r As New KeyValuePair(Of String, String)(obj("SiteId"), obj("SiteName"))
                    outputList.Add(r)
                Next
            End If
        Catch ex As Exception

        End Try

        Return outputList
    End Function

    ''' <summary>
    ''' Same as GetSiteList, with the token choice of the methods ending in 2.
    ''' </summary>
    Public Function GetSiteList2() As List(Of KeyValuePair(Of String, String))
        Dim outputList As New List(Of KeyValuePair(Of String, String))
        Try
            Dim http As New Chilkat.Http
            Dim wsUri As String = String.Empty
            If Not String.IsNullOrEmpty(AccessToken) Then
                wsUri = $"{API_ENDPOINT}/{"GetSiteListV1"}/?accessToken={AccessToken}"
            Else
                http.AddQuickHeader("Authorization", BearerToken)
                wsUri = $"{OAUTH_API_ENDPOINT}/{"GetSiteListV1"}"
            End If

            Dim jsonData As String = http.QuickGetStr(wsUri)

            If http.LastStatus = HttpStatusCode.OK Then
                Dim siteArray As JArray = JArray.Parse(jsonData)
                For Each obj As JToken In siteArray.Children()
                    Dim r As New KeyValuePair(Of String, String)(obj("SiteId"), obj("SiteName"))
                    outputList.Add(r)
                Next
            End If
        Catch ex As Exception

        End Try

        Return outputList
    End Function

    ''' <summary>
    ''' Returns an array, which COM callers can take, of CardLayoutId and CardLayoutName pairs;
    ''' responseCode is set right after the GET, before parsing.
    ''' </summary>
    Public Function GetCardLayoutList(accessToken As String, siteId As Long, ByRef responseCode As Integer) As COMKeyValuePair()
        Dim outputList As New List(Of COMKeyValuePair)
        Dim vcListWsUri As String = $"{API_ENDPOINT}/{"GetCardLayoutListV2"}/?accessToken={accessToken}&SiteId={siteId}"
        Dim vcListHttpRequest As New Chilkat.Http
        Dim jsonData As String
        Try
            jsonData = vcListHttpRequest.QuickGetStr(vcListWsUri)
            responseCode = vcListHttpRequest.LastStatus
            If responseCode = HttpStatusCode.OK Then
                Dim layoutArray As JArray = JArray.Parse(jsonData)
                For Each obj As JToken In layoutArray.Children()
                    Dim o = New COMKeyValuePair
                    o.Key = obj("CardLayoutId")
                    o.Value = obj("CardLayoutName")
                    outputList.Add(o)
                Next
            End If
        Catch ex As Exception
        End Try
        Return outputList.ToArray
    End Function

    ''' <summary>
    ''' Same lookup as GetCardLayoutList, returned as one string of "id,name;" entries for COM
    ''' callers, such as "3,Staff;7,Visitor;"; an empty string means no layouts, a non-200 status or
    ''' a failure.
    ''' </summary>
    Public Function GetCardLayoutList2(siteId As Long, ByRef responseCode As Integer) As String
        Dim outputList As New List(Of COMKeyValuePair)
        Dim outputBuilder As New System.Text.StringBuilder
        Dim vcListWsUri As String = String.Empty
        Dim vcListHttpRequest As New Chilkat.Http
        Dim jsonData As String
        Try
            If Not String.IsNullOrEmpty(AccessToken) Then
                vcListWsUri = $"{API_ENDPOINT}/{"GetCardLayoutListV2"}/?accessToken={AccessToken}&SiteId={siteId}"
            Else
                vcListHttpRequest.AddQuickHeader("Authorization", BearerToken)
                vcListWsUri = $"{OAUTH_API_ENDPOINT}/{"GetCardLayoutListV2"}/?SiteId={siteId}"
            End If

            jsonData = vcListHttpRequest.QuickGetStr(vcListWsUri)
            responseCode = vcListHttpRequest.LastStatus
            If responseCode = HttpStatusCode.OK Then
                Dim layoutArray As JArray = JArray.Parse(jsonData)
                For Each obj As JToken In layoutArray.Children()
                    outputBuilder.Append($"{obj("CardLayoutId")},{obj("CardLayoutName")};")
                Next
            End If

        Catch ex As Exception
        End Try

        Return outputBuilder.ToString
    End Function

    ''' <summary>
    ''' Multipart POST of one file with accessToken and siteId as form fields; imageName is the form
    ''' field name for the file. True needs HTTP 200 and a body StatusCode of 85, and responseCode
    ''' returns the body's code, not the HTTP status.
    ''' </summary>
    Public Function UploadPhoto(accessToken As String, siteId As Long, imageName As String, path As String, ByRef responseCode As Integer) As Boolean
        Try
            Dim qrHttp As New Chilkat.Http
            Dim qrReq As New Chilkat.HttpRequest
            qrReq.Path = $"{API_BASE_PATH}{"UploadPhotosV2"}"
            qrReq.HttpVerb = "POST"
            qrReq.ContentType = "multipart/form-data"
            qrReq.AddParam("accessToken", accessToken)
            qrReq.AddParam("siteId", siteId)
            qrReq.AddFileForUpload(imageName, path)
            Dim resp As Chilkat.HttpResponse = qrHttp.SynchronousRequest(API_DOMAIN, API_PORT, True, qrReq)
            ' The body is parsed before the HTTP status is checked, so a non-JSON reply throws and
            ' gives False with responseCode unchanged.
            Dim respObj = JObject.Parse(resp.BodyStr)
            responseCode = CType(respObj("responseMessage")(0)("StatusCode"), Integer)
            If resp.StatusCode = HttpStatusCode.OK And responseCode = 85 Then
                UploadPhoto = True
            Else
                UploadPhoto = False
            End If
        Catch ex As Exception
            UploadPhoto = False
        End Try
    End Function

    ''' <summary>
    ''' Same upload as UploadPhoto, with the token choice of the methods ending in 2: the token
    ''' becomes a form field, or the bearer header is added and the request goes to OAUTH_API_PORT.
    ''' </summary>
    Public Function UploadPhoto2(siteId As Long, imageName As String, path As String, ByRef responseCode As Integer) As Boolean
        Try
            Dim qrHttp As New Chilkat.Http
            Dim qrReq As New Chilkat.HttpRequest
            qrReq.Path = $"{API_BASE_PATH}{"UploadPhotosV2"}"
            qrReq.HttpVerb = "POST"
            qrReq.ContentType = "multipart/form-data"
            qrReq.AddParam("siteId", siteId)
            qrReq.AddFileForUpload(imageName, path)
            Dim resp As Chilkat.HttpResponse
            If Not String.IsNullOrEmpty(AccessToken) Then
                qrReq.AddParam("accessToken", AccessToken)
                resp = qrHttp.SynchronousRequest(API_DOMAIN, API_PORT, True, qrReq)
            Else
                qrHttp.AddQuickHeader("Authorization", BearerToken)
                resp = qrHttp.SynchronousRequest(API_DOMAIN, OAUTH_API_PORT, True, qrReq)
            End If

            Dim respObj = JObject.Parse(resp.BodyStr)
            responseCode = CType(respObj("responseMessage")(0)("StatusCode"), Integer)
            If resp.StatusCode = HttpStatusCode.OK And responseCode = 85 Then
                UploadPhoto2 = True
            Else
                UploadPhoto2 = False
            End If
        Catch ex As Exception
            UploadPhoto2 = False
        End Try
    End Function

    Public Function ImportVirtualCredentials(accessToken As String, siteId As Long, fileName As String, path As String) As String
        Dim outputBuilder As New System.Text.StringBuilder
        Try
            Dim qrHttp As New Chilkat.Http
            Dim qrReq As New Chilkat.HttpRequest
            qrReq.Path = $"{API_BASE_PATH}{"ImportVirtualCardV2"}"
            qrReq.HttpVerb = "POST"
            qrReq.ContentType = "multipart/form-data"
            qrReq.AddParam("accessToken", accessToken)
            qrReq.AddParam("siteId", siteId)
            qrReq.AddFileForUpload(fileName, path)
            Dim resp As Chilkat.HttpResponse = qrHttp.SynchronousRequest(API_DOMAIN, API_PORT, True, qrReq)
            Dim respObj = JObject.Parse(resp.BodyStr)

            For Each row As JToken In respObj("responseMessage").Children()
                Dim email As String = row("Email")
                Dim statusCode As Integer = CInt(row("StatusCode"))

                outputBuilder.Append($"{email}:{CStr(statusCode = 39)}:{statusCode}|")
            Next

            ImportVirtualCredentials = outputBuilder.ToString
        Catch ex As Exception
            ImportVirtualCredentials = outputBuilder.ToString
        End Try
    End Function

    ''' <summary>
    ''' Returns the list reply as raw JSON text for COM callers, with responseCode set to the HTTP
    ''' status; the body is returned whatever that status is.
    ''' </summary>
    Public Function GetVirtualCredentialList2(siteId As Long, ByRef responseCode As Integer) As String
        Dim virtualCredentialList As List(Of VirtualCredential) = New List(Of VirtualCredential)
        Dim vcListWsUri As String = String.Empty
        Dim vcListJson As String
        Dim vcListHttpRequest As New Chilkat.Http
        If Not String.IsNullOrEmpty(AccessToken) Then
            vcListWsUri = $"{API_ENDPOINT}/{"GetVirtualCardListV2"}/?accessToken={AccessToken}&SiteId={siteId}"
        Else
            vcListHttpRequest.AddQuickHeader("Authorization", BearerToken)
            vcListWsUri = $"{OAUTH_API_ENDPOINT}/{"GetVirtualCardListV2"}/?SiteId={siteId}"
        End If

        Try

            vcListJson = vcListHttpRequest.QuickGetStr(vcListWsUri)
            responseCode = vcListHttpRequest.LastStatus

        Catch ex As Exception
            If Not IsNothing(vcListHttpRequest) Then
                responseCode = vcListHttpRequest.LastStatus
            End If

        End Try

        Return vcListJson
    End Function

    ''' <summary>
    ''' Deletes a single id, sent as a one-element string array; True needs HTTP 200 and a body
    ''' StatusCode of 25, and responseCode returns that body code.
    ''' </summary>
    Public Function DeleteVirtualCredentialCOM(accessToken As String, siteId As Long, idsToDelete As Long, ByRef responseCode As Integer) As Boolean
        Try
            Dim jsonData As String
            Dim qrHttp As New Chilkat.Http
            Dim qrReq As New Chilkat.HttpRequest
            Dim qrJObj As New JObject
            Dim jsonItems As New JArray
            jsonItems.Add(New JValue(idsToDelete.ToString))
            qrJObj("ids") = jsonItems
            qrJObj.Add(New JProperty("siteId", siteId))
            qrJObj.Add(New JProperty("accessToken", accessToken))

            jsonData = qrJObj.ToString
            qrReq.Path = $"{API_BASE_PATH}{"DeleteVirtualCardV1"}"
            qrReq.HttpVerb = "DELETE"
            qrReq.ContentType = "application/json; charset=utf-8"
            qrReq.LoadBodyFromString(jsonData, "utf-8")
            Dim resp As Chilkat.HttpResponse = qrHttp.SynchronousRequest(API_DOMAIN, API_PORT, True, qrReq)
            qrJObj = JObject.Parse(resp.BodyStr)
            responseCode = CType(qrJObj("responseMessage")(0)("StatusCode"), Integer)
            If resp.StatusCode = HttpStatusCode.OK And responseCode = 25 Then
                DeleteVirtualCredentialCOM = True
            Else
                DeleteVirtualCredentialCOM = False
            End If
        Catch ex As Exception
            DeleteVirtualCredentialCOM = False
        End Try
    End Function

    ''' <summary>
    ''' Single-id delete with the token choice of the methods ending in 2; the bearer header is set
    ''' on the request object itself for this SynchronousRequest.
    ''' </summary>
    Public Function DeleteVirtualCredentialCOM2(siteId As Long, idsToDelete As Long, ByRef responseCode As Integer) As Boolean
        Try
            Dim jsonData As String
            Dim qrHttp As New Chilkat.Http
            Dim qrReq As New Chilkat.HttpRequest
            Dim qrJObj As New JObject
            Dim jsonItems As New JArray
            jsonItems.Add(New JValue(idsToDelete.ToString))
            qrJObj("ids") = jsonItems
            qrJObj.Add(New JProperty("siteId", siteId))
            qrReq.Path = $"{API_BASE_PATH}{"DeleteVirtualCardV1"}"
            qrReq.HttpVerb = "DELETE"
            qrReq.ContentType = "application/json; charset=utf-8"
            Dim resp As Chilkat.HttpResponse
            If Not String.IsNullOrEmpty(AccessToken) Then
                qrJObj.Add(New JProperty("accessToken", AccessToken))
                jsonData = qrJObj.ToString
                qrReq.LoadBodyFromString(jsonData, "utf-8")
                resp = qrHttp.SynchronousRequest(API_DOMAIN, API_PORT, True, qrReq)
            Else
                qrReq.AddHeader("Authorization", BearerToken)
                jsonData = qrJObj.ToString
                qrReq.LoadBodyFromString(jsonData, "utf-8")
                resp = qrHttp.SynchronousRequest(API_DOMAIN, OAUTH_API_PORT, True, qrReq)
            End If

            qrJObj = JObject.Parse(resp.BodyStr)
            responseCode = CType(qrJObj("responseMessage")(0)("StatusCode"), Integer)
            If resp.StatusCode = HttpStatusCode.OK And responseCode = 25 Then
                DeleteVirtualCredentialCOM2 = True
            Else
                DeleteVirtualCredentialCOM2 = False
            End If
        Catch ex As Exception
            DeleteVirtualCredentialCOM2 = False
        End Try
    End Function

    ''' <summary>
    ''' Revokes a single id; True needs HTTP 200 and a body StatusCode of 1, with responseCode
    ''' holding the body code.
    ''' </summary>
    Public Function RevokeVirtualCredentialCOM(accessToken As String, siteId As Long, idsToRevoke As Long, ByRef responseCode As Integer) As Boolean
        Try
            Dim wsUri As String = $"{API_ENDPOINT}/{"RevokeVirtualCardV1"}/"
            Dim qrHttp As New Chilkat.Http
            Dim jsonRevokeObject As New JObject
            Dim jsonItems As New JArray
            jsonItems.Add(New JValue(idsToRevoke.ToString))
            jsonRevokeObject("ids") = jsonItems
            jsonRevokeObject.Add(New JProperty("siteId", siteId))
            jsonRevokeObject.Add(New JProperty("accessToken", accessToken))
            Dim jsonString As String = jsonRevokeObject.ToString

            Dim resp As Chilkat.HttpResponse = qrHttp.PostJson2(wsUri, "application/json; charset=utf-8", jsonString)
            jsonRevokeObject = JObject.Parse(resp.BodyStr)
            responseCode = CType(jsonRevokeObject("responseMessage")(0)("StatusCode"), Integer)
            If resp.StatusCode = 200 And responseCode = 1 Then
                RevokeVirtualCredentialCOM = True
            Else
                RevokeVirtualCredentialCOM = False
            End If
        Catch ex As Exception
            RevokeVirtualCredentialCOM = False
        End Try
    End Function

    ''' <summary>
    ''' Single-id revoke with the token choice of the methods ending in 2 and the same success test.
    ''' </summary>
    Public Function RevokeVirtualCredentialCOM2(siteId As Long, idsToRevoke As Long, ByRef responseCode As Integer) As Boolean
        Try
            Dim wsUri As String
            Dim qrHttp As New Chilkat.Http
            Dim jsonRevokeObject As New JObject
            Dim jsonItems As New JArray
            jsonItems.Add(New JValue(idsToRevoke.ToString))
            jsonRevokeObject("ids") = jsonItems
            jsonRevokeObject.Add(New JProperty("siteId", siteId))
            If Not String.IsNullOrEmpty(AccessToken) Then
                wsUri = $"{API_ENDPOINT}/{"RevokeVirtualCardV1"}/"
                jsonRevokeObject.Add(New JProperty("accessToken", AccessToken))
            Else
                qrHttp.AddQuickHeader("Authorization", BearerToken)
                wsUri = $"{OAUTH_API_ENDPOINT}/{"RevokeVirtualCardV1"}/"
            End If

            Dim jsonString As String = jsonRevokeObject.ToString
            Dim resp As Chilkat.HttpResponse = qrHttp.PostJson2(wsUri, "application/json; charset=utf-8", jsonString)
            jsonRevokeObject = JObject.Parse(resp.BodyStr)
            responseCode = CType(jsonRevokeObject("responseMessage")(0)("StatusCode"), Integer)
            If resp.StatusCode = 200 And responseCode = 1 Then
                RevokeVirtualCredentialCOM2 = True
            Else
                RevokeVirtualCredentialCOM2 = False
            End If
        Catch ex As Exception
            RevokeVirtualCredentialCOM2 = False
        End Try
    End Function

    ''' <summary>
    ''' Sends a single id; success is judged only by the body StatusCode 20, whatever the HTTP
    ''' status, and responseCode is -1 after an exception.
    ''' </summary>
    Public Function SendVirtualCredentialCOM(accessToken As String, siteId As Long, idsToSend As Long, ByRef responseCode As Integer) As Boolean
        Try
            Dim wsUri As String = $"{API_ENDPOINT}/{"SendVirtualCardV1"}/"
            Dim qrHttp As New Chilkat.Http
            Dim jSendObject As New JObject
            Dim jsonItems As New JArray
            ' The id goes in as a JSON number, e.g. [42], unlike the string ids of the other
            ' requests.
            jsonItems.Add(New JValue(idsToSend))
            jSendObject("ids") = jsonItems
            jSendObject.Add(New JProperty("siteId", siteId))
            jSendObject.Add(New JProperty("accessToken", accessToken))
            Dim jsonString As String = jSendObject.ToString
            Dim resp As Chilkat.HttpResponse = qrHttp.PostJson2(wsUri, "application/json; charset=utf-8", jsonString)
            jSendObject = JObject.Parse(resp.BodyStr)
            responseCode = CType(jSendObject("responseMessage")(0)("StatusCode"), Integer)
            SendVirtualCredentialCOM = responseCode = 20
        Catch ex As Exception
            responseCode = -1
            SendVirtualCredentialCOM = False
        End Try
    End Function

    ''' <summary>
    ''' Single-id send with the token choice of the methods ending in 2; same body-code test and the
    ''' same -1 on an exception.
    ''' </summary>
    Public Function SendVirtualCredentialCOM2(siteId As Long, idsToSend As Long, ByRef responseCode As Integer) As Boolean
        Try
            Dim wsUri As String = String.Empty
            Dim qrHttp As New Chilkat.Http
            Dim jSendObject As New JObject
            Dim jsonItems As New JArray
            jsonItems.Add(New JValue(idsToSend))
            jSendObject("ids") = jsonItems
            jSendObject.Add(New JProperty("siteId", siteId))
            If Not String.IsNullOrEmpty(AccessToken) Then
                wsUri = $"{API_ENDPOINT}/{"SendVirtualCardV1"}/"
                jSendObject.Add(New JProperty("accessToken", AccessToken))
            Else
                qrHttp.AddQuickHeader("Authorization", BearerToken)
                wsUri = $"{OAUTH_API_ENDPOINT}/{"SendVirtualCardV1"}/"
            End If

            Dim jsonString As String = jSendObject.ToString
            Dim resp As Chilkat.HttpResponse = qrHttp.PostJson2(wsUri, "application/json; charset=utf-8", jsonString)
            jSendObject = JObject.Parse(resp.BodyStr)
            responseCode = CType(jSendObject("responseMessage")(0)("StatusCode"), Integer)
            SendVirtualCredentialCOM2 = responseCode = 20
        Catch ex As Exception
            responseCode = -1
            SendVirtualCredentialCOM2 = False
        End Try
    End Function

    Public Function GetVirtualCredentialListCOM(accessToken As String, siteId As Long, ByRef responseCode As Integer) As VirtualCredential()
        ' The list is copied into an array so COM callers can take it; responseCode passes
        ' straight through.
        GetVirtualCredentialListCOM = GetVirtualCredentialList(accessToken, siteId, responseCode).ToArray
    End Function

    Public Function GetVirtualCredentialListCOM2(siteId As Long, ByRef responseCode As Integer) As String
        ' Passes the raw JSON string and responseCode through unchanged.
        GetVirtualCredentialListCOM2 = GetVirtualCredentialList2(siteId, responseCode)
    End Function

    ''' <summary>
    ''' Copies each configuration pair into a COMKeyValuePair so the result can cross COM as an
    ''' array.
    ''' </summary>
    Public Function GetReaderConfigurationListCOM(accessToken As String, siteId As Long, ByRef responseCode As Integer) As COMKeyValuePair()
        Dim outputList As New List(Of COMKeyValuePair)
        Dim t = GetReaderConfigurationList(accessToken, siteId, responseCode)
        For Each o In t
            Dim comPair As New COMKeyValuePair
            comPair.Key = o.Key
            comPair.Value = o.Value
            outputList.Add(comPair)
        Next

        Return outputList.ToArray
    End Function

    ''' <summary>
    ''' Flattens the configuration pairs into "id,name;" entries, such as "1,Front;2,Back;".
    ''' </summary>
    Public Function GetReaderConfigurationListCOM2(siteId As Long, ByRef responseCode As Integer) As String
        Dim outputList As New List(Of COMKeyValuePair)
        Dim sb As New System.Text.StringBuilder
        Dim t = GetReaderConfigurationList2(siteId, responseCode)
        For Each o In t
            sb.Append($"{o.Key},{o.Value};")
        Next

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies each site pair into a COMKeyValuePair array for COM callers; no status is reported.
    ''' </summary>
    Public Function GetSiteListCOM(accessToken As String) As COMKeyValuePair()
        Dim outputList As New List(Of COMKeyValuePair)
        Dim t = GetSiteList(accessToken)
        For Each o In t
            Dim comPair As New COMKeyValuePair
            comPair.Key = o.Key
            comPair.Value = o.Value
            outputList.Add(comPair)
        Next

        Return outputList.ToArray
    End Function

    ''' <summary>
    ''' Flattens the site pairs into "id,name;" entries.
    ''' </summary>
    Public Function GetSiteListCOM2() As String
        Dim sb As New System.Text.StringBuilder
        Dim t = GetSiteList2()
        For Each o In t
            sb.Append($"{o.Key},{o.Value};")
        Next

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Returns the "credits" value of the reply on HTTP 200, 0 for any other status, and -1 after
    ''' an exception such as an unparsable body.
    ''' </summary>
    Public Function GetRemainingCredential() As Integer
        GetRemainingCredential = 0
        Dim endpoint As String = String.Empty
        Dim http As New Chilkat.Http
        If Not String.IsNullOrEmpty(AccessToken) Then
            endpoint = $"{API_ENDPOINT}/{"GetReservedCreditsV2"}/?accessToken={AccessToken}"
        Else
            http.AddQuickHeader("Authorization", BearerToken)
            endpoint = $"{OAUTH_API_ENDPOINT}/{"GetReservedCreditsV2"}/"
        End If
        Dim respJson As String
        Try
            respJson = http.QuickGetStr(endpoint)
            If http.LastStatus = HttpStatusCode.OK Then
                Dim respJObj As JObject = JObject.Parse(respJson)
                GetRemainingCredential = CInt(respJObj("credits"))
            End If
        Catch ex As Exception
            If Not IsNothing(http) Then
                GetRemainingCredential = -1
            End If
        End Try

        GetRemainingCredential = GetRemainingCredential
    End Function

    ''' <summary>
    ''' Maps a display name to its system zone Id, matching the exact text; with no match First
    ''' throws and "" is returned.
    ''' </summary>
    Public Function TimeZoneName(ByVal tzn As String) As String

        'EG = "Eastern Standard Time"

        Dim result As String = System.String.Empty
        Try
            Dim foundTimeZone = TimeZoneInfo.GetSystemTimeZones().First(Function(z) z.DisplayName = tzn)
            result = foundTimeZone.Id
        Catch ex As Exception

        End Try


        Return result
    End Function

    Public Function CurrentTimeZone() As String
        Dim result As String = String.Empty

        Try
            ' Discards the cached local zone so a change made to the system zone after startup is
            ' reported.
            TimeZoneInfo.ClearCachedData()
            Dim tz = TimeZoneInfo.Local
            result = tz.DisplayName

        Catch ex As Exception

        End Try


        Return result
    End Function

    ''' <summary>
    ''' GETs url and returns the body as text; a failure gives "", and the HTTP status is not
    ''' checked.
    ''' </summary>
    Public Function Read_URL(url As String) As String

        Dim result As String = String.Empty
        Try
            Dim req As New Chilkat.Http
            Dim jsonText As String = req.QuickGetStr(url)
            result = jsonText
        Catch ex As Exception

        End Try

        Return result
    End Function

    ''' <summary>
    ''' Writes one INI value; any error jumps to L0 and resumes at Exit Sub, and the API's failure
    ''' result is ignored, so errors are silent.
    ''' </summary>
    Public Sub Write_Info(filename As String, Appname As String, fld As String, dta As String)
        On Error GoTo L0
        Call WritePrivateProfileString(Appname, fld, dta, filename)
        Exit Sub
L0:
        Resume Next
    End Sub

    ''' <summary>
    ''' Writes the front-side objects of a layout JSON into INI sections "S1Object0", "S1Object1"
    ''' and so on, in array order. Under Resume Next a failing statement is skipped: a missing
    ''' "left" leaves l at 0 and writing goes on.
    ''' </summary>
    Public Sub Save_IDB(filename As String, jsonText As String)
        On Error Resume Next

        Dim jsonObj As JObject = JObject.Parse(jsonText)
        Dim frontHeight = Double.Parse(jsonObj("front")("height").ToString())
        Dim frontWidth = Double.Parse(jsonObj("front")("width").ToString())
        ' The mag entries and the index and dataLink fields become empty strings when absent.
        Dim frontMag1 As String = If(Not jsonObj("front")("mag1") Is Nothing, jsonObj("front")("mag1").ToString(), String.Empty)
        Dim frontMag2 As String = If(Not jsonObj("front")("mag2") Is Nothing, jsonObj("front")("mag2").ToString(), String.Empty)
        Dim frontMag3 As String = If(Not jsonObj("front")("mag3") Is Nothing, jsonObj("front")("mag3").ToString(), String.Empty)
        Dim frontObjects = CType(jsonObj("front")("objects"), JArray)
        Dim idx = 0
        For Each front In frontObjects
            Dim currentFrontObject As JObject = CType(front, JObject)
            Dim n As String = currentFrontObject("name").ToString()
            Dim t As String = currentFrontObject("type").ToString()
            Dim l As Double = Double.Parse(currentFrontObject("left").ToString())
            Dim t1 As Double = Double.Parse(currentFrontObject("top").ToString())
            Dim w As Double = Double.Parse(currentFrontObject("width").ToString())
            Dim h As Double = Double.Parse(currentFrontObject("height").ToString())
            Dim a As Double = Double.Parse(currentFrontObject("angle").ToString())
            Dim fillColor As String = currentFrontObject("fill").ToString()
            Dim o As Double = Double.Parse(currentFrontObject("opacity").ToString())
            Dim bgcolor As String = currentFrontObject("backgroundColor").ToString()
            Dim idx2 = If(Not currentFrontObject("index") Is Nothing, currentFrontObject("index").ToString(), String.Empty)
            Dim datalink = If(Not currentFrontObject("dataLink") Is Nothing, currentFrontObject("dataLink").ToString(), String.Empty)
            Dim fontFamily As String = If(currentFrontObject("fontFamily") Is Nothing, String.Empty, currentFrontObject("fontFamily").ToString())
            ' FontBold becomes "true" only for a fontStyle of "bold" in any letter case; FontSize
            ' is "12" when the object has none.
            Dim fontBold As String = "false"
            Dim fsize As String = If(currentFrontObject("fontSize") Is Nothing, "12", currentFrontObject("fontSize").ToString())
            Dim caption As String = If(currentFrontObject("text") Is Nothing, String.Empty, currentFrontObject("text").ToString())
            If Not currentFrontObject("fontStyle") Is Nothing Then
                fontBold = If(currentFrontObject("fontStyle").ToString().Equals("bold", StringComparison.InvariantCultureIgnoreCase), "true", "false")
            End If
            ' The section number follows array position and is also written as the Index key.
            Dim fname As String = "S1Object" & idx
            Write_Info(filename, fname, "Type", t)
            Write_Info(filename, fname, "Caption", caption)
            Write_Info(filename, fname, "Width", CStr(w) & "")
            Write_Info(filename, fname, "Height", CStr(h) & "")
            Write_Info(filename, fname, "Left", CStr(l) & "")
            Write_Info(filename, fname, "Top", CStr(t1) & "")
            Write_Info(filename, fname, "BackColor", bgcolor & "")
            Write_Info(filename, fname, "ForeColor", fillColor & "")
            ' The opacity value is written under the Backstyle key, so an opacity of 0.5 becomes
            ' "0.5".
            Write_Info(filename, fname, "Backstyle", CStr(o) & "")
            Write_Info(filename, fname, "Fontname", fontFamily)
            Write_Info(filename, fname, "FontSize", fsize)
            Write_Info(filename, fname, "FontBold", fontBold)
            Write_Info(filename, fname, "Index", CStr(idx) & "")
            Write_Info(filename, fname, "Tag", n)
            idx += 1
        Next

        ' The back side is read with the same fields; there an absent fontSize is Nothing and
        ' fontBold is a Boolean.
        idx = 0
        Dim backHeight = Double.Parse(jsonObj("back")("height").ToString())
        Dim backWidth = Double.Parse(jsonObj("back")("width").ToString())
        Dim backObjects = CType(jsonObj("back")("objects"), JArray)
        For Each back In backObjects
            Dim currentBackObject As JObject = CType(back, JObject)
            Dim n As String = currentBackObject("name").ToString()
            Dim t As String = currentBackObject("type").ToString()
            Dim l As Double = Double.Parse(currentBackObject("left").ToString())
            Dim t1 As Double = Double.Parse(currentBackObject("top").ToString())
            Dim w As Double = Double.Parse(currentBackObject("width").ToString())
            Dim h As Double = Double.Parse(currentBackObject("height").ToString())
            Dim a As Double = Double.Parse(currentBackObject("angle").ToString())
            Dim fillColor As String = currentBackObject("fill").ToString()
            Dim o As Double = Double.Parse(currentBackObject("opacity").ToString())
            Dim bgcolor As String = currentBackObject("backgroundColor").ToString()
            Dim idx2 = If(Not currentBackObject("index") Is Nothing, currentBackObject("index").ToString(), String.Empty)
            Dim datalink = If(Not currentBackObject("dataLink") Is Nothing, currentBackObject("dataLink").ToString(), String.Empty)
            Dim fontFamily As String = If(Not currentBackObject("fontFamily") Is Nothing, currentBackObject("fontFamily").ToString(), String.Empty)
            Dim fsize As String = If(Not currentBackObject("fontSize") Is Nothing, currentBackObject("fontSize").ToString(), Nothing)
            Dim caption As String = If(Not currentBackObject("text") Is Nothing, currentBackObject("text").ToString(), String.Empty)
            Dim fontBold As Boolean = False
            If Not currentBackObject("fontStyle") Is Nothing Then
                fontBold = currentBackObject("fontStyle").ToString().Equals("bold", StringComparison.InvariantCultureIgnoreCase)
            End If
            Dim fname As String = "S1Object" & idx
            idx += 1
        Next
    End Sub

    ''' <summary>
    ''' Joins the display names of all system zones with "|", leaving out any name containing "old"
    ''' in any letter case.
    ''' </summary>
    Public Function TimeZoneList() As String

        Dim result As New List(Of String)
        Dim sane As New List(Of String)


        For Each tz As TimeZoneInfo In TimeZoneInfo.GetSystemTimeZones()
            Try
                If tz.DisplayName.IndexOf("old", StringComparison.InvariantCultureIgnoreCase) < 0 Then
                    result.Add(tz.DisplayName)
                End If
            Catch ex As Exception

            End Try

        Next

        Return String.Join("|", result)
    End Function
    Public Function LastWindowsUpdate() As String
        ' COM automatic-update object; its last successful installation date comes back as an
        ' Object.
        Dim automaticUpdateSession = New WUApiLib.AutomaticUpdates()
        Dim ScanDate As Date?
        ScanDate = Nothing

        ' The value is used only when it is a Date, and then marked as local time; otherwise the
        ' empty Nullable's ToString gives "".
        If TypeOf (automaticUpdateSession.Results.LastInstallationSuccessDate) Is Date Then
            ScanDate = New Date(Convert.ToDateTime(automaticUpdateSession.Results.LastInstallationSuccessDate).Ticks, DateTimeKind.Local)
        End If

        Return ScanDate.ToString

    End Function

    ''' <summary>
    ''' Kerberos LDAP bind to the domain with signing and sealing; if the bind fails, the same name
    ''' and password are checked against the local machine accounts, so either a domain or a local
    ''' account passes.
    ''' </summary>
    Public Function ValidateCredentials(domain As String, username As String, password As String) As Boolean
        Dim success = True
        Dim credential As New NetworkCredential(username, password, domain)
        Dim identifier As LdapDirectoryIdentifier = New LdapDirectoryIdentifier(domain)
        Using ldapSession As New LdapConnection(identifier, credential, AuthType.Kerberos)

            With ldapSession.SessionOptions
                .Sealing = True
                .Signing = True
            End With

            Try
                ' Bind throws both for wrong credentials and for an unreachable server, and both
                ' count as failure here.
                ldapSession.Bind()
            Catch ex As Exception
                success = False
            End Try
        End Using

        If success Then
            Return success
        Else
            Try
                Using pc As PrincipalContext = New PrincipalContext(ContextType.Machine)
                    success = pc.ValidateCredentials(username, password)
                End Using
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                Console.WriteLine(ex.StackTrace)
                success = False
            End Try
            Return success
        End If
    End Function

    ''' <summary>
    ''' The same signed and sealed Kerberos bind as ValidateCredentials, with no fallback to local
    ''' accounts.
    ''' </summary>
    Public Function DomainValidateCredentials(domain As String, username As String, password As String) As Boolean
        Dim success = True
        Dim credential = New NetworkCredential(username, password, domain)
        Dim identifier = New LdapDirectoryIdentifier(domain)
        Using ldapSession = New LdapConnection(identifier, credential, AuthType.Kerberos)

            With ldapSession.SessionOptions
                .Sealing = True
                .Signing = True
            End With

            Try
                ldapSession.Bind()
            Catch ex As Exception
                success = False
            End Try
        End Using

        Return success
    End Function

    ''' <summary>
    ''' Checks only the local machine accounts; any exception is printed and gives False.
    ''' </summary>
    Public Function LocalhostCredentials(username As String, password As String) As Boolean

        Try
            Using pc = New PrincipalContext(ContextType.Machine)
                Return pc.ValidateCredentials(username, password)
            End Using
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Console.WriteLine(ex.StackTrace)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns recording JSON for a camera address whose first two dot-separated parts are driver
    ''' and controller: "3.12.4" gives caddy "3.12", driverId 3 and controllerId 12. A cached client
    ''' is reused; otherwise one is built from the database and cached. Any failure returns "".
    ''' </summary>
    Public Function GetRecordedCameraInfo(cameraAddress As String, dateTimeAsEpoc As String, duration As Integer) As String

        Dim jsonresult As String = String.Empty
        Try

            Dim si = cameraAddress.Split("."c)
            Dim caddy = $"{si(0)}.{si(1)}"
            Dim driverId = Integer.Parse(si(0))
            Dim controllerId = Integer.Parse(si(1))

            ' A time that isn't a whole number throws here, and the Catch returns "".
            Dim epochint = Long.Parse(dateTimeAsEpoc)

            ' If Controller is in memory We don't generate a new connection - if it's not we make one.

            If VideoControllers.Exists(Function(x) x.ControllerId = controllerId) Then
                ' On a cache hit the client must match both controller id and driver id, although
                ' Exists above checks controller id alone.
                jsonresult = VideoControllers.First(Function(x) x.ControllerId = controllerId And x.DriverId = driverId).GetRecordedJson(cameraAddress, CType(dateTimeAsEpoc, Long), duration)
            Else
                ' Connection, command and adapter all come from the shared factory and are
                ' disposed by the nested Using blocks.
                Using conn As DbConnection = DbFactory.CreateConnection
                    Using dbComm As DbCommand = DbFactory.CreateCommand
                        Using d As DbDataAdapter = DbFactory.CreateDataAdapter
                            conn.ConnectionString = LibFunctions.DBConnString

                            dbComm.Connection = conn
                            dbComm.CommandTimeout = 20
                            conn.Open()

                            ' Matches the controller row whose address is "driver.controller" and
                            ' joins channels where controller_address, cast to an integer, equals
                            ' Channel; only the first row is used.
                            dbComm.CommandText = $"SELECT * FROM controllers c LEFT JOIN channels ON c.driver_id = channels.driver_id AND cast(c.controller_address AS INT) = channels.Channel WHERE c.address = '{caddy}'"

                            Dim dt As New DataTable
                            d.SelectCommand = dbComm

                            d.Fill(dt)
                            Dim newVideoController As Video.BaseWebVms = Nothing
                            If dt.Rows.Count > 0 Then
                                ' Select Case Insert the new controller into the list appropriately.
                                Dim model As String = Convert.ToString(dt.Rows(0)("model"))
                                ' Leading "~" characters are trimmed before the stored password
                                ' passes through xKeyShow; the user name comes from card_format1
                                ' and the server host from ec_1_name.
                                Dim fPassword As String = Convert.ToString(dt.Rows(0)("password"))
                                Dim password As String = Convert.ToString(fPassword).TrimStart("~"c)
                                Dim hashedPassword As String = IS2Lib.xKeyShow(password, "IMY")
                                Dim username As String = Convert.ToString(dt.Rows(0)("card_format1"))
                                Dim serverAddress As String = Convert.ToString(dt.Rows(0)("ec_1_name"))

                                ' The lowercased model picks the client class and port: arcules
                                ' 443, vast 3443, vortex 443, wisenet 7001. Any other model
                                ' creates nothing and the method returns "".
                                Select Case model.ToLower
                                    Case "arcules"
                                        Dim nVmsInstance As New Video.Arcules With {.DriverId = driverId, .ControllerId = controllerId, .Password = hashedPassword, .Username = username, .ServerPort = 443, .ServerAddress = serverAddress}
                                        ' Adding to the shared cache lets later calls for this
                                        ' controller skip the database.
                                        VideoControllers.Add(nVmsInstance)
                                        newVideoController = nVmsInstance

                                    Case "vast"
                                        Dim nVmsInstance As New Video.VivotekVast With {.DriverId = driverId, .ControllerId = controllerId, .Password = hashedPassword, .Username = username, .ServerPort = 3443, .ServerAddress = serverAddress}
                                        VideoControllers.Add(nVmsInstance)
                                        newVideoController = nVmsInstance

                                    Case "vortex"
                                        Dim nVmsInstance As New Video.VivotekCloud With {.DriverId = driverId, .ControllerId = controllerId, .Password = hashedPassword, .Username = username, .ServerPort = 443, .ServerAddress = serverAddress}
                                        VideoControllers.Add(nVmsInstance)
                                        newVideoController = nVmsInstance

                                    Case "wisenet"
                                        Dim nVmsInstance As New Video.HanwhaWisenet With {.DriverId = driverId, .ControllerId = controllerId, .Password = hashedPassword, .Username = username, .ServerPort = 7001, .ServerAddress = serverAddress}
                                        VideoControllers.Add(nVmsInstance)
                                        newVideoController = nVmsInstance
                                End Select

                            End If

                            If Not IsNothing(newVideoController) Then
                                jsonresult = newVideoController.GetRecordedJson(cameraAddress, epochint, duration)
                            End If


                        End Using
                    End Using
                End Using

            End If
        Catch ex As Exception

        End Try

        Return jsonresult
    End Function

    Public Sub PtzCommand(cameraAddress As String, direction As String)
        Try
            ' Finds or creates the client through CheckVideoController, then passes the direction
            ' on; unknown cameras and failures are ignored.
            Dim newController As Video.BaseWebVms = CType(CheckVideoController(cameraAddress), Video.BaseWebVms)
            If Not IsNothing(newController) Then
                newController.PtzCommand(cameraAddress, direction)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub PtzPreset(cameraAddress As String, presetId As String)
        Try
            ' Same lookup as PtzCommand, then moves the camera to the given preset.
            Dim newController As Video.BaseWebVms = CType(CheckVideoController(cameraAddress), Video.BaseWebVms)
            If Not IsNothing(newController) Then
                newController.PtzPreset(cameraAddress, presetId)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Shared lookup for PtzCommand, PtzPreset, RefreshLiveCamera and GetPresetList: cache first,
    ''' otherwise the controllers query and model switch also used by GetRecordedCameraInfo.
    ''' Declared without a return type, so it returns Object, which callers convert. Nothing means
    ''' no row, an unknown model or a failure.
    ''' </summary>
    Protected Function CheckVideoController(cameraAddress As String)
        Dim retval As Video.BaseWebVms = Nothing
        Try
            Dim si = cameraAddress.Split("."c)
            Dim caddy = $"{si(0)}.{si(1)}"
            Dim controllerId = Integer.Parse(si(1))
            Dim driverId As Integer = Integer.Parse(si(0))
            ' Unlike GetRecordedCameraInfo, a cache hit here is decided by controller id alone.
            If VideoControllers.Exists(Function(x) x.ControllerId = controllerId) Then
                retval = VideoControllers.First(Function(x) x.ControllerId = controllerId)
            Else
                Using conn As DbConnection = DbFactory.CreateConnection
                    Using dbComm As DbCommand = DbFactory.CreateCommand
                        Using d As DbDataAdapter = DbFactory.CreateDataAdapter
                            conn.ConnectionString = LibFunctions.DBConnString

                            dbComm.Connection = conn
                            dbComm.CommandTimeout = 20
                            conn.Open()

                            dbComm.CommandText = $"SELECT * FROM controllers c LEFT JOIN channels ON c.driver_id = channels.driver_id AND cast(c.controller_address AS INT) = channels.Channel WHERE c.address = '{caddy}'"

                            Dim dt As New DataTable
                            d.SelectCommand = dbComm

                            d.Fill(dt)
                            If dt.Rows.Count > 0 Then

                                ' Select Case Insert the new controller into the list appropriately.
                                Dim model As String = Convert.ToString(dt.Rows(0)("model"))
                                Dim fPassword As String = Convert.ToString(dt.Rows(0)("password"))
                                Dim password As String = Convert.ToString(fPassword).TrimStart("~"c)
                                Dim hashedPassword As String = IS2Lib.xKeyShow(password, "IMY")
                                Dim username As String = Convert.ToString(dt.Rows(0)("card_format1"))
                                Dim serverAddress As String = Convert.ToString(dt.Rows(0)("ec_1_name"))

                                Select Case model.ToLower
                                    Case "arcules"
                                        Dim nVmsInstance As New Video.Arcules With {.DriverId = driverId, .ControllerId = controllerId, .Password = hashedPassword, .Username = username, .ServerPort = 443, .ServerAddress = serverAddress}
                                        VideoControllers.Add(nVmsInstance)
                                        retval = nVmsInstance

                                    Case "vast"
                                        Dim nVmsInstance As New Video.VivotekVast With {.DriverId = driverId, .ControllerId = controllerId, .Password = hashedPassword, .Username = username, .ServerPort = 3443, .ServerAddress = serverAddress}
                                        VideoControllers.Add(nVmsInstance)
                                        retval = nVmsInstance

                                    Case "vortex"
                                        Dim nVmsInstance As New Video.VivotekCloud With {.DriverId = driverId, .ControllerId = controllerId, .Password = hashedPassword, .Username = username, .ServerPort = 443, .ServerAddress = serverAddress}
                                        VideoControllers.Add(nVmsInstance)
                                        retval = nVmsInstance

                                    Case "wisenet"
                                        Dim nVmsInstance As New Video.HanwhaWisenet With {.DriverId = driverId, .ControllerId = controllerId, .Password = hashedPassword, .Username = username, .ServerPort = 7001, .ServerAddress = serverAddress}
                                        VideoControllers.Add(nVmsInstance)
                                        retval = nVmsInstance

                                End Select

                            End If


                        End Using
                    End Using
                End Using
            End If
        Catch ex As Exception
            Dim errorText As String = ex.Message & vbNewLine & ex.StackTrace

        End Try

        Return retval
    End Function

    ''' <summary>
    ''' Returns live-view JSON through the same cache-or-database path as GetRecordedCameraInfo,
    ''' with GetLiveJson in place of GetRecordedJson; "" on any failure or unknown model.
    ''' </summary>
    Public Function GetLiveCameraInfo(cameraAddress As String) As String

        Dim jsonresult As String = String.Empty
        Try

            Dim si = cameraAddress.Split("."c)
            Dim caddy = $"{si(0)}.{si(1)}"
            Dim controllerId = Integer.Parse(si(1))
            Dim driverId As Integer = Integer.Parse(si(0))
            ' A cache hit here needs only the controller id.
            If VideoControllers.Exists(Function(x) x.ControllerId = controllerId) Then
                jsonresult = VideoControllers.First(Function(x) x.ControllerId = controllerId).GetLiveJson(cameraAddress)
            Else
                Using conn As DbConnection = DbFactory.CreateConnection
                    Using dbComm As DbCommand = DbFactory.CreateCommand
                        Using d As DbDataAdapter = DbFactory.CreateDataAdapter
                            conn.ConnectionString = LibFunctions.DBConnString

                            dbComm.Connection = conn
                            dbComm.CommandTimeout = 20
                            conn.Open()

                            dbComm.CommandText = $"SELECT * FROM controllers c LEFT JOIN channels ON c.driver_id = channels.driver_id AND cast(c.controller_address AS INT) = channels.Channel WHERE c.address = '{caddy}'"

                            Dim dt As New DataTable
                            d.SelectCommand = dbComm

                            d.Fill(dt)
                            Dim newVideoController As Video.BaseWebVms = Nothing
                            If dt.Rows.Count > 0 Then
                                ' Select Case Insert the new controller into the list appropriately.

                                Dim model As String = Convert.ToString(dt.Rows(0)("model"))
                                Dim fPassword As String = Convert.ToString(dt.Rows(0)("password"))
                                Dim password As String = Convert.ToString(fPassword).TrimStart("~"c)
                                Dim hashedPassword As String = IS2Lib.xKeyShow(password, "IMY")
                                Dim username As String = Convert.ToString(dt.Rows(0)("card_format1"))
                                Dim serverAddress As String = Convert.ToString(dt.Rows(0)("ec_1_name"))

                                Select Case model.ToLower
                                    Case "arcules"
                                        Dim nVmsInstance As New Video.Arcules With {.DriverId = driverId, .ControllerId = controllerId, .Password = hashedPassword, .Username = username, .ServerPort = 443, .ServerAddress = serverAddress}
                                        VideoControllers.Add(nVmsInstance)
                                        newVideoController = nVmsInstance

                                    Case "vast"
                                        Dim nVmsInstance As New Video.VivotekVast With {.DriverId = driverId, .ControllerId = controllerId, .Password = hashedPassword, .Username = username, .ServerPort = 3443, .ServerAddress = serverAddress}
                                        VideoControllers.Add(nVmsInstance)
                                        newVideoController = nVmsInstance

                                    Case "vortex"
                                        Dim nVmsInstance As New Video.VivotekCloud With {.DriverId = driverId, .ControllerId = controllerId, .Password = hashedPassword, .Username = username, .ServerPort = 443, .ServerAddress = serverAddress}
                                        VideoControllers.Add(nVmsInstance)
                                        newVideoController = nVmsInstance

                                    Case "wisenet"
                                        Dim nVmsInstance As New Video.HanwhaWisenet With {.DriverId = driverId, .ControllerId = controllerId, .Password = hashedPassword, .Username = username, .ServerPort = 7001, .ServerAddress = serverAddress}
                                        VideoControllers.Add(nVmsInstance)
                                        newVideoController = nVmsInstance
                                End Select

                            End If

                            If Not IsNothing(newVideoController) Then
                                jsonresult = newVideoController.GetLiveJson(cameraAddress)
                            End If


                        End Using
                    End Using
                End Using


            End If

        Catch ex As Exception
            Dim errorText As String = ex.Message & vbNewLine & ex.StackTrace
        End Try

        Return jsonresult
    End Function

    Public Function RefreshLiveCamera(cameraAddress As String) As String
        Dim retVal As String = String.Empty
        Try
            ' Shared lookup, then the client's RefreshUrl for this camera; errors are printed and
            ' give "".
            Dim newController As Video.BaseWebVms = CheckVideoController(cameraAddress)

            If Not IsNothing(newController) Then
                retVal = newController.RefreshUrl(cameraAddress)
            End If

        Catch ex As Exception
            Console.WriteLine(ex.Message & vbNewLine & ex.StackTrace)
        End Try
        Return retVal
    End Function
    Public Function GetPresetList(cameraAddress As String) As String
        Dim jsonresult As String = String.Empty

        Try

            ' Shared lookup, then the client's preset list for this camera; errors are printed and
            ' give "".
            Dim newController As Video.BaseWebVms = CheckVideoController(cameraAddress)

            If Not IsNothing(newController) Then
                jsonresult = newController.GetPresetList(cameraAddress)
            End If


        Catch ex As Exception
            Console.WriteLine(ex.Message & vbNewLine & ex.StackTrace)
        End Try
        Return jsonresult
    End Function

    ''' <summary>
    ''' Plain-HTTP GET of the camera's login path with the user name and password set on the Chilkat
    ''' object; the body is returned on 200 and "" otherwise.
    ''' </summary>
    Public Function GetVivotekSessionId(baseUrl As String, username As String, password As String) As String

        Dim result As String = String.Empty
        Try
            Dim loginurl As String = $"http://{baseUrl}/fcgi-bin/system.login"
            Dim loginhttp As New Chilkat.Http With {.Login = username, .Password = password}
            Dim logindata As String = loginhttp.QuickGetStr(loginurl)
            If loginhttp.LastStatus = HttpStatusCode.OK Then
                result = logindata
            End If
        Catch ex As Exception
            Return result
        End Try

        Return result
    End Function
    Public Sub SetupDoordeckTimers()
        ' The timer exists only if the account was valid at construction; it first fires after
        ' 5000 ms, and the Infinite period makes it fire once until re-armed.
        If (DoorDeckAccount.HasValidDoordeck) Then
            DoordeckTimer = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf ImportDoorDeckCallback), Nothing, 5000, System.Threading.Timeout.Infinite)
        End If
    End Sub

    Public Sub ImportDoorDeckCallback()
        Try
            Console.WriteLine($"Running Automated DoorDeck User Import @ {DateTime.Now}")
            ' Credentials are refreshed before every import so the fetch uses current account
            ' data.
            DoorDeckAccount.UpdateCredentials()
            DoorDeckAccount.RetrieveUsersFromDoordeck()
            Console.WriteLine($"Completed Automated DoorDeck User Import @ {DateTime.Now}")
        Catch ex As Exception
        Finally
            ' Finally re-arms the timer even after a failure; the next import starts 300000 ms
            ' after this one ends, so runs never overlap.
            DoordeckTimer.Change(DOOR_DECK_TIMER_SYNC_INTERVAL, System.Threading.Timeout.Infinite)
        End Try
    End Sub


    Public Sub AsyncImportDoorDeck()
        ' Starts the import on a pool thread and returns at once; errors are swallowed inside the
        ' called method, so callers learn nothing of the outcome.
        Task.Factory.StartNew(Sub() ImportUsersFromDoordeck())
    End Sub

    Public Sub AsyncDoorDeck()
        ' Fire-and-forget access-level sync on a pool thread.
        Task.Factory.StartNew(Sub() SyncDoorDeck())
    End Sub


    Public Sub AsyncDoorDeckUser(recordId As String)
        ' Fire-and-forget sync of one personnel record; recordId is captured by the lambda.
        Task.Factory.StartNew(Sub() SyncDoorDeckSingle(recordId))
    End Sub

    Public Sub AsyncDoorDeckDelete(email As String)
        ' Fire-and-forget removal of the user with this email.
        Task.Factory.StartNew(Sub() SyncDoorDeckDelete(email))
    End Sub

    ''' <summary>
    ''' Same import as the timer callback, without re-arming any timer; all errors are swallowed.
    ''' </summary>
    Protected Sub ImportUsersFromDoordeck()
        Try

            Console.WriteLine($"Running DoorDeck User Import @ {DateTime.Now}")
            DoorDeckAccount.UpdateCredentials()
            DoorDeckAccount.RetrieveUsersFromDoordeck()

            Console.WriteLine($"Completed DoorDeck User Import @ {DateTime.Now}")

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes credentials, then syncs access levels; errors are swallowed.
    ''' </summary>
    Protected Sub SyncDoorDeck()
        Try
            Console.WriteLine($"Running DoorDeck Sync @ {DateTime.Now}")
            DoorDeckAccount.UpdateCredentials()
            DoorDeckAccount.SyncAccessLevels()
            Console.WriteLine($"Completed DoorDeck Sync @ {DateTime.Now}")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Refreshes credentials, then deletes the user by email; errors are swallowed.
    ''' </summary>
    Protected Sub SyncDoorDeckDelete(email As String)
        Try
            Console.WriteLine($"Running DoorDeck Delete of email {email} @ {DateTime.Now}")
            DoorDeckAccount.UpdateCredentials()
            DoorDeckAccount.DeleteUser(email)
            Console.WriteLine($"Completed DoorDeck Delete of email {email} @ {DateTime.Now}")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Refreshes credentials, then syncs the one personnel record; errors are swallowed.
    ''' </summary>
    Protected Sub SyncDoorDeckSingle(recordId As String)
        Try
            Console.WriteLine($"Running DoorDeck Sync for Personnel {recordId} @ {DateTime.Now}")
            DoorDeckAccount.UpdateCredentials()
            DoorDeckAccount.SingleUser(recordId)

            Console.WriteLine($"Completed DoorDeck Sync for Personnel {recordId} @ {DateTime.Now}")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Lists every identity page by page, then deletes each one found. Returns 1 once both loops
    ''' finish without an exception and 0 otherwise; the status of each delete is not checked.
    ''' </summary>
    Public Function SafrDeleteDraroNexIdentities() As Integer
        Dim result = 0
        Try
            Dim pageCounter As Integer = 0
            Dim safrUnityPersonIds As New List(Of String)
            Dim finished = False
            Dim sHttp As New Chilkat.Http
            While (Not finished)
                ' Page n asks for 100 people starting at n * 100, in ascending order, so the third
                ' page (pageCounter 2) starts at index 200.
                Dim safrDeleteUrl = If(IsSafrLocalServer,
              $"https://{SafrServer}:{SafrCOVIEndpoint}/rootpeople?start-index={pageCounter * SAFR_PAGE_SIZE}&count={SAFR_PAGE_SIZE}&sort-order=ascending",
              $"https://{SafrCoviCloudServer}/rootpeople/?start-index={pageCounter * SAFR_PAGE_SIZE}&count={SAFR_PAGE_SIZE}&sort-order=ascending")
                sHttp.SetRequestHeader("X-RPC-AUTHORIZATION", SafrAuth)
                sHttp.SetRequestHeader("X-RPC-DIRECTORY", "main")
                Dim identitiesJson As JObject = JObject.Parse(sHttp.QuickGetStr(safrDeleteUrl))
                Dim pageCount = CType(identitiesJson("personCollectionResponse")("countReturned"), Integer)
                Dim pageTotal = CType(identitiesJson("personCollectionResponse")("startIndex"), Integer)
                Dim totalExpected = CType(identitiesJson("personCollectionResponse")("totalCount"), Integer)

                ' The root person id is preferred over the person id; an entry with neither is
                ' skipped.
                Dim identityListObject As JToken = identitiesJson("people")
                For Each id In identityListObject.Children()
                    Dim safrPerson As String = CType(id("personId"), String)
                    Dim safrRootPerson As String = CType(id("rootPersonId"), String)

                    If Not String.IsNullOrEmpty(safrRootPerson) Then
                        safrUnityPersonIds.Add(safrRootPerson)
                    ElseIf Not String.IsNullOrEmpty(safrPerson) Then
                        safrUnityPersonIds.Add(safrPerson)
                    End If
                Next
                ' Paging stops when the returned start plus the returned count reaches the total:
                ' 200 + 50 >= 250 ends a 250-person listing on its third page.
                If pageTotal + pageCount >= totalExpected Then
                    finished = True
                End If
                pageCounter += 1
            End While


            ' Deleting starts only after every page is collected, so removals don't shift the
            ' start indexes of pages still to be read.
            For Each safrId As String In safrUnityPersonIds
                Dim safrDeleteEndpoint = If(IsSafrLocalServer,
              $"https://{SafrServer}:{SafrCOVIEndpoint}/people/{safrId}",
              $"https://{SafrCoviCloudServer}/people/{safrId}")
                ' Headers are set again before each request on the reused Http object.
                sHttp.SetRequestHeader("X-RPC-AUTHORIZATION", SafrAuth)
                sHttp.SetRequestHeader("X-RPC-DIRECTORY", "main")
                sHttp.QuickDeleteStr(safrDeleteEndpoint)
            Next
            result = 1
        Catch ex As Exception

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Deletes any identity already stored under recordId, enrolls the photo as a new person, and
    ''' then PUTs the card data onto that person. Returns "" on success, and also for HTTP 401,
    ''' which has an empty Case; other outcomes give a message.
    ''' </summary>
    Public Function SafrCreateOrUpdateIdentity(imagePath As String, recordId As String, firstName As String, lastName As String, cardNumber As String, facilityCode As String, Optional cardFormat As String = "RFID-ISO14443-A-56-Bit") As String
        Dim result = String.Empty
        Try
            ' The identity is only deleted to be created again from the photo, so without one it stays.
            If Not System.IO.File.Exists(imagePath) Then Return "Bad Photo. Try a new photo"
            ' The lookup-and-delete runs first so enrollment creates a fresh person; its 0 or 1
            ' result is not checked.
            SafrDeleteIdentity(recordId)
            Dim safrPersonId As String = String.Empty
            Dim safrRootPersonId As String = String.Empty

            Dim safrEndpointUrl As String = If(IsSafrLocalServer,
          $"https://{SafrServer}:{SafrCOVIEndpoint}/people/external/{recordId}",
          $"https://{SafrCoviCloudServer}/people/external/{recordId}")
            Dim sHttp = New Chilkat.Http

            If System.IO.File.Exists(imagePath) Then
                ' Names go in headers as Base64 of their UTF-8 bytes, so "Ann" is sent as "QW5u".
                Dim encodedFirstName As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(firstName))
                Dim encodedLastName As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(lastName))

                safrEndpointUrl = If(IsSafrLocalServer,
            $"https://{SafrServer}:{SafrCOVIEndpoint}/people?insert=true",
            $"https://{SafrCoviCloudServer}/people?insert=true")

                ' A fresh Http object, so no header from an earlier request carries over.
                sHttp = New Chilkat.Http
                sHttp.SetRequestHeader("X-RPC-AUTHORIZATION", SafrAuth)
                sHttp.SetRequestHeader("X-RPC-DIRECTORY", "main")
                sHttp.SetRequestHeader("X-RPC-EXTERNAL-ID", recordId)
                sHttp.SetRequestHeader("X-RPC-PERSON-FIRST-NAME-BASE64", encodedFirstName)
                sHttp.SetRequestHeader("X-RPC-PERSON-LAST-NAME-BASE64", encodedLastName)
                sHttp.SetRequestHeader("X-RPC-ACCESS-CLEARANCE", "Unlimited")
                sHttp.SetRequestHeader("Accept", "application/json;charset=UTF-8")

                Dim imageBytes As Byte() = Nothing
                Dim photo As Image = Image.FromFile(imagePath)
                Dim imageType = String.Empty

                ' The MIME type follows the decoded format; any format other than JPEG, PNG or GIF
                ' is posted with an empty type.
                If (System.Drawing.Imaging.ImageFormat.Jpeg.Equals(photo.RawFormat)) Then
                    imageType = "image/jpeg"
                ElseIf (System.Drawing.Imaging.ImageFormat.Png.Equals(photo.RawFormat)) Then
                    imageType = "image/png"
                ElseIf (System.Drawing.Imaging.ImageFormat.Gif.Equals(photo.RawFormat)) Then
                    imageType = "image/gif"
                End If

                Using ms As New IO.MemoryStream
                    ' The image is re-encoded in its own format into memory to get the bytes for
                    ' the POST.
                    photo.Save(ms, photo.RawFormat)
                    imageBytes = ms.ToArray()
                End Using

                Dim safrResponseString As String = sHttp.PostBinary(safrEndpointUrl, imageBytes, imageType, False, False)
                Select Case sHttp.LastStatus
                    Case 401
                    Case 201
                        Console.WriteLine($"Response from SAFR : {safrResponseString}")

                        Dim safrJsonResponse As JObject = JObject.Parse(safrResponseString)
                        ' Only the first identified face is read; a reply without faces throws,
                        ' and the Catch leaves result "".
                        Dim safrRoot As JToken = safrJsonResponse("identifiedFaces")(0)("rootPersonId")
                        Dim safrPerson As JToken = safrJsonResponse("identifiedFaces")(0)("personId")

                        If (safrRoot IsNot Nothing) Then
                            safrRootPersonId = safrRoot.ToString()
                        End If

                        If (safrPerson IsNot Nothing) Then
                            safrPersonId = safrPerson.ToString()
                        Else
                            result = "Bad Photo. Try a new photo"
                        End If
                    Case 403
                        result = "Not authorized. check username/password"
                    Case 429
                        result = "Try again later"
                    Case 500
                        result = "Could not detect face"
                    Case 503
                        result = "Server error"
                    Case Else
                        result = $"Error : HTTP Code {sHttp.LastStatus}"
                End Select
            End If

            ' The second request runs only when enrollment returned a person id; it PUTs the card
            ' fields and sets rootPersonId to that same id.
            If Not String.IsNullOrEmpty(safrPersonId) Then
                safrEndpointUrl = If(IsSafrLocalServer,
            $"https://{SafrServer}:{SafrCOVIEndpoint}/people/{safrPersonId}",
            $"https://{SafrCoviCloudServer}/people/{safrPersonId}")

                sHttp = New Chilkat.Http
                sHttp.SetRequestHeader("X-RPC-AUTHORIZATION", SafrAuth)
                sHttp.SetRequestHeader("X-RPC-DIRECTORY", "main")
                Dim https As New JObject()
                https.Add(New JProperty("rootPersonId", safrPersonId))
                https.Add(New JProperty("accessCardId", cardNumber))
                https.Add(New JProperty("accessFacilityId", facilityCode))
                https.Add(New JProperty("accessCardFormat", cardFormat))
                https.Add(New JProperty("accessOrigin", "DraroNex"))
                https.Add(New JProperty("accessClearance", "Unlimited"))

                sHttp.PutText(safrEndpointUrl, https.ToString(), "UTF-8", "application/json", False, False)
            End If
        Catch ex As Exception
            Console.WriteLine($"ERROR  {ex.Message} \n {ex.StackTrace}")
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Looks up an identity already stored under recordId and updates it, or inserts a new one,
    ''' with the photo; then PUTs the card data. Unlike the first version nothing is deleted, and
    ''' the default card format is the 32-bit one.
    ''' </summary>
    Public Function SafrCreateOrUpdateIdentity2(imagePath As String, recordId As String, firstName As String, lastName As String, cardNumber As String, facilityCode As String, Optional cardFormat As String = "RFID-ISO14443-A-32-Bit") As String
        Dim result = String.Empty
        Try

            Dim safrEndpointUrl = If(IsSafrLocalServer,
          $"https://{SafrServer}:{SafrCOVIEndpoint}/people/external/{recordId}",
          $"https://{SafrCoviCloudServer}/people/external/{recordId}")

            Dim safrPersonId As String = String.Empty
            Dim safrRootPersonId As String = String.Empty
            Dim sHttp = New Chilkat.Http
            sHttp.SetRequestHeader("X-RPC-AUTHORIZATION", SafrAuth)
            sHttp.SetRequestHeader("X-RPC-DIRECTORY", "main")
            sHttp.SetRequestHeader("Accept", "application/json;charset=UTF-8")
            Dim existingJson = sHttp.QuickGetStr(safrEndpointUrl)
            ' A non-empty lookup reply must hold a people array; if it is empty, indexing throws
            ' and the method returns "" without uploading.
            If Not String.IsNullOrEmpty(existingJson) Then
                Dim parsedJson As JObject = JObject.Parse(existingJson)
                safrPersonId = CType(parsedJson("people")(0)("personId"), String)
                Dim idr As JToken = parsedJson("people")(0)("rootPersonId")
                Dim existingRootId As String = CStr(IIf(idr Is Nothing, safrPersonId, idr))
            End If

            If System.IO.File.Exists(imagePath) Then
                Dim encodedFirstName As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(firstName))
                Dim encodedLastName As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(lastName))


                ' With an existing person the photo goes to an update of that id, such as
                ' "people?insert=false&update=true&update-person-id=p1"; without one it is
                ' inserted.
                safrEndpointUrl = If(IsSafrLocalServer,
            If(String.IsNullOrEmpty(safrPersonId),
               $"https://{SafrServer}:{SafrCOVIEndpoint}/people?insert=true",
               $"https://{SafrServer}:{SafrCOVIEndpoint}/people?insert=false&update=true&update-person-id={safrPersonId}"),
            If(String.IsNullOrEmpty(safrPersonId),
               $"https://{SafrCoviCloudServer}/people?insert=true",
               $"https://{SafrCoviCloudServer}/people?insert=false&update=true&update-person-id={safrPersonId}"))


                sHttp = New Chilkat.Http
                sHttp.SetRequestHeader("X-RPC-AUTHORIZATION", SafrAuth)
                sHttp.SetRequestHeader("X-RPC-DIRECTORY", "main")
                sHttp.SetRequestHeader("X-RPC-EXTERNAL-ID", recordId)
                sHttp.SetRequestHeader("X-RPC-PERSON-FIRST-NAME-BASE64", encodedFirstName)
                sHttp.SetRequestHeader("X-RPC-PERSON-LAST-NAME-BASE64", encodedLastName)
                sHttp.SetRequestHeader("X-RPC-ACCESS-CLEARANCE", "Unlimited")
                sHttp.SetRequestHeader("Accept", "application/json;charset=UTF-8")

                Dim imageBytes As Byte() = Nothing
                Dim photo As Image = Image.FromFile(imagePath)
                Dim imageType = String.Empty

                If (System.Drawing.Imaging.ImageFormat.Jpeg.Equals(photo.RawFormat)) Then
                    imageType = "image/jpeg"
                ElseIf (System.Drawing.Imaging.ImageFormat.Png.Equals(photo.RawFormat)) Then
                    imageType = "image/png"
                ElseIf (System.Drawing.Imaging.ImageFormat.Gif.Equals(photo.RawFormat)) Then
                    imageType = "image/gif"
                End If

                Using ms As New IO.MemoryStream
                    photo.Save(ms, photo.RawFormat)
                    imageBytes = ms.ToArray()
                End Using

                Dim safrResponseString As String = sHttp.PostBinary(safrEndpointUrl, imageBytes, imageType, False, False)
                Select Case sHttp.LastStatus
                    Case 401
                    Case 201

                        Console.WriteLine($"Response from SAFR : {safrResponseString}")
                        Dim safrJsonResponse As JObject = JObject.Parse(safrResponseString)
                        Dim safrRoot As JToken = safrJsonResponse("identifiedFaces")(0)("rootPersonId")
                        Dim safrPerson As JToken = safrJsonResponse("identifiedFaces")(0)("personId")

                        If (safrRoot IsNot Nothing) Then
                            safrRoot.ToString()
                        End If

                        If (safrPerson IsNot Nothing) Then
                            safrPersonId = safrPerson.ToString()
                        Else
                            result = "Bad Photo. Try a new photo"
                        End If
                    Case 403
                        result = "Not authorized. check username/password"
                    Case 429
                        result = "Try again later"
                    Case 500
                        result = "Could not detect face"
                    Case 503
                        result = "Server error"
                    Case Else
                        result = $"Error : HTTP Code {sHttp.LastStatus}"
                End Select
            End If

            ' With no photo file, an identity found by the lookup still gets its card fields
            ' updated.
            If Not String.IsNullOrEmpty(safrPersonId) Then
                safrEndpointUrl = If(IsSafrLocalServer,
            $"https://{SafrServer}:{SafrCOVIEndpoint}/people/{safrPersonId}",
            $"https://{SafrCoviCloudServer}/people/{safrPersonId}")

                sHttp = New Chilkat.Http
                sHttp.SetRequestHeader("X-RPC-AUTHORIZATION", SafrAuth)
                sHttp.SetRequestHeader("X-RPC-DIRECTORY", "main")
                Dim https As New JObject()
                https.Add(New JProperty("rootPersonId", safrPersonId))
                https.Add(New JProperty("accessCardId", cardNumber))
                https.Add(New JProperty("accessFacilityId", facilityCode))
                https.Add(New JProperty("accessCardFormat", cardFormat))
                https.Add(New JProperty("accessOrigin", "DraroNex"))
                https.Add(New JProperty("accessClearance", "Unlimited"))

                sHttp.PutText(safrEndpointUrl, https.ToString(), "UTF-8", "application/json", False, False)
            End If
        Catch ex As Exception
            Console.WriteLine($"ERROR  {ex.Message} \n {ex.StackTrace}")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Finds the person stored under recordId, then deletes it by its person id; returns 1 only for
    ''' a 204 reply and 0 otherwise.
    ''' </summary>
    Public Function SafrDeleteIdentity(recordId As String) As Integer
        Dim safrEndpointUrl = If(IsSafrLocalServer,
          $"https://{SafrServer}:{SafrCOVIEndpoint}/people/external/{recordId}",
          $"https://{SafrCoviCloudServer}/people/external/{recordId}")

        Dim deleted = False
        Try

            Dim sHttp = New Chilkat.Http
            sHttp.SetRequestHeader("X-RPC-AUTHORIZATION", SafrAuth)
            sHttp.SetRequestHeader("X-RPC-DIRECTORY", "main")
            sHttp.SetRequestHeader("Accept", "application/json;charset=UTF-8")

            Dim existingJson As String = sHttp.QuickGetStr(safrEndpointUrl)
            Dim UnitySafrPersonId As String = String.Empty
            Dim UnitySafrRootPersonId As String = String.Empty

            ' If the lookup finds no person, reading people[0] throws and the Catch returns 0
            ' without any delete request.
            If existingJson IsNot Nothing Then
                Dim parsedJson As JObject = JObject.Parse(existingJson)
                UnitySafrPersonId = parsedJson("people")(0)("personId").ToString()

                Dim idr As JToken = parsedJson("people")(0)("rootPersonId")
                Dim UnitySafrRootPersonId2 As String = If(idr Is Nothing, UnitySafrPersonId, idr.ToString)
            End If

            safrEndpointUrl = If(IsSafrLocalServer,
          $"https://{SafrServer}:{SafrCOVIEndpoint}/people/{UnitySafrPersonId}",
          $"https://{SafrCoviCloudServer}/people/{UnitySafrPersonId}")

            sHttp = New Chilkat.Http
            sHttp.SetRequestHeader("X-RPC-AUTHORIZATION", SafrAuth)
            sHttp.SetRequestHeader("X-RPC-DIRECTORY", "main")
            Dim deleteResponse = sHttp.QuickDeleteStr(safrEndpointUrl)
            If (sHttp.LastStatus <> 204) Then
                Console.WriteLine($"Error with request Code [{sHttp.LastStatus}]: {sHttp.LastErrorText}")
            Else
                deleted = True
                Console.WriteLine($"Response from SAFR : {deleteResponse}")
            End If
        Catch ex As Exception
            Console.WriteLine($"ERROR  {ex.Message} \n {ex.StackTrace}")
        End Try

        Return If(deleted, 1, 0)
    End Function

    Public ReadOnly Property BearerToken As String
        Get
            ' A new token is fetched when none is cached, it has expired, or ClientId changed
            ' since the last fetch; VB's Or evaluates all three tests.
            If String.IsNullOrEmpty(InternalToken) Or InternalTokenExpiration < DateTime.Now Or BearerClientId <> ClientId Then
                Try
                    Dim tokenHttp As New Chilkat.Http
                    Dim tokenRequest As New Chilkat.HttpRequest
                    ' The client is recorded before the request, so a failed fetch is retried on a
                    ' later read only while the token is empty or expired.
                    BearerClientId = ClientId
                    ' Client-credentials grant with scope "global", POSTed as a form to the
                    ' "token" path on OAUTH_API_PORT, with ClientId and ClientSecret as basic-auth
                    ' credentials.
                    tokenRequest.Path = "token"
                    tokenRequest.HttpVerb = "POST"
                    tokenRequest.ContentType = "application/x-www-form-urlencoded"
                    tokenRequest.AddParam("grant_type", "client_credentials")
                    tokenRequest.AddParam("scope", "global")
                    tokenHttp.BasicAuth = True
                    tokenHttp.Login = ClientId
                    tokenHttp.Password = ClientSecret
                    Dim tokenJson As JObject = JObject.Parse(tokenHttp.SynchronousRequest(API_DOMAIN, OAUTH_API_PORT, True, tokenRequest).BodyStr)
                    InternalToken = CType(tokenJson("access_token"), String)
                    Dim expiresIn As Integer = Integer.Parse(CType(tokenJson("expires_in"), String))
                    ' The expiry is set two minutes early: expires_in 3600 gives 3600 / 60 - 2 =
                    ' 58 minutes, while expires_in 90 gives -0.5 minutes, already past, so every
                    ' read refetches.
                    InternalTokenExpiration = DateTime.Now.AddMinutes(expiresIn / 60 - 2)
                Catch ex As Exception
                End Try
            End If
            ' A failed fetch keeps the previous token; if none was ever fetched the header value
            ' is "Bearer " with nothing after it.
            Return "Bearer " & InternalToken
        End Get
    End Property

End Class
