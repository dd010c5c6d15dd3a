''' <summary>
''' Numeric codes for database kinds, where PostgreSql becomes 5 after MariaDB, and combinable
''' pan/tilt/zoom flags.
''' </summary>
Public Enum DatabaseType
	Undefined
	SqlServer
	MariaDB = 4
	PostgreSql
End Enum

<Flags()> Friend Enum PtzCapabilities
	None = 0
	Pan = 1
	Tilt = 2
	Zoom = 4
End Enum
