''' <summary>
''' The sections of the last grouping level of a query report (see RDGroup.isDetail).
''' </summary>
Public Class RDSections
    Inherits RDbElements

End Class
