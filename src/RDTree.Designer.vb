Imports System.ComponentModel

Partial Public Class RDTree
    Inherits Syncfusion.Windows.Forms.Tools.TreeViewAdv

    ''' <summary>Clean up any resources being used.</summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not components Is Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>Required designer variable.</summary>
    Private components As IContainer = Nothing

#Region "Windows Form Designer generated code"
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub
#End Region

End Class
