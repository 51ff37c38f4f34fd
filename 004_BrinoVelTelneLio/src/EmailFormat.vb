' Nests a two-member enumeration in AllCRFunctions, with HTML as 0 and Text as 1.
Partial Public Class AllCRFunctions
Public Enum EmailFormat
	HTML = 0
	Text = 1
End Enum
End Class
