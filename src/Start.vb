Imports dramevel.bi.et.Communication

''' <summary>
''' The start of the program. It plays the part of the host tool that calls the designer through
''' its host interface (IReportDesigner): it reads the command line, logs on to the backend unless
''' offline, runs the designer and prints what the host reads back after the designer closes.
''' Command line: [/offline] [/report:NAME] [/query:NAME [/infoprovider:NAME]] [/queryview:NAME]
''' [/wad [/datasource:QUERY|QUERY_VIEW:TECHNAME:COOKIE ...]]
''' </summary>
Module Start

    <STAThread()>
    Public Sub Main(ByVal iArgs() As String)
        Dim lArgs As New Collections.Specialized.NameValueCollection
        For Each lArg As String In iArgs
            Dim lPos As Integer = lArg.IndexOf(":"c)
            If lPos < 0 Then
                lArgs.Add(lArg.TrimStart("/"c, "-"c).ToLower, "")
            Else
                lArgs.Add(lArg.Substring(0, lPos).TrimStart("/"c, "-"c).ToLower, lArg.Substring(lPos + 1))
            End If
        Next

        If lArgs("offline") Is Nothing Then CommunicationFactory.LogOn()

        Dim lDesigner As New RDbReportDesigner
        AddHandler lDesigner.Initialized, Sub(iSender As Object, iE As EventArgs) Console.WriteLine("Initialized")
        If lArgs("report") IsNot Nothing Then lDesigner.ReportName = lArgs("report")

        If lArgs("wad") IsNot Nothing Then
            Dim lSources As New ArrayList
            For Each lSource As String In If(lArgs.GetValues("datasource"), New String() {})
                Dim lParts() As String = lSource.Split(":"c)
                Dim lDataSource As New WAD.hosted.IMultiDataProviderHostedForm.DataSource
                lDataSource.DPType = CType([Enum].Parse(GetType(WAD.hosted.IMultiDataProviderHostedForm.DataSource.EnumDPType), lParts(0), True), WAD.hosted.IMultiDataProviderHostedForm.DataSource.EnumDPType)
                lDataSource.TechName = lParts(1)
                If lParts.Length > 2 Then lDataSource.Cookie = lParts(2)
                lSources.Add(lDataSource)
            Next
            lDesigner.DATA_SOURCES_MAPPING = lSources.ToArray(GetType(WAD.hosted.IMultiDataProviderHostedForm.DataSource))
            lDesigner.RunFromWAD()
            For Each lDataSource As WAD.hosted.IMultiDataProviderHostedForm.DataSource In lDesigner.DATA_SOURCES_MAPPING
                Console.WriteLine("DataSource=" & lDataSource.DPType.ToString & ":" & lDataSource.TechName & ":" & CStr(lDataSource.Cookie))
            Next
        ElseIf lArgs("offline") IsNot Nothing Then
            lDesigner.Run(True)
        ElseIf lArgs("query") IsNot Nothing Then
            lDesigner.Run(lArgs("query"), If(lArgs("infoprovider"), ""))
        ElseIf lArgs("queryview") IsNot Nothing Then
            lDesigner.Run(lArgs("queryview"))
        Else
            lDesigner.Run()
        End If

        Console.WriteLine("ReportName=" & lDesigner.ReportName)
        Console.WriteLine("ReportText=" & lDesigner.ReportText)
        Console.WriteLine("ReportHeight=" & lDesigner.ReportHeight)
        Console.WriteLine("ReportWidth=" & lDesigner.ReportWidth)
    End Sub

End Module
