Imports dramevel.bi.et.common.appl

''' <summary>Jobs H1-H8: the host interface of the designer.</summary>
<TestFixture>
Public Class HostApiTests

    <Test>
    Public Sub RunOfflineShowsTheDefaultDataProvider()
        NewStore()
        Dim lSections As Integer = 0
        RunDesigner(Sub(d) d.Run(True), Sub(f) lSections = RDReportCommon.QueryCollection.Count)
        Assert.AreEqual(1, lSections)
    End Sub
End Class
