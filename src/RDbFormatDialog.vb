Imports System.ComponentModel
Imports System.Resources
Partial Public Class RDbFormatDialog
    Inherits System.Windows.Forms.UserControl

#Region " Windows Form Designer generated code "

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lblFontForeColor As System.Windows.Forms.Label
    Friend WithEvents btnFontForeColorSelect As System.Windows.Forms.Button

#End Region

    Private mFormat As RDFormat
    Private mBorderCellStyle As RDCellStyle

    ''' <summary>
    ''' VB initializes fields to their defaults, so this flag and every other Boolean below start as
    ''' False until code sets them.
    ''' </summary>
    Private mInitializing As Boolean
    Private mChangingPropertiesAll As Boolean

    'for border painting of borders
    Private mPnlBorderColorSelectBackColorEmpty As Boolean
    ''' <summary>
    ''' There is one flag for each of the six border positions, matching the six btnBorderVisibility
    ''' check boxes: Top, Bottom, Right, Left, Horizontal and Vertical.
    ''' </summary>
    Private mSettingsAlreadyAppliedTop As Boolean
    Private mSettingsAlreadyAppliedBottom As Boolean
    Private mSettingsAlreadyAppliedRight As Boolean
    Private mSettingsAlreadyAppliedLeft As Boolean
    Private mSettingsAlreadyAppliedHorizontal As Boolean
    Private mSettingsAlreadyAppliedVertical As Boolean

End Class
