' A user control with six buttons, one for each border choice (all, none, left, right, top and
' bottom). Each click stores the matching orientation and raises SetBorder with it, so the host
' can apply that border. The last choice can be read back through BorderSelected. Setting that
' property only stores the value; it raises no event and changes no button.
Partial Public Class EditBorderCtl
    Inherits System.Windows.Forms.UserControl

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#Region "Event Declaractions"
    ''' <summary>
    ''' Raised after each button click, carrying the orientation just stored, which is the same
    ''' value BorderSelected then returns.
    ''' </summary>
    Public Event SetBorder(ByVal iBorderSel As RDReportCommon.eBorderOrientation)
#End Region

#Region "Properties"
    Public Property BorderSelected() As RDReportCommon.eBorderOrientation
        Set(ByVal Value As RDReportCommon.eBorderOrientation)
            pBorderSelected = Value
        End Set
        Get
            BorderSelected = pBorderSelected
        End Get
    End Property
#End Region

#Region "Member Variables"
    ''' <summary>
    ''' Holds the last orientation chosen; until a click or a property set, it keeps the enum's zero
    ''' default.
    ''' </summary>
    Private pBorderSelected As RDReportCommon.eBorderOrientation
#End Region

#Region "Form Events"
    ''' <summary>
    ''' Icons are taken from the shared image list when the control loads, by fixed positions, so
    ''' they only appear correctly if that list already holds them at those indices.
    ''' </summary>
    Private Sub EditBorderCtl_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        BorderAll.ImageList = RDCommon.GlobalImageList
        BorderAll.ImageIndex = 178
        BorderNone.ImageList = RDCommon.GlobalImageList
        BorderNone.ImageIndex = 177
        BorderRight.ImageList = RDCommon.GlobalImageList
        BorderRight.ImageIndex = 179
        BorderLeft.ImageList = RDCommon.GlobalImageList
        BorderLeft.ImageIndex = 176
        BorderTop.ImageList = RDCommon.GlobalImageList
        BorderTop.ImageIndex = 180
        BorderBottom.ImageList = RDCommon.GlobalImageList
        BorderBottom.ImageIndex = 174

    End Sub

    Private Sub BorderAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BorderAll.Click
        ' The field is set before the event is raised, so a handler reading BorderSelected sees
        ' the new choice.
        pBorderSelected = RDReportCommon.eBorderOrientation.All
        RaiseEvent SetBorder(pBorderSelected)
    End Sub

    Private Sub BorderLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BorderLeft.Click
        pBorderSelected = RDReportCommon.eBorderOrientation.Left
        RaiseEvent SetBorder(pBorderSelected)
    End Sub

    Private Sub BorderRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BorderRight.Click
        pBorderSelected = RDReportCommon.eBorderOrientation.Right
        RaiseEvent SetBorder(pBorderSelected)
    End Sub
    Private Sub BorderTop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BorderTop.Click
        pBorderSelected = RDReportCommon.eBorderOrientation.Top
        RaiseEvent SetBorder(pBorderSelected)
    End Sub
    Private Sub BorderBottom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BorderBottom.Click
        pBorderSelected = RDReportCommon.eBorderOrientation.Bottom
        RaiseEvent SetBorder(pBorderSelected)
    End Sub
    Private Sub BorderNone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BorderNone.Click

        pBorderSelected = RDReportCommon.eBorderOrientation.None
        RaiseEvent SetBorder(pBorderSelected)

    End Sub
#End Region

End Class
