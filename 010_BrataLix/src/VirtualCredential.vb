Imports System.Runtime.InteropServices

''' <summary>
''' This class holds information for users registering for STID Mobile ID.
''' </summary>
<ComVisible(True)>
Public Class VirtualCredential

#Region "Public Properties"
    ''' <summary>
    ''' The Unique Id associated with this record
    ''' </summary>
    Property Id As Long

    ''' <summary>
    ''' Unique constant identifer from DraroNex
    ''' </summary>
    Property RecordId As String
    ''' <summary>
    ''' The user's first name
    ''' </summary>
    Property FirstName As String


    ''' <summary>
    ''' The credential's last name
    ''' </summary>
    Property LastName As String

    ''' <summary>
    ''' The user's phone number
    ''' </summary>
    Property PhoneNumber As String

    ''' <summary>
    ''' The user's Email address
    ''' </summary>
    Property Email As String

    ''' <summary>
    ''' Is the credential private
    ''' </summary>
    Property IsPrivate As Boolean

    ''' <summary>
    ''' Print/Public Id.  Location/Order Id for public/print credentials.
    ''' </summary>
    Public Property PrivateorStidId As String

    ''' <summary>
    ''' Number of credentials sent for this identifier (defaults to 0)
    ''' </summary>
    Property Sent As Long

    ''' <summary>
    '''  The reader configuration for the card.
    '''  A configuration determines the Model and Location of the readers used by the card.
    ''' </summary>
    Property ConfigurationId As String

    ''' <summary>
    ''' The Guid associated witht hecard layout on the server - unique to the client
    ''' </summary>
    Public Property CardLayoutId As String

    ''' <summary>
    ''' The photoName for the user's photo
    ''' </summary>
    Property PhotoName As String
    Property CardLayoutName As String

    Property Field1 As String
    Property Field2 As String
    Property Field3 As String
    Property Field4 As String
    Property Field5 As String
#End Region
End Class
