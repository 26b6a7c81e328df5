' Stand-in for the ActiveX chart wizard control (AxSAPCHARTCONTROLLib.AxChartControl), without COM:
' a plain control that keeps the chart customizing XML and the data shape it is given, lets the
' user pick the chart type, draws a simple preview and hands the customizing back as UTF-8 XML.
Imports System.ComponentModel
Imports System.Text
Imports System.Xml

Namespace AxSAPCHARTCONTROLLib

    Public Class AxChartControl
        Inherits Control
        Implements ISupportInitialize

        Private Shared ReadOnly cPageNames As String() = {"Chart Type", "Data", "Series", "Axes", "Titles", "Legend"}
        Private Shared ReadOnly cTypes As String() = {"Columns", "Bars", "Lines", "Pie"}
        Private Shared ReadOnly cColors As Color() = {Color.SteelBlue, Color.DarkOrange, Color.SeaGreen, Color.Firebrick, Color.MediumPurple, Color.Goldenrod}

        Private mDoc As XmlDocument
        Private ReadOnly mDefaults As New List(Of String())          ' settings made before SetCustomizing
        Private ReadOnly mControlSettings As New Dictionary(Of String, String)
        Private mSeries, mPoints As Integer
        Private mPage As Integer = 1
        Private mWizard As Boolean
        Private ReadOnly mType As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(8, 28), .Width = 160}

        Public Sub New()
            mDoc = New XmlDocument()
            mDoc.LoadXml("<ChartCustomizing><GlobalSettings ChartType=""Columns"" /></ChartCustomizing>")
            DoubleBuffered = True
            ResizeRedraw = True
            BackColor = SystemColors.Window
            mType.Items.AddRange(cTypes)
            mType.SelectedIndex = 0
            AddHandler mType.SelectedIndexChanged, Sub() Apply("GlobalSettings", "ChartType", CStr(mType.SelectedItem))
            Controls.Add(mType)
        End Sub

        Public Property Language() As String
        ''' <summary>
        ''' In this class OcxState and ContainingControl are plain stored properties that nothing
        ''' here reads. On an AxHost-based ActiveX wrapper, OcxState holds the control's persisted
        ''' ActiveX state and ContainingControl names the container that hosts it.
        ''' </summary>
        Public Property OcxState() As AxHost.State
        Public Property ContainingControl() As ContainerControl

        ''' <summary>Section "Control" configures this control; every other section is part of the customizing.</summary>
        Public Sub SetProperty(ByVal iSection As String, ByVal iName As String, ByVal iValue As String)
            If iSection = "Control" Then
                mControlSettings(iName) = iValue
            Else
                mDefaults.Add(New String() {iSection, iName, iValue})
                Apply(iSection, iName, iValue)
            End If
        End Sub

        Private Sub Apply(ByVal iSection As String, ByVal iName As String, ByVal iValue As String)
            Dim lSection As XmlElement = CType(mDoc.DocumentElement.SelectSingleNode(iSection), XmlElement)
            If lSection Is Nothing Then lSection = CType(mDoc.DocumentElement.AppendChild(mDoc.CreateElement(iSection)), XmlElement)
            lSection.SetAttribute(iName, iValue)
            Invalidate()
        End Sub

        ''' <summary>Takes over a customizing; earlier settings it does not contain are kept.</summary>
        Public Sub SetCustomizing(ByVal iXml As String)
            Dim lDoc As New XmlDocument()
            lDoc.LoadXml(iXml)
            mDoc = lDoc
            For Each lSetting As String() In mDefaults
                Dim lSection As XmlElement = CType(mDoc.DocumentElement.SelectSingleNode(lSetting(0)), XmlElement)
                If lSection Is Nothing OrElse Not lSection.HasAttribute(lSetting(1)) Then Apply(lSetting(0), lSetting(1), lSetting(2))
            Next
            Dim lIndex As Integer = Array.IndexOf(cTypes, ChartType)
            If lIndex >= 0 Then mType.SelectedIndex = lIndex Else Apply("GlobalSettings", "ChartType", CStr(mType.SelectedItem))
            Invalidate()
        End Sub

        ''' <summary>The customizing XML in the encoding named by iEncoding (UTF-8 when none is named).</summary>
        Public Function GetCustomizing(ByRef iGetParam As Object, ByRef iEncoding As Object, ByRef iIgnoreDefaults As Object) As Byte()
            Dim lEncoding As Encoding = Encoding.UTF8
            If TypeOf iEncoding Is String AndAlso CStr(iEncoding) <> "" Then lEncoding = Encoding.GetEncoding(CStr(iEncoding))
            Return lEncoding.GetBytes(mDoc.DocumentElement.OuterXml)
        End Function

        ''' <summary>The shape of the data: number of series and of data points (categories).</summary>
        Public Sub CreateData(ByVal iSeries As Short, ByVal iPoints As Short)
            mSeries = iSeries
            mPoints = iPoints
            Invalidate()
        End Sub

        Public ReadOnly Property DataCategoryCount() As Integer
            Get
                Return mPoints
            End Get
        End Property

        ''' <summary>Goes to a wizard page (1 to 6) and returns the page shown.</summary>
        Public Function PageWizard(ByVal iPage As Integer) As Integer
            mPage = Math.Max(1, Math.Min(cPageNames.Length, iPage))
            UpdateView()
            Return mPage
        End Function

        Public Sub RaiseWizard()
            mWizard = True
            UpdateView()
        End Sub

        Public Sub FinishWizard()
            mWizard = False
            UpdateView()
        End Sub

        Private Sub UpdateView()
            mType.Visible = Not mWizard OrElse mPage = 1
            Invalidate()
        End Sub

        Private ReadOnly Property ChartType() As String
            Get
                Dim lNode As XmlNode = mDoc.DocumentElement.SelectSingleNode("GlobalSettings/@ChartType")
                Return If(lNode Is Nothing, cTypes(0), lNode.Value)
            End Get
        End Property

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim g As Graphics = e.Graphics
            Dim lSeries As Integer = Math.Max(1, Math.Max(mSeries, mDoc.SelectNodes("//Series[@id]").Count))
            Dim lPoints As Integer = Math.Max(3, mPoints)
            Dim lTitle As String = If(mWizard, String.Format("Chart wizard - step {0} of {1}: {2}", mPage, cPageNames.Length, cPageNames(mPage - 1)), "Chart settings")
            g.DrawString(lTitle & "    (" & ChartType & ", " & lSeries & " series, " & lPoints & " points)", Font, Brushes.Black, 8, 8)
            Dim lArea As New Rectangle(8, 60, Math.Max(10, Width - 140), Math.Max(10, Height - 70))
            g.DrawRectangle(Pens.Gray, lArea)
            Dim lMax As Single = 12
            For s As Integer = 0 To lSeries - 1                  ' legend
                Using lBrush As New SolidBrush(cColors(s Mod cColors.Length))
                    g.FillRectangle(lBrush, lArea.Right + 10, lArea.Top + s * 18, 12, 12)
                End Using
                g.DrawString("Series " & (s + 1), Font, Brushes.Black, lArea.Right + 26, lArea.Top + s * 18)
            Next
            For p As Integer = 0 To lPoints - 1
                For s As Integer = 0 To lSeries - 1
                    Dim lValue As Integer = (s * 7 + p * 5) Mod 9 + 2  ' placeholder values: the control gets no data
                    Using lBrush As New SolidBrush(cColors(If(ChartType = "Pie", p, s) Mod cColors.Length))
                        Select Case ChartType
                            Case "Bars"
                                Dim lH As Single = lArea.Height / CSng(lPoints * lSeries)
                                g.FillRectangle(lBrush, lArea.Left, lArea.Top + (p * lSeries + s) * lH, lArea.Width * lValue / lMax, lH * 0.8F)
                            Case "Lines"
                                Dim lX As Single = lArea.Left + lArea.Width * (p + 0.5F) / lPoints
                                g.FillEllipse(lBrush, lX - 3, lArea.Bottom - lArea.Height * lValue / lMax - 3, 6, 6)
                                If p > 0 Then
                                    Dim lPrev As Integer = (s * 7 + (p - 1) * 5) Mod 9 + 2
                                    Using lPen As New Pen(lBrush.Color, 2)
                                        g.DrawLine(lPen, lX - lArea.Width / CSng(lPoints), lArea.Bottom - lArea.Height * lPrev / lMax, lX, lArea.Bottom - lArea.Height * lValue / lMax)
                                    End Using
                                End If
                            Case "Pie"
                                If s = 0 Then g.FillPie(lBrush, lArea.Left + 10, lArea.Top + 10, Math.Min(lArea.Width, lArea.Height) - 20, Math.Min(lArea.Width, lArea.Height) - 20, 360.0F * p / lPoints, 360.0F / lPoints)
                            Case Else
                                Dim lW As Single = lArea.Width / CSng(lPoints * lSeries)
                                Dim lH As Single = lArea.Height * lValue / lMax
                                g.FillRectangle(lBrush, lArea.Left + (p * lSeries + s) * lW, lArea.Bottom - lH, lW * 0.8F, lH)
                        End Select
                    End Using
                Next
            Next
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
