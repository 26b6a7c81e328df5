Option Explicit On
Option Strict On

Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.Communication

Namespace Info
    ''' -----------------------------------------------------------------------------
    '''   Project : dramevel.bi.et.ReportDesigner.Info
    '''   Module : Backend
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This class tells which release level the backend has, so that features and file formats
    ''' can follow it.
    ''' </summary>
    ''' <remarks>
    ''' The level is the server version of the connection, five digits "RRESS": release RR (70 is
    ''' 7.0), enhancement package E and support package SS. "70010" is 7.0 SP10, "70118" is 7.0
    ''' EHP1 SP18. A level is reached when the server version is not smaller (compared as text, as
    ''' the other version checks do). Offline the backend counts as the newest level, so offline
    ''' editing offers every feature; online without a connection it counts as the oldest.
    ''' </remarks>
    ''' <methods>
    ''' isMinimumSP10, isMinimumSP12, isMinimumSP15, isEHPMinSP
    ''' </methods>
    Public Class Backend

        Public Shared ReadOnly Property isMinimumSP10() As Boolean
            Get
                Return IsAtLeast("70010")
            End Get
        End Property

        Public Shared ReadOnly Property isMinimumSP12() As Boolean
            Get
                Return IsAtLeast("70012")
            End Get
        End Property

        Public Shared ReadOnly Property isMinimumSP15() As Boolean
            Get
                Return IsAtLeast("70015")
            End Get
        End Property

        ''' <summary>True when the backend has at least the given level, e.g. RDConstants.gcEHP1_SP18.</summary>
        Public Shared Function isEHPMinSP(ByVal iLevel As String) As Boolean
            Return IsAtLeast(iLevel)
        End Function

        Private Shared Function IsAtLeast(ByVal iLevel As String) As Boolean
            If RDCommon.Offline Then Return True
            Try
                If CommunicationFactory.SAPConnection Is Nothing Then Return False
                Dim lVersion As String = CommunicationFactory.SAPConnection.ServerVersion
                If String.IsNullOrEmpty(lVersion) Then Return False
                Return String.CompareOrdinal(lVersion, iLevel) >= 0
            Catch ex As Exception
                Log.Debug.Exception(ex)
                Return False
            End Try
        End Function

    End Class
End Namespace
