' Stand-in for the maker's application log (dramevel.bi.et.common.appl.Log): leveled messages,
' debug/trace failure reports that never throw, and the unit-test channel (scripted answers in
' Trace.Unit.InputString, messages for the test in Trace.Unit.SomethingToSay).
' Settings (appSettings of the running program's .config file):
'   TRACE_LEVEL  the highest Level that is written, by name or number (default Warning)
'   LOG_FILE     the log file (default <temp folder>/dramevel.bi.et.log)
Imports System.Configuration
Imports System.IO

Namespace dramevel.bi.et.common.appl

    Public Class Log

        ''' <summary>Ordered from the most severe to the most verbose: a message is written when
        ''' its level is at most TraceLevel, so "TraceLevel >= X" means "at least as verbose as X".</summary>
        Public Enum Level
            L_ERROR = 1
            [Error] = 2
            Warning = 3
            WarningMode = 4
            Notice = 5
            Information = 6
            Info = 7
            InfoMode = 8
            InOut = 9
            MethodParameter = 10
            Trace = 11
            Debug = 12
            DebugInfo = 13
            UnitTestMode = 14
        End Enum

        Private Shared ReadOnly cLock As New Object
        Private Shared mTraceLevel As Level = ReadLevel()
        Private Shared ReadOnly cFile As String = If(Setting("LOG_FILE"), Path.Combine(Path.GetTempPath(), "dramevel.bi.et.log"))

        Private Shared Function Setting(ByVal iKey As String) As String
            Try
                Dim lValue As String = ConfigurationManager.AppSettings(iKey)
                If lValue <> "" Then Return lValue
            Catch
            End Try
            Return Nothing
        End Function

        Private Shared Function ReadLevel() As Level
            Dim lLevel As Level
            If [Enum].TryParse(Setting("TRACE_LEVEL"), True, lLevel) Then Return lLevel
            Return Level.Warning
        End Function

        Public Shared Property TraceLevel() As Level
            Get
                Return mTraceLevel
            End Get
            Set(ByVal value As Level)
                mTraceLevel = value
            End Set
        End Property

        Public Shared ReadOnly Property LogFile() As String
            Get
                Return cFile
            End Get
        End Property

        Public Shared Sub Push(ByVal iLevel As Level, ByVal iMessage As String, Optional ByVal iExtra As Object = Nothing)
            If iLevel > mTraceLevel Then Exit Sub
            Dim lLine As String = String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} [{1}] {2}", DateTime.Now, iLevel, iMessage)
            If iExtra IsNot Nothing Then lLine &= " | " & iExtra.ToString()
            Try
                System.Diagnostics.Trace.WriteLine(lLine)
                SyncLock cLock
                    File.AppendAllText(cFile, lLine & Environment.NewLine)
                End SyncLock
            Catch
                ' logging never throws
            End Try
        End Sub

        Public Shared Sub Push(ByVal iMessage As String)
            Push(Level.Info, iMessage)
        End Sub

        Public Shared Sub Push(ByVal iMessage As String, ByVal iDetail As String)
            Push(Level.Info, iMessage & " " & iDetail)
        End Sub

        Private Shared Sub Report(ByVal iKind As String, ByVal iMessage As String, ByVal iDetail As String)
            If iDetail <> "" Then iMessage &= " (" & iDetail & ")"
            Push(Level.L_ERROR, iKind & ": " & iMessage & Environment.NewLine & Environment.StackTrace)
        End Sub

        ''' <summary>Failure reports: written to the log at the most severe level; never throw, never show a dialog.</summary>
        Public Class Debug
            Public Shared Sub Assert(ByVal iCondition As Boolean, ByVal iMessage As String, Optional ByVal iDetail As String = Nothing)
                If Not iCondition Then Report("ASSERT", iMessage, iDetail)
            End Sub

            Public Shared Sub Exception(ByVal iException As System.Exception, Optional ByVal iMessage As String = Nothing)
                Report("EXCEPTION", If(iException Is Nothing, "(none)", iException.ToString()), iMessage)
            End Sub

            Public Shared Sub Fail(ByVal iMessage As String, Optional ByVal iDetail As String = Nothing)
                Report("FAIL", iMessage, iDetail)
            End Sub

            Public Shared Sub StopHere(ByVal iMessage As String)
                Report("STOP", iMessage, Nothing)
            End Sub
        End Class

        ''' <summary>The same reports as Debug, plus the unit-test switch and channel.</summary>
        Public Class Trace
            Inherits Debug

            ''' <summary>Set by tests and the trace runner: no dialogs, answers come from Unit.InputString.</summary>
            Public Shared Property UnitTestsMode() As Boolean

            Private Shared ReadOnly cUnit As New UnitChannel

            Public Shared ReadOnly Property Unit() As UnitChannel
                Get
                    Return cUnit
                End Get
            End Property
        End Class

        ''' <summary>The unit-test channel: InputString holds the scripted answers (several separated
        ''' by "\"), SomethingToSay the last message the program gave instead of a dialog.</summary>
        Public Class UnitChannel
            Private mSay As String = ""
            Public Property InputString() As String = ""

            Public Property SomethingToSay() As String
                Get
                    Return mSay
                End Get
                Set(ByVal value As String)
                    mSay = value
                    Push(Level.Info, "UNIT: " & value)
                End Set
            End Property
        End Class
    End Class

End Namespace
