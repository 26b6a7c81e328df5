' Adds no members; construction and all behaviour come from RDbElements.
Option Strict Off
Option Explicit On
Public Class RDCellComponents
	Inherits RDbElements
	
	
	Public Sub New()
		MyBase.New()
	End Sub
End Class
