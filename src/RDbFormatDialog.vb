Imports System.ComponentModel
Imports System.Resources
Partial Public Class RDbFormatDialog
    Inherits System.Windows.Forms.UserControl

#Region " Windows Form Designer generated code "

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lblFontForeColor As System.Windows.Forms.Label
    Friend WithEvents btnFontForeColorSelect As System.Windows.Forms.Button

    ''' <summary>
    ''' InitializeComponent must run first; until it does, every WithEvents control field is
    ''' Nothing and any handler or property touching one would fail.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' components is only disposed when disposing is True, because on the finalizer path
        ' other managed objects may already be gone.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

    Private mFormat As RDFormat
    Private mBorderCellStyle As RDCellStyle

    ''' <summary>
    ''' The format the dialog edits; the preview cell shows the same object.
    ''' </summary>
    Public Property Format() As RDFormat
        Get
            Return mFormat
        End Get
        Set(ByVal value As RDFormat)
            mFormat = value
            pnlPreview.Format = value
        End Set
    End Property

    ''' <summary>
    ''' The inner lines of a multi-cell selection: Top holds the horizontal line and Left the
    ''' vertical one. Created empty (every UserDefined flag False) on first use.
    ''' </summary>
    Public Property InternalBordersStyle() As RDCellStyle
        Get
            If mBorderCellStyle Is Nothing Then
                mBorderCellStyle = New RDCellStyle
            End If
            Return mBorderCellStyle
        End Get
        Set(ByVal value As RDCellStyle)
            mBorderCellStyle = value
        End Set
    End Property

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
