' Reads the file version of the assembly that defines RDbReportDesigner, using reflection and
' FileVersionInfo. It returns the version's private (fourth) part as a revision number.
Option Explicit On
Option Strict On

Imports dramevel.bi.et.common.appl

Namespace Info
    ''' -----------------------------------------------------------------------------
    '''   Project : dramevel.bi.et.ReportDesigner.Info
    '''   Module : Frontend
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This class collects information about frontend code
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 30.11.2004	Created
    ''' </history>
    ''' <methods>
    ''' Revision
    ''' </methods>
    Public Class Frontend

        Public Shared Function Revision() As Integer
            Dim thisAssembly As System.Reflection.Assembly
            Dim v As FileVersionInfo = Nothing
            ' GetAssembly finds the assembly that holds the given type. Its Location gives the
            ' file path whose version resource is read.
            thisAssembly = System.Reflection.Assembly.GetAssembly(GetType(RDbReportDesigner))
            If (Not thisAssembly Is Nothing) Then
                v = FileVersionInfo.GetVersionInfo(thisAssembly.Location)
            Else
                Log.Trace.Fail("Assembly is Nothing. Not an option.", "")
                ' File version parts are never negative, so callers can tell this -1 apart from a
                ' real revision.
                Return -1
            End If
            Return v.FilePrivatePart
        End Function

    End Class
End Namespace
