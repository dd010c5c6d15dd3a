' Defines two data-only classes that the ComClass attribute exposes to COM clients, each with a
' public parameterless constructor so a COM client can create it directly. COMKeyValuePair carries
' one text key with its text value, and VirtualCredential carries the fields of one virtual card
' record, mostly as strings plus four numeric identifiers. Every property passes straight through
' to a private backing field with no validation, conversion or shared state. Callers can therefore
' set properties in any order and read them back unchanged, and any meaning of the values is left
' to the code that produces and consumes them.
Imports System.Runtime.InteropServices

''' <summary>
''' The three constants passed here fix the class, interface and events identities that COM
''' registration uses for this type.
''' </summary>
<ComClass(COMKeyValuePair.ClassId, COMKeyValuePair.InterfaceId, COMKeyValuePair.EventsId)>
Public Class COMKeyValuePair
    ''' <summary>
    ''' Both properties start as String.Empty rather than Nothing, so a COM client reading a fresh
    ''' pair gets an empty string instead of a null string reference.
    ''' </summary>
    Public Sub New()
        Key = String.Empty
        Value = String.Empty
    End Sub

    ' These GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "B76573D2-97B4-43F6-91B4-CA8EAAA823AC"
    Public Const InterfaceId As String = "5E962644-46D4-416C-9618-7C8B7D804E32"
    Public Const EventsId As String = "BD2BE04C-D631-4729-96B6-A0E12EE7576E"


    ''' <summary>
    ''' Key and Value accept any string, including Nothing or a key already used by another pair;
    ''' nothing here enforces uniqueness across pairs.
    ''' </summary>
    Private _Key As String
    Property Key As String
        Get
            Return _Key
        End Get
        Set(ByVal value As String)
            _Key = value
        End Set
    End Property
    Private _Value As String
    Property Value As String
        Get
            Return _Value
        End Get
        Set(ByVal value As String)
            _Value = value
        End Set
    End Property

End Class

''' <summary>
''' This class is registered under its own set of identities, separate from COMKeyValuePair's, so
''' COM clients create and bind to each class independently.
''' </summary>
<ComClass(VirtualCredential.ClassId, VirtualCredential.InterfaceId, VirtualCredential.EventsId)>
Public Class VirtualCredential
    ''' <summary>
    ''' Sets every string property to Nothing. The Integer and Long identifiers (ConfigurationId,
    ''' VirtualCardId, PhotoId, CardLayoutId) are not touched and keep their default of 0, so a new
    ''' credential reports 0 for each id until a caller sets it.
    ''' </summary>
    Public Sub New()
        FirstName = Nothing
        LastName = Nothing
        PhoneNumber = Nothing
        PrivateorStidId = Nothing
        ConfigurationName = Nothing
        Status = Nothing
        Email = Nothing
        Field1 = Nothing
        Field2 = Nothing
        Field3 = Nothing
        Field4 = Nothing
        Field5 = Nothing
        CardLayoutName = Nothing
        CreationDate = Nothing
        ActivationDate = Nothing
        RevokeDate = Nothing
        PhotoName = Nothing
        Transferable = Nothing
        StartDateTime = Nothing
        EndDateTime = Nothing
        VisitorTimeZone = Nothing
        IsVisitorCard = Nothing
    End Sub

    ' These GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "DA1C4A29-6F90-43D8-8C9C-32901C0D6F5A"
    Public Const InterfaceId As String = "A352C288-5C95-41DD-BAD3-971C080A1A71"
    Public Const EventsId As String = "AA055A3C-0896-4486-BA97-8A01830593B7"


    Private _FirstName As String
    Property FirstName As String
        Get
            Return _FirstName
        End Get
        Set(ByVal value As String)
            _FirstName = value
        End Set
    End Property
    Private _LastName As String
    Property LastName As String
        Get
            Return _LastName
        End Get
        Set(ByVal value As String)
            _LastName = value
        End Set
    End Property
    Private _PhoneNumber As String
    Property PhoneNumber As String
        Get
            Return _PhoneNumber
        End Get
        Set(ByVal value As String)
            _PhoneNumber = value
        End Set
    End Property
    Private _PrivateorStidId As String
    Property PrivateorStidId As String
        Get
            Return _PrivateorStidId
        End Get
        Set(ByVal value As String)
            _PrivateorStidId = value
        End Set
    End Property
    ''' <summary>
    ''' ConfigurationId and ConfigurationName are stored independently; setting one neither updates
    ''' nor checks the other.
    ''' </summary>
    Private _ConfigurationId As Integer
    Property ConfigurationId As Integer
        Get
            Return _ConfigurationId
        End Get
        Set(ByVal value As Integer)
            _ConfigurationId = value
        End Set
    End Property
    Private _ConfigurationName As String
    Property ConfigurationName As String
        Get
            Return _ConfigurationName
        End Get
        Set(ByVal value As String)
            _ConfigurationName = value
        End Set
    End Property
    ''' <summary>
    ''' VirtualCardId is an Integer while PhotoId and CardLayoutId are Long, so an id above
    ''' 2147483647 fits those two but cannot be converted into this one.
    ''' </summary>
    Private _VirtualCardId As Integer
    Property VirtualCardId As Integer
        Get
            Return _VirtualCardId
        End Get
        Set(ByVal value As Integer)
            _VirtualCardId = value
        End Set
    End Property
    Private _Status As String
    Property Status As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            _Status = value
        End Set
    End Property
    Private _Email As String
    Property Email As String
        Get
            Return _Email
        End Get
        Set(ByVal value As String)
            _Email = value
        End Set
    End Property
    ''' <summary>
    ''' Field1 through Field5 are generic text slots with no fixed meaning in this class, and each
    ''' is stored exactly as given.
    ''' </summary>
    Private _Field1 As String
    Property Field1 As String
        Get
            Return _Field1
        End Get
        Set(ByVal value As String)
            _Field1 = value
        End Set
    End Property
    Private _Field2 As String
    Property Field2 As String
        Get
            Return _Field2
        End Get
        Set(ByVal value As String)
            _Field2 = value
        End Set
    End Property
    Private _Field3 As String
    Property Field3 As String
        Get
            Return _Field3
        End Get
        Set(ByVal value As String)
            _Field3 = value
        End Set
    End Property
    Private _Field4 As String
    Property Field4 As String
        Get
            Return _Field4
        End Get
        Set(ByVal value As String)
            _Field4 = value
        End Set
    End Property
    Private _Field5 As String
    Property Field5 As String
        Get
            Return _Field5
        End Get
        Set(ByVal value As String)
            _Field5 = value
        End Set
    End Property
    Private _CardLayoutName As String
    Property CardLayoutName As String
        Get
            Return _CardLayoutName
        End Get
        Set(ByVal value As String)
            _CardLayoutName = value
        End Set
    End Property
    ''' <summary>
    ''' CreationDate, ActivationDate and RevokeDate are held as strings rather than Date values. No
    ''' parsing or format check happens here, and the text comes back exactly as it was set,
    ''' including Nothing.
    ''' </summary>
    Private _CreationDate As String
    Property CreationDate As String
        Get
            Return _CreationDate
        End Get
        Set(ByVal value As String)
            _CreationDate = value
        End Set
    End Property
    Private _ActivationDate As String
    Property ActivationDate As String
        Get
            Return _ActivationDate
        End Get
        Set(ByVal value As String)
            _ActivationDate = value
        End Set
    End Property
    Private _RevokeDate As String
    Property RevokeDate As String
        Get
            Return _RevokeDate
        End Get
        Set(ByVal value As String)
            _RevokeDate = value
        End Set
    End Property
    ''' <summary>
    ''' PhotoId and PhotoName, like CardLayoutId and CardLayoutName, are separate fields with no
    ''' link kept between the number and the name.
    ''' </summary>
    Private _PhotoId As Long
    Property PhotoId As Long
        Get
            Return _PhotoId
        End Get
        Set(ByVal value As Long)
            _PhotoId = value
        End Set
    End Property
    Private _PhotoName As String
    Property PhotoName As String
        Get
            Return _PhotoName
        End Get
        Set(ByVal value As String)
            _PhotoName = value
        End Set
    End Property
    Private _CardLayoutId As Long
    Property CardLayoutId As Long
        Get
            Return _CardLayoutId
        End Get
        Set(ByVal value As Long)
            _CardLayoutId = value
        End Set
    End Property
    ''' <summary>
    ''' Transferable is a String rather than a Boolean, so text such as "True", "1" or an empty
    ''' string is accepted unchanged, and interpreting it is left to the consumer.
    ''' </summary>
    Private _Transferable As String
    Property Transferable As String
        Get
            Return _Transferable
        End Get
        Set(ByVal value As String)
            _Transferable = value
        End Set
    End Property
    ''' <summary>
    ''' StartDateTime and EndDateTime are also plain strings, and nothing checks that the start
    ''' comes before the end or that either one parses as a date.
    ''' </summary>
    Private _StartDateTime As String
    Property StartDateTime As String
        Get
            Return _StartDateTime
        End Get
        Set(ByVal value As String)
            _StartDateTime = value
        End Set
    End Property
    Private _EndDateTime As String
    Property EndDateTime As String
        Get
            Return _EndDateTime
        End Get
        Set(ByVal value As String)
            _EndDateTime = value
        End Set
    End Property
    ''' <summary>
    ''' VisitorTimeZone is stored as text with no lookup against any list of time zones.
    ''' </summary>
    Private _VisitorTimeZone As String
    Property VisitorTimeZone As String
        Get
            Return _VisitorTimeZone
        End Get
        Set(ByVal value As String)
            _VisitorTimeZone = value
        End Set
    End Property
    ''' <summary>
    ''' IsVisitorCard, like Transferable, is a String flag; a value of Nothing after construction
    ''' means no caller has set it yet.
    ''' </summary>
    Private _IsVisitorCard As String
    Property IsVisitorCard As String
        Get
            Return _IsVisitorCard
        End Get
        Set(ByVal value As String)
            _IsVisitorCard = value
        End Set
    End Property

End Class
