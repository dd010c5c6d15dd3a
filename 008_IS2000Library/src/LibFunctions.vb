' Gathers helper routines exposed to COM: XML and port string shaping, thumbnail and padded PNG
' image building, Active Directory reads and writes, Microsoft Graph user listing, base64 image
' decoding, language resource lookup, and wrappers that run SQL or add command rows through shared
' ADODB connections. Many routines swallow errors with On Error Resume Next or an empty Catch, or
' pass them to SHOW_ERR and resume, so callers usually get empty or partial results rather than
' exceptions. The constructor starts two one-second timers, so ProcessStatusUpdate and
' ProcessEventUpdate begin firing as soon as an instance exists. Directory and Graph results come
' back as text: name=value pairs separated by '|', one record per line.
#Region "Imports"

Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Security.Cryptography
Imports System.IO
Imports System.Text
Imports ADODB
Imports System.Math
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports IS2000_Library.is2_global
Imports System.DirectoryServices
Imports System.Security.Principal
Imports System.Collections.Generic
Imports Newtonsoft.Json.Linq

#End Region

<ComClass(LibFunctions.ClassId, LibFunctions.InterfaceId, LibFunctions.EventsId)>
Partial Public Class LibFunctions

    ''' <summary>
    ''' COM identity used by the ComClass attribute above; changing any of these gives the class a
    ''' new COM identity, so clients bound to the current identifiers would no longer find it.
    ''' </summary>
    Public Const ClassId As String = "98349785-8BE2-4604-848D-F5B103D61715"
    Public Const InterfaceId As String = "36613EE9-125F-493d-9968-771E18C2226A"
    Public Const EventsId As String = "A036F02F-F87E-4548-A536-7DD7EA8E62B5"

    Dim mvarRemotePath As String
    Dim mvarLocalPath As String
    Dim mvarComputerName As String
    Dim mvarUserName As String
    Dim mvarDate_Format As String
    Dim mvarUK_Date As Short
    Dim mvarSQL_Server As Short
    Dim mvarWeb_IP As String
    Dim mvarSDK_Port As Integer
    Dim mvarPro_File As String
    Dim mvarProfile_ID As Short
    Dim mvarResource_Language As String
    Dim mvarReporter As String
    Dim mvarMax_Users As Short
    Dim DB_CNX As DB_Con
    Dim mvarRandNum As String
    Dim mvarMax_Access_Levels As Short
    Dim mvarTen_Digit As Short
    Dim mvarCancel_Download As String
    Dim mvarDo_Not_Show As Short

    Private ReadOnly _statusQueue As New Queue(Of StatusUpdate)
    Private ReadOnly _eventQueue As New Queue(Of String)
    Private _statusProcessing As Boolean = False
    Private _eventProcessing As Boolean = False
    Private ReadOnly _statusProcessingLock As Object = New Object()
    Private ReadOnly _eventProcessingLock As Object = New Object()
    Private _inilock As Object = New Object()
    Private _statusTimerCallback As TimerCallback
    Private _eventTimerCallback As TimerCallback
    Private _statusTimer As System.Threading.Timer
    Private _eventTimer As System.Threading.Timer
    Public Download_Caption As String

    ''' <summary>
    ''' Both timers first fire 1000 ms after construction and then every 1000 ms on thread-pool
    ''' threads. Keeping the Timer objects in fields keeps them referenced, so the garbage collector
    ''' does not collect them and stop the callbacks.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        _statusTimerCallback = AddressOf ProcessStatusUpdate
        _eventTimerCallback = AddressOf ProcessEventUpdate
        _statusTimer = New System.Threading.Timer(_statusTimerCallback, Nothing, 1000, 1000)
        _eventTimer = New System.Threading.Timer(_eventTimerCallback, Nothing, 1000, 1000)
    End Sub

    Private Shared Function GdipCreateBitmapFromGdiDib(ByVal pBIH As IntPtr, ByVal pPix As IntPtr, ByRef pBitmap As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' o selects the mode: 0 prepares import text, and any other value wraps dta in an element
    ''' named by fd. fd is ByRef because the '~status' case rewrites the caller's variable to
    ''' 'Status'. Example: fd='Door', dta='Open', o=1 gives '&lt;Door&gt;Open&lt;/Door&gt;'.
    ''' </summary>
    Public Function XML_Str(ByRef fd As String, ByVal dta As String, ByVal o As Short) As String
        Dim mystr As String

        On Error Resume Next

        XML_Str = ""
        mystr = ""

        '************REMOVE DIRTY DATA FOR PORT OUTPUTS ONLY **************
        mystr = dta

        ' Replacing 'EOM' and '|' leaves the leading '|' added next as the only separator in the
        ' field, e.g. 'xEOMy|z' becomes '|x_y_z'.
        If o = 0 Then       '**** IMPORT PROC
            mystr = Replace(mystr, "EOM", "_")
            mystr = Replace(mystr, "|", "_")
            mystr = "|" & mystr
        Else

            '**** XML EXPORT PROCESSING *****   convert to XML
            Select Case LCase(fd)
                ' The match uses LCase(fd), so '~STATUS' also lands here, and the caller's fd
                ' becomes 'Status'.
                Case "~status"
                    fd = "Status"
                    mystr = "<" & fd & ">" & dta & "</" & fd & ">"
                ' Controller status text is passed through unwrapped only if it already contains
                ' 'status' in any case. Otherwise the field becomes an empty string and adds
                ' nothing to the output.
                Case "~controller_status", "~sub-controller_status"
                    If InStr(LCase(dta), "status") <> 0 Then
                        mystr = dta
                    Else
                        mystr = ""
                    End If
                ' Any other field name is used verbatim as the tag name, and dta is inserted as
                ' given.
                Case Else
                    mystr = "<" & fd & ">" & dta & "</" & fd & ">"
            End Select
        End If

        XML_Str = mystr
    End Function

    ''' <summary>
    ''' Reads fn from the Photos folder under LocalPath and saves a 100x100 thumbnail with the same
    ''' name in its Thumbnails subfolder. An empty fn does nothing, and any failure, such as a
    ''' missing file or folder, is dropped by the empty Catch.
    ''' </summary>
    Public Sub Create_Thumbnail(ByVal fn As String)
        Try
            '**** CREATE THUMBNAIL IMAGE ****
            Dim Map As Image = Nothing
            Dim Thumb As Image = Nothing

            If Not fn = String.Empty Then Map = Image.FromFile(LocalPath & "/Data/Graphics/Photos/" & fn)
            If Not Map Is Nothing Then
                Thumb = Map.GetThumbnailImage(100, 100, Nothing, IntPtr.Zero)
                Thumb.Save(LocalPath & "/Data/Graphics/Photos/Thumbnails/" & fn)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Adds one to alarmcount on the first alarm row for adr whose event_id starts with I, PO or
    ''' DO. It returns False when a row was updated and True when no row matched. Val("0" &amp;
    ''' value) turns a Null or empty count into 0, so Null becomes 1 and "4" becomes 5.
    ''' </summary>
    Public Function AlarmCountAdd(ByVal adr As String) As Boolean
        On Error GoTo l0

        Dim RS As New Recordset

        RS.ActiveConnection = DB_Alarms
        ' A client-side keyset cursor with optimistic locking gives an updatable recordset, which
        ' the Fields assignment and RS.Update below need.
        RS.CursorType = CursorTypeEnum.adOpenKeyset
        RS.LockType = LockTypeEnum.adLockOptimistic
        RS.CursorLocation = CursorLocationEnum.adUseClient

        ' Single quotes in adr are doubled, so a value such as O'Brien stays a single SQL string
        ' literal.
        RS.Open(TSQL("select top 1 [address],[alarmcount] from alarms where [address] = '" & Replace(adr, "'", "''") & "' and (event_id like 'I%' or event_id like 'PO%' or event_id like 'DO%')"))
        If RS.EOF = False Then
            Dim i As Integer
            i = Val("0" & RS.Fields("alarmcount").Value) + 1
            RS.Fields("alarmcount").Value = i
            RS.Update()
            AlarmCountAdd = False
        Else
            AlarmCountAdd = True
        End If
        RS.Close()
        Exit Function

' After SHOW_ERR reports the error, Resume Next carries on with the following statement. A failure
' can therefore end the function without an update, returning the Boolean default False.
l0:
        SHOW_ERR(Err.Number, "AlarmCountAdd: " & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Lists every non-OU object under domain, one line per object, with each attribute written as
    ''' name=value and multi-valued attributes joined with ';'. PageSize 500 with SizeLimit 0 lets
    ''' FindAll page past a single server page. The '|' check looks at the whole builder, so each
    ''' record after the first starts with '|' right after vbCr, e.g. "cn=A|sn=B" &amp; vbCr &amp;
    ''' "|cn=C".
    ''' </summary>
    Public Function ADService(ByVal domain As String, ByVal usr As String, ByVal pwd As String, ByVal ignoreSubOu As Boolean, Optional ByVal filter As String = "") As String
        On Error Resume Next
        Dim Result As New StringBuilder
        Dim SearchRoot As New DirectoryEntry(domain, usr, pwd)
        Dim DirSearch As New DirectorySearcher(SearchRoot)
        Dim SearchResults As SearchResultCollection = Nothing
        Dim DeviceProperties As ResultPropertyCollection

        ADService = ""
        DirSearch.PageSize = 500
        DirSearch.SizeLimit = 0

        ' A caller filter is ANDed with the OU exclusion, so it must be one complete parenthesised
        ' clause. For example, '(objectClass=user)' becomes
        ' '(&(objectClass=user)(!(objectCategory=organizationalunit)))'.
        If String.IsNullOrEmpty(filter) Then
            DirSearch.Filter = "(!(objectCategory=OrganizationalUnit))"
        Else
            DirSearch.Filter = String.Format("(&{0}(!(objectCategory=organizationalunit)))", filter)
        End If

        ' OneLevel limits the search to direct children of domain; otherwise the searcher's
        ' default subtree scope applies.
        If ignoreSubOu Then
            DirSearch.SearchScope = SearchScope.OneLevel
        End If

        SearchResults = DirSearch.FindAll

        For Each SearchResult As SearchResult In SearchResults
            DeviceProperties = SearchResult.Properties

            For Each PropertyKey As String In DeviceProperties.PropertyNames
                Dim pv As String = String.Empty

                Select Case PropertyKey.ToLower
                    Case "objectguid"
                        Dim value As Byte() = BinaryValue(SearchResult, PropertyKey, usr, pwd)
                        ' The GUID constructor needs exactly 16 bytes. If conversion fails, On
                        ' Error Resume Next leaves pv empty, and the attribute is written as
                        ' 'objectguid='.
                        pv = New Guid(value).ToString()
                    Case "objectsid"
                        Dim value As Byte() = BinaryValue(SearchResult, PropertyKey, usr, pwd)
                        ' The binary SID is parsed from offset 0 into its standard S-1-... text
                        ' form.
                        pv = New SecurityIdentifier(value, 0).ToString()
                    Case Else
                        For Each PropertyValue As Object In DeviceProperties(PropertyKey)
                            If Not String.IsNullOrEmpty(pv) Then pv &= ";"
                            pv &= PropertyValue.ToString()
                        Next
                End Select

                If Result.Length <> 0 Then Result.Append("|")
                Result.Append(String.Format("{0}={1}", PropertyKey, pv))
            Next
            Result.Append(vbCr)
        Next

        ADService = Result.ToString
        Exit Function
    End Function

    ' Mono's DirectorySearcher hands a binary value back as text, which loses bytes: such a value is
    ' read again through the LDAP library beneath it, with the search's own login.
    Private Function BinaryValue(ByVal found As SearchResult, ByVal name As String, ByVal usr As String, ByVal pwd As String) As Byte()
        Dim value As Object = found.Properties(name)(0)
        If Not TypeOf value Is String Then Return value
        ' found.Path is an LDAP URL. Its host and port (389 when the port is absent) set up a
        ' direct connection, and its path, without the leading '/' and unescaped, is the DN of the
        ' entry to read.
        Dim entry As New Uri(found.Path)
        Dim cn As New Novell.Directory.Ldap.LdapConnection()
        cn.Connect(entry.Host, If(entry.Port > 0, entry.Port, 389))
        cn.Bind(usr, pwd)
        ' Only the requested attribute is fetched, so a single round trip returns its raw bytes.
        BinaryValue = DirectCast(CObj(cn.Read(Uri.UnescapeDataString(entry.AbsolutePath.Substring(1)), {name}).getAttribute(name).ByteValue), Byte())
        cn.Disconnect()
    End Function

    ''' <summary>
    ''' Sets each key in keyValuePairs on every entry matching filter and commits once per entry.
    ''' Each string is converted to the type of the attribute's current value with that type's
    ''' TypeConverter, e.g. "5" becomes Integer 5 when the stored value is an Integer. Unlike
    ''' ADService, the filter is used exactly as given.
    ''' </summary>
    Public Sub ADModify(ByVal domain As String, ByVal usr As String, ByVal pwd As String, ByVal ignoreSubOu As Boolean, ByVal filter As String, ByVal keyValuePairs As Dictionary(Of String, String))

        On Error Resume Next
        Dim SearchRoot As New DirectoryEntry(domain, usr, pwd)
        Dim DirSearch As New DirectorySearcher(SearchRoot)
        Dim SearchResults As SearchResultCollection = Nothing
        Dim user As DirectoryEntry

        DirSearch.Filter = filter

        If ignoreSubOu Then
            DirSearch.SearchScope = SearchScope.OneLevel
        End If

        SearchResults = DirSearch.FindAll()

        For Each SearchResult As SearchResult In SearchResults
            user = SearchResult.GetDirectoryEntry()

            For Each PropertyKey As String In keyValuePairs.Keys
                Dim pv As String = keyValuePairs.Item(PropertyKey)
                Dim propertyType As Type = user.Properties(PropertyKey).Value.GetType()
                Dim converter As System.ComponentModel.TypeConverter = System.ComponentModel.TypeDescriptor.GetConverter(propertyType)
                Dim convertedValue As Object = converter.ConvertFromString(pv)
                user.Properties(PropertyKey).Value = convertedValue
            Next
            user.CommitChanges()

        Next
    End Sub

    ''' <summary>
    ''' Gets an app-only token with the OAuth client-credentials grant, then pages through Graph
    ''' /v1.0/users and turns each user into one line of name=value| pairs. If the token request
    ''' fails, the result is an empty string. Other failures are written to the console, and the
    ''' lines gathered so far are returned.
    ''' </summary>
    Public Function GetMicrosoftEntraUsers(ByVal tenantId As String, ByVal clientID As String, ByVal clientSecret As String, ByVal ignoreSubOu As Boolean, Optional ByVal filter As String = "") As String

        ' ----- ONLY USE WITH PAID ENTRA / AZURE LICENSES ... THIS WILL NOT WORK WITH OFFICE 365 SUBSCRIPTION ------***

        Dim Result As New StringBuilder
        Try
            Dim scopes As String = "https://graph.microsoft.com/.default"

            ' --- Chilkat requires an unlock for the Http object
            Dim glob As Chilkat.Global = New Chilkat.Global()
            Dim success As String = glob.UnlockBundle("YOUR_CHILKAT_UNLOCK_CODE")

            ' Request the OAuth token
            Dim accessToken As String = String.Empty

            Dim http As New Chilkat.Http()
            Dim req As New Chilkat.HttpRequest
            req.HttpVerb = "POST"
            req.ContentType = "application/x-www-form-urlencoded"
            req.Path = $"{tenantId}/oauth2/v2.0/token"

            'Adds security and login parameters
            Dim postReq As Chilkat.HttpRequest = req
            postReq.AddParam("grant_type", "client_credentials")
            postReq.AddParam("client_id", clientID)
            postReq.AddParam("client_secret", clientSecret)
            postReq.AddParam("scope", scopes)

            Dim tokenUrl As String = $"https://login.microsoftonline.com/{tenantId}/oauth2/v2.0/token"
            Dim resp As Chilkat.HttpResponse = http.PostUrlEncoded(tokenUrl, postReq)

            ' A token is taken only from a 200 response. Any other status leaves accessToken
            ' empty, which skips the user requests below.
            If resp.StatusCode = 200 Then
                ' Parse the token from the response
                Dim jsonToken As JObject = JObject.Parse(resp.BodyStr)
                accessToken = jsonToken("access_token").ToString()
            End If


            'GETTING USERS .....
            If (Not String.IsNullOrEmpty(accessToken)) Then

                postReq = New Chilkat.HttpRequest()
                postReq.HttpVerb = "GET"
                postReq.ContentType = "application/json"
                postReq.Path = "v1.0/users"
                postReq.AddHeader("Authorization", $"Bearer {accessToken}")
                'Automated Bearer Auth Apply
                http.AddQuickHeader("Authorization", $"Bearer {accessToken}")

                Dim requestUrl As String

                'OPTIONAL FILTERING
                If String.IsNullOrEmpty(filter) Then
                    'pull entire org
                    requestUrl = "https://graph.microsoft.com/v1.0/users"
                Else
                    ' filter is appended as given and must be an OData expression, e.g.
                    ' "startswith(displayName,'A')".
                    requestUrl = $"https://graph.microsoft.com/v1.0/users?$filter={filter}"
                End If

                Dim responseJson As String
                Dim users As List(Of JToken)


                'If there are more pages to get, this request is sent again (until the value of @odata.nextLink is nil) with the requestUrl
                ' value set to the @odata.nextLink value from the previous response.
                Do
                    'HTTPS Request
                    responseJson = http.QuickGetStr(requestUrl)
                    ' LastStatus is the status of the QuickGetStr call just made. A non-200 page
                    ' ends paging, but earlier pages stay in Result.
                    If http.LastStatus = 200 Then
                        ' Parse the JSON response
                        Dim jsonResponse As JObject = JObject.Parse(responseJson)

                        ' Extract the list of users from the JSON response
                        users = jsonResponse("value").ToList()

                        ' Get the next link
                        Dim nextLinkToken As JToken = jsonResponse("@odata.nextLink")
                        ' Paging continues while Graph returns @odata.nextLink, and that absolute
                        ' URL is used as is for the next request.
                        If nextLinkToken IsNot Nothing Then
                            requestUrl = nextLinkToken.ToString()
                        Else
                            requestUrl = Nothing
                        End If


                        ' Process the users
                        For Each user As JObject In users

                            ' Each user line ends with '|' and then a line break, e.g.
                            ' "id=1|displayName=Ann|".
                            Result.AppendLine(FlattenJson(user))

                        Next

                    Else
                        Console.WriteLine($"Call to [{requestUrl}] was not successful.")
                        requestUrl = Nothing
                    End If

                Loop While Not String.IsNullOrEmpty(requestUrl)

            End If

        Catch ex As Exception
            Console.WriteLine($"ERROR  {ex.Message} \n {ex.StackTrace}")
        End Try

        Return Result.ToString()
    End Function

    ''' <summary>
    ''' Example: {"a":1,"b":{"c":["x","y"]}} becomes "a=1|b.c.0=x|b.c.1=y|", with a trailing '|'
    ''' whenever there is at least one pair.
    ''' </summary>
    Private Function FlattenJson(jsonObject As JObject) As String
        Dim result As New Dictionary(Of String, String)
        Flatten(jsonObject, result)
        Dim stringBuilder As New StringBuilder
        For Each pair In result
            stringBuilder.Append($"{pair.Key}={pair.Value}|")
        Next

        Return stringBuilder.ToString()
    End Function

    ''' <summary>
    ''' The prefix collects property names and array indexes, each followed by '.', and the trailing
    ''' dot is trimmed at each leaf. An empty object or array adds no entry, and a repeated key
    ''' keeps the last value written.
    ''' </summary>
    Private Sub Flatten(token As JToken, result As Dictionary(Of String, String), Optional prefix As String = "")
        If TypeOf token Is JObject Then
            Dim obj As JObject = token
            For Each [property] As JProperty In obj.Properties()
                Flatten([property].Value, result, $"{prefix}{[property].Name}.")
            Next
        ElseIf TypeOf token Is JArray Then
            Dim arr As JArray = token
            For i As Integer = 0 To arr.Count - 1
                Flatten(arr(i), result, $"{prefix}{i}.")
            Next
        Else
            result(prefix.TrimEnd("."c)) = If(token.ToString(), "null")
        End If
    End Sub

    ''' <summary>
    ''' Invalid base64 input raises FormatException to the caller, because this function does not
    ''' catch it.
    ''' </summary>
    Public Function Base64StringToBytes(encodedString As String) As Byte()
        Return Convert.FromBase64String(encodedString)
    End Function

    ''' <summary>
    ''' Re-encodes any image GDI+ can read as PNG bytes. The source stream stays open until Save
    ''' finishes, because Image.FromStream needs its stream for the life of the image.
    ''' </summary>
    Public Function Base64ToPngByte(encodedString As String) As Byte()
        Dim bytes As Byte() = Convert.FromBase64String(encodedString)
        Using ms As New MemoryStream(bytes)
            Using pngStream As New MemoryStream()
                Dim img As Image = Image.FromStream(ms)
                img.Save(pngStream, Imaging.ImageFormat.Png)
                Return pngStream.ToArray()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Decodes base64 image data and writes it to filename as JPEG. Decode and save errors are
    ''' suppressed, so bad input simply produces no file.
    ''' </summary>
    Public Sub StringToJpegFile(ByVal encodedString As String, ByVal filename As String)
        On Error Resume Next
        Dim bytes As Byte() = System.Convert.FromBase64String(encodedString)
        Using ms As New MemoryStream(bytes)
            ' Create an image from the memory stream
            Dim image As Drawing.Image = Drawing.Image.FromStream(ms)

            ' Save the image as JPEG
            image.Save(filename, Imaging.ImageFormat.Jpeg)
        End Using
    End Sub

    ''' <summary>
    ''' Returns the text after 'fd=' in the first matching line of gLanguageBuf, loading the buffer
    ''' with OpenUTF16 when gResource_Language is empty. Including '=' in the prefix keeps fd=12
    ''' from matching "120=...": "12=Door" gives "Door".
    ''' </summary>
    Public Function Resource_Str(ByVal fd As Short) As String
        On Error Resume Next

        Dim intIndex As Integer
        Dim intLen As Integer
        Dim intLast As Integer

        Resource_Str = ""

        If gResource_Language = "" Then OpenUTF16()

        intLast = UBound(gLanguageBuf)
        ' UBound 0 means a single element, and with a single element nothing is searched, so the
        ' result is an empty string.
        If intLast > 0 Then
            For intIndex = 0 To intLast
                intLen = Len(fd & "=")
                If Left(gLanguageBuf(intIndex), intLen) = fd & "=" Then
                    Resource_Str = Mid(gLanguageBuf(intIndex), intLen + 1)
                    Exit For
                End If
            Next intIndex
        End If
    End Function

    ''' <summary>
    ''' Writes t, encrypted by Encrpytion.iEncrypt, as one line to a .dwl file under
    ''' RemotePath\Events named by lastmod(). Errors are suppressed.
    ''' </summary>
    Public Sub Client_DL(ByVal t As String)
        On Error Resume Next

        Dim fn As Short
        Dim FileName As String = ""

        FileName = RemotePath & "\Events\" & lastmod() & ".dwl"

        fn = FreeFile()
        FileOpen(fn, FileName, OpenMode.Output)
        PrintLine(fn, Encrpytion.iEncrypt(t, "IMY", "", "SHA1", 2, "@1B2c3D4e5F6g7H8", 256))
        FileClose(fn)

    End Sub

    ''' <summary>
    ''' Sends cmd once per integrated driver. Rows of controller type '22000' are read in address
    ''' order, the driver number is the part of the address before the first '.', and a request goes
    ''' out only when that number changes. Example: addresses 3.1, 3.2, 5.1 send to drivers 3 and 5.
    ''' </summary>
    Public Sub Integrated_Driver_Command(ByVal cmd As Short)
        On Error GoTo l0

        Dim Controller_Path As String
        Dim RS As Recordset
        Dim p As Short
        Dim Last_Driver As Short
        Dim Int_Controller As Short

        Controller_Path = ""
        RS = New ADODB.Recordset

        RS.ActiveConnection = DB_Hardware
        RS.CursorType = CursorTypeEnum.adOpenForwardOnly
        RS.LockType = LockTypeEnum.adLockOptimistic
        RS.CursorLocation = CursorLocationEnum.adUseClient

        Last_Driver = 0
        Int_Controller = 0

        RS.Open(TSQL("select address,controller_type from controllers where controller_type = '22000' order by address"))
        gbl_errnum = 0

        While RS.EOF = False

            ' db_err_proc is checked on every row; when it reports an error, hide_ani runs and the
            ' sub exits early.
            If db_err_proc() Then
                hide_ani()
                Exit Sub
            End If

            Controller_Path = "" & RS.Fields("address").Value
            p = InStr(Controller_Path, ".")
            Int_Controller = Left(Controller_Path, p - 1)
            If Not Last_Driver = Int_Controller Then
                Last_Driver = Int_Controller
                ' The request text is cmd, a space, "0" and a space, e.g. cmd 4 gives "4 0 ".
                DynScrn_Req(RemotePath & "\Drivers\" & Int_Controller, cmd & " " & "0" & " ", "")
            End If
            RS.MoveNext()
        End While
        RS.Close()

        Exit Sub

l0:
        SHOW_ERR(Err.Number, "Integrated_Driver_Command:  " & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Pads inFile with transparency to aspectRatio (width/height) at the input height, caps the
    ''' width at 1000 px and saves a PNG. Example: 800x600 at ratio 2 pads to 1200x600, and scale
    ''' 1000/1200 gives 1000x500 with the image drawn 667x500 at x=167. A ratio narrower than the
    ''' input gives negative padding, so the image is centred and clipped on both sides.
    ''' </summary>
    Public Sub ImagePadWidthByAspectRatio(ByVal inFile As String, ByVal outFile As String, ByVal aspectRatio As Double)
        Try
            Dim inputImage As Image = System.Drawing.Image.FromFile(inFile)
            Dim inputImageWidth As Integer
            Dim inputImageHeight As Integer
            Dim paddedImageWidth As Integer
            Dim paddedImageHeight As Integer
            Dim availableHorizontalPadding As Integer
            Dim scale As Double
            Dim scaledImageWidth As Integer
            Dim scaledImageHeight As Integer
            Dim paddedImage As Bitmap


#Region "ROTATION - MAKE SURE WE'RE NOT DISTORTING THE IMAGE PER THE EXIF DATA (ROTATING and FLIPPING)"
            ' 274 is the EXIF Orientation tag. Values 1 to 8 encode rotation and mirroring, and
            ' the image is turned upright before sizing, because a rotation swaps width and
            ' height.
            If (inputImage.PropertyIdList.Contains(274)) Then
                Dim orientation As PropertyItem = inputImage.GetPropertyItem(274)
                Dim val As Short = BitConverter.ToUInt16(orientation.Value, 0)
                Dim rotFlip As RotateFlipType = System.Drawing.RotateFlipType.RotateNoneFlipNone

                Select Case val
                    Case 1
                        ' No rotation required.
                    Case 3, 4
                        rotFlip = System.Drawing.RotateFlipType.Rotate180FlipNone
                    Case 5, 6
                        rotFlip = System.Drawing.RotateFlipType.Rotate90FlipNone
                    Case 7, 8
                        rotFlip = System.Drawing.RotateFlipType.Rotate270FlipNone

                End Select

                ' Mirrored orientations add a horizontal flip to the rotation, e.g. 5 becomes
                ' Rotate90 Or FlipX, which is Rotate90FlipX.
                If val = 2 OrElse val = 4 OrElse val = 5 OrElse val = 7 Then
                    ' This image is a mirror image. Additionally flip it horizontally.
                    rotFlip = rotFlip Or RotateFlipType.RotateNoneFlipX
                End If

                ' 0 is RotateNoneFlipNone, so an upright image is left untouched.
                If Not rotFlip = 0 Then inputImage.RotateFlip(rotFlip)

            End If

#End Region


            'Calculate padded size
            inputImageWidth = inputImage.Width
            inputImageHeight = inputImage.Height

            ' The output height stays the input height and only the width follows the ratio, with
            ' padding split evenly between left and right.
            paddedImageWidth = Convert.ToInt32(inputImageHeight * aspectRatio)
            paddedImageHeight = inputImageHeight
            availableHorizontalPadding = (paddedImageWidth - inputImageWidth) / 2

            'Scale down image to cap output size
            scale = 1
            If (paddedImageWidth > 1000) Then
                scale = 1000 / paddedImageWidth
                paddedImageHeight = paddedImageHeight * scale
                availableHorizontalPadding = availableHorizontalPadding * scale
                paddedImageWidth = 1000
            End If
            scaledImageWidth = inputImageWidth * scale
            scaledImageHeight = inputImageHeight * scale

            paddedImage = New Bitmap(paddedImageWidth, paddedImageHeight, PixelFormat.Format32bppArgb)
            ' Clearing to transparent makes the padding bands transparent in the PNG instead of
            ' black.
            paddedImage.MakeTransparent()

            Using g As Graphics = Graphics.FromImage(CType(paddedImage, Image))
                ' Copying the source DPI keeps the physical print size of the padded image
                ' consistent with the input.
                paddedImage.SetResolution(inputImage.HorizontalResolution, inputImage.VerticalResolution)
                g.Clear(Color.Transparent)
                g.InterpolationMode = InterpolationMode.HighQualityBicubic
                g.SmoothingMode = SmoothingMode.HighQuality
                g.CompositingQuality = CompositingQuality.HighQuality
                g.PixelOffsetMode = PixelOffsetMode.HighQuality
                g.DrawImage(inputImage, New Drawing.Rectangle(availableHorizontalPadding, 0, scaledImageWidth, scaledImageHeight), New Drawing.Rectangle(0, 0, inputImageWidth, inputImageHeight), GraphicsUnit.Pixel)
            End Using

            inputImage.Dispose()
            paddedImage.Save(outFile, Imaging.ImageFormat.Png)
            paddedImage.Dispose()
        Catch ex As Exception
            ' Failures are only written to the console, and no output file is produced.
            Console.WriteLine(ex.Message)
            Console.WriteLine(ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Queues a command by adding a row to workstations_cmd with description wks and command cmd.
    ''' An empty wks becomes "s" and is written back through ByRef. The 'top 1' select only opens an
    ''' updatable recordset for AddNew, and errors are ignored.
    ''' </summary>
    Public Sub Workstation_CMD(ByRef wks As String, ByVal cmd As String)
        Dim RS As Recordset

        On Error GoTo l0

        If wks = "" Then wks = "s"

        RS = New ADODB.Recordset
        RS.ActiveConnection = DB_Access
        RS.CursorType = CursorTypeEnum.adOpenForwardOnly
        RS.LockType = LockTypeEnum.adLockOptimistic
        RS.CursorLocation = CursorLocationEnum.adUseClient
        RS.Open(TSQL("select top 1 * from workstations_cmd"))

        RS.AddNew()
        RS.Fields("description").Value = wks
        RS.Fields("command").Value = cmd
        RS.Update()
        Exit Sub

l0:
        Resume Next
    End Sub

    ''' <summary>
    ''' cmd 0 queues "ss:" &amp; di (e.g. "ss:3") for workstation cn, or for "s" when cn is empty,
    ''' which also updates cn. cmd 1 calls Stop_Driver(di, 1), and other values do nothing.
    ''' </summary>
    Public Sub CMD_Drivers(ByVal cmd As Short, ByVal di As Short, Optional ByRef cn As String = "")

        On Error GoTo l0

        Select Case cmd

            Case 0 'send stop command to all drivers or selected device
                Workstation_CMD(cn, "ss:" & di)

            Case 1
                Stop_Driver(di, 1)
        End Select

        Exit Sub

l0:
        SHOW_ERR(Err.Number, Err.Description)
        Resume Next

    End Sub

    ''' <summary>
    ''' Runs sql on the shared DB_Access connection. Errors go to SHOW_ERR and the sub then returns,
    ''' and the next three wrappers follow the same pattern on their own connections.
    ''' </summary>
    Public Sub Execute_DB_Access(ByVal sql As String)
        On Error GoTo l0
        DB_Access.Execute(sql)
        Exit Sub

l0:
        SHOW_ERR(Err.Number, Err.Description)
        Resume Next
    End Sub

    Public Sub Execute_DB_Alarms(ByVal sql As String)
        On Error GoTo l0
        DB_Alarms.Execute(sql)
        Exit Sub

l0:
        SHOW_ERR(Err.Number, Err.Description)
        Resume Next
    End Sub

    Public Sub Execute_DB_Events(ByVal sql As String)
        On Error GoTo l0
        DB_Events.Execute(sql)
        Exit Sub

l0:
        SHOW_ERR(Err.Number, Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Same pattern for DB_Hardware, the connection Integrated_Driver_Command reads controllers
    ''' from.
    ''' </summary>
    Public Sub Execute_DB_Hardware(ByVal sql As String)
        On Error GoTo l0
        DB_Hardware.Execute(sql)
        Exit Sub

l0:
        SHOW_ERR(Err.Number, Err.Description)
        Resume Next
    End Sub


End Class
