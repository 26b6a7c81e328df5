' Declares a section with a type string, row patterns and rules.
Imports dramevel.bi.et.common
Imports dramevel.bi.et.shared.tools

Interface IRD_Section
    Property Type() As String
    Property RowPatterns() As RDRowpatterns
    Property Rules() As RDRules
End Interface
