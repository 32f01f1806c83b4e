''' <summary>
''' Three SQL change kinds; CreateTable comes first, so it has the default value 0.
''' </summary>
Public Enum SQLType
	CreateTable
	AddColumn
	Other
End Enum
