#Region " Category "
Public Enum CategoryType
	Unknown = 0
	Catalog = 1
	Tag = 2
	''' <summary>
	''' Keyword is 4, not 3, so the values other than Unknown (1, 2 and 4) each occupy a separate
	''' bit.
	''' </summary>
	Keyword = 4
End Enum
#End Region
