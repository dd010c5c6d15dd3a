''' <summary>
''' Holds a palette of named colours and a set of role colours (screen, header, highlight, lines,
''' alarm, mode, online, fault and others) as Integer values behind plain read/write properties.
''' Constructing an instance runs Class_Initialize_Renamed, which fills the named palette. The role
''' colours and Gray are never assigned there, so they stay 0 until a caller sets them. Callers read
''' a property to get a colour value. Each instance keeps its own copy of every field, so changing
''' one object leaves the others untouched.
''' </summary>
Friend Class Colors
    ''' <summary>
    ''' Backing fields for the properties below. Each property reads or writes exactly one of these
    ''' with no validation, so any Integer, including a negative one, is stored as given.
    ''' </summary>
    Private mvarblack As Integer
    ''' <summary>
    ''' The fields from here through user_c name screen roles rather than colours. The constructor
    ''' sets none of them, so each reads 0, the same value as black, until it is assigned.
    ''' </summary>
    Private mvarscreen_bc As Integer
    Private mvarscreen_fc As Integer
    Private mvarheader_fc As Integer
    Private mvarheader_bc As Integer
    Private mvarhighlight_c As Integer
    Private mvarhline_c As Integer
    Private mvarvline_c As Integer
    Private mvaralarm_c As Integer
    Private mvarac_c As Integer
    Private mvarmode_c As Integer
    Private mvaronline_c As Integer
    Private mvarfault_c As Integer
    Private mvarinitiate_c As Integer
    Private mvaruser_c As Integer
    ''' <summary>
    ''' From here on the fields hold the named palette, and every one of them except Gray receives a
    ''' value in Class_Initialize_Renamed.
    ''' </summary>
    Private mvarGray As Integer
    Private mvarltred As Integer
    Private mvarltorange As Integer
    Private mvarlt1green As Integer
    Private mvarlt2green As Integer
    Private mvargreen As Integer
    Private mvardkgreen As Integer
    Private mvardkgray As Integer
    Private mvarBlue As Integer
    Private mvardkblue As Integer
    Private mvarlt1purple As Integer
    Private mvarlt2purple As Integer
    Private mvarpurple As Integer
    Private mvardkpurple As Integer
    Private mvarltviolet As Integer
    Private mvarcyan As Integer
    Private mvardkcyan As Integer
    Private mvaryellow As Integer
    Private mvarwhite As Integer
    Private mvarred As Integer
    ''' <summary>
    ''' Each Get assigns to the property's own name, which sets the value the Get returns.
    ''' </summary>
    Public Property red() As Integer
        Get
            red = mvarred
        End Get
        Set
            mvarred = value
        End Set
    End Property
    Public Property white() As Integer
        Get
            white = mvarwhite
        End Get
        Set
            mvarwhite = value
        End Set
    End Property
    Public Property yellow() As Integer
        Get
            yellow = mvaryellow
        End Get
        Set
            mvaryellow = value
        End Set
    End Property
    Public Property dkcyan() As Integer
        Get
            dkcyan = mvardkcyan
        End Get
        Set
            mvardkcyan = value
        End Set
    End Property
    Public Property cyan() As Integer
        Get
            cyan = mvarcyan
        End Get
        Set
            mvarcyan = value
        End Set
    End Property
    Public Property ltviolet() As Integer
        Get
            ltviolet = mvarltviolet
        End Get
        Set
            mvarltviolet = value
        End Set
    End Property
    Public Property dkpurple() As Integer
        Get
            dkpurple = mvardkpurple
        End Get
        Set
            mvardkpurple = value
        End Set
    End Property
    Public Property purple() As Integer
        Get
            purple = mvarpurple
        End Get
        Set
            mvarpurple = value
        End Set
    End Property
    Public Property lt2purple() As Integer
        Get
            lt2purple = mvarlt2purple
        End Get
        Set
            mvarlt2purple = value
        End Set
    End Property
    Public Property lt1purple() As Integer
        Get
            lt1purple = mvarlt1purple
        End Get
        Set
            mvarlt1purple = value
        End Set
    End Property
    Public Property dkblue() As Integer
        Get
            dkblue = mvardkblue
        End Get
        Set
            mvardkblue = value
        End Set
    End Property
    Public Property Blue() As Integer
        Get
            Blue = mvarBlue
        End Get
        Set
            mvarBlue = value
        End Set
    End Property
    Public Property dkgray() As Integer
        Get
            dkgray = mvardkgray
        End Get
        Set
            mvardkgray = value
        End Set
    End Property
    Public Property dkgreen() As Integer
        Get
            dkgreen = mvardkgreen
        End Get
        Set
            mvardkgreen = value
        End Set
    End Property
    Public Property green() As Integer
        Get
            green = mvargreen
        End Get
        Set
            mvargreen = value
        End Set
    End Property
    Public Property lt2green() As Integer
        Get
            lt2green = mvarlt2green
        End Get
        Set
            mvarlt2green = value
        End Set
    End Property
    Public Property lt1green() As Integer
        Get
            lt1green = mvarlt1green
        End Get
        Set
            mvarlt1green = value
        End Set
    End Property
    Public Property ltorange() As Integer
        Get
            ltorange = mvarltorange
        End Get
        Set
            mvarltorange = value
        End Set
    End Property
    Public Property ltred() As Integer
        Get
            ltred = mvarltred
        End Get
        Set
            mvarltred = value
        End Set
    End Property
    Public Property Gray() As Integer
        Get
            Gray = mvarGray
        End Get
        Set
            mvarGray = value
        End Set
    End Property
    ''' <summary>
    ''' The role properties below expose fields that start at 0. A caller that wants fault_c to show
    ''' as red has to copy red into it after construction.
    ''' </summary>
    Public Property user_c() As Integer
        Get
            user_c = mvaruser_c
        End Get
        Set
            mvaruser_c = value
        End Set
    End Property
    Public Property initiate_c() As Integer
        Get
            initiate_c = mvarinitiate_c
        End Get
        Set
            mvarinitiate_c = value
        End Set
    End Property
    Public Property fault_c() As Integer
        Get
            fault_c = mvarfault_c
        End Get
        Set
            mvarfault_c = value
        End Set
    End Property
    Public Property online_c() As Integer
        Get
            online_c = mvaronline_c
        End Get
        Set
            mvaronline_c = value
        End Set
    End Property
    Public Property mode_c() As Integer
        Get
            mode_c = mvarmode_c
        End Get
        Set
            mvarmode_c = value
        End Set
    End Property
    Public Property ac_c() As Integer
        Get
            ac_c = mvarac_c
        End Get
        Set
            mvarac_c = value
        End Set
    End Property
    Public Property alarm_c() As Integer
        Get
            alarm_c = mvaralarm_c
        End Get
        Set
            mvaralarm_c = value
        End Set
    End Property
    Public Property vline_c() As Integer
        Get
            vline_c = mvarvline_c
        End Get
        Set
            mvarvline_c = value
        End Set
    End Property
    Public Property hline_c() As Integer
        Get
            hline_c = mvarhline_c
        End Get
        Set
            mvarhline_c = value
        End Set
    End Property
    Public Property highlight_c() As Integer
        Get
            highlight_c = mvarhighlight_c
        End Get
        Set
            mvarhighlight_c = value
        End Set
    End Property
    Public Property header_bc() As Integer
        Get
            header_bc = mvarheader_bc
        End Get
        Set
            mvarheader_bc = value
        End Set
    End Property
    Public Property header_fc() As Integer
        Get
            header_fc = mvarheader_fc
        End Get
        Set
            mvarheader_fc = value
        End Set
    End Property
    Public Property screen_fc() As Integer
        Get
            screen_fc = mvarscreen_fc
        End Get
        Set
            mvarscreen_fc = value
        End Set
    End Property
    Public Property screen_bc() As Integer
        Get
            screen_bc = mvarscreen_bc
        End Get
        Set
            mvarscreen_bc = value
        End Set
    End Property
    Public Property black() As Integer
        Get
            black = mvarblack
        End Get
        Set
            mvarblack = value
        End Set
    End Property
    ''' <summary>
    ''' Fills the palette. The literals put red in the low byte, green in the middle byte and blue
    ''' in the high byte: red is &amp;HFF, green is &amp;HFF00 and Blue is &amp;HFF0000. A mix such
    ''' as purple, &amp;HFF00FF, therefore has both its red and blue bytes at FF.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()

        ' Each line writes through a property setter to its own field, and no value depends on
        ' another, so these lines can be reordered freely.
        black = &H0 '0
        ltred = &H8080FF '8421631
        red = &HFF '255
        ltorange = &H80C0FF '8438015
        Dim ltyellow As Integer
        ltyellow = &H80FF '33023
        lt1green = &HC0FFC0 '12648384
        lt2green = &H80FF80 '8454016
        green = &HFF00 '65280
        dkgreen = &H8000 '32768
        ' &H808080 sets all three colour bytes to &H80, half intensity, giving the grey tone.
        dkgray = &H808080 '8421504
        Dim dkbrown As Integer
        dkbrown = &H404040 '4210752
        Blue = &HFF0000 ' 16711680
        dkblue = &H800000 '8388608
        lt1purple = &HFFC0C0 ' 16761024
        lt2purple = &HFF8080 '16744576
        purple = &HFF00FF '16711935
        dkpurple = &H800080 '8388736
        ltviolet = &HFF80FF '16744703
        ' &HFFFF00 combines the full green byte (&HFF00) with the full blue byte (&HFF0000).
        ' Yellow below, &HFFFF, combines red and green instead.
        cyan = &HFFFF00
        dkcyan = &H808000 '8421376
        yellow = &HFFFF
        white = &HFFFFFF

    End Sub
    ''' <summary>
    ''' Calling Class_Initialize_Renamed here is what gives a new object its palette; without this
    ''' call every colour property would read 0.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
End Class
