' Diagnostics2.LogProvider and LogManager: the wizard's error log (Pelvera.Office.Application.Logging.ErrorLog)
' under the names the wizard and its views call it by.
Imports Pelvera.Office.Application.Logging

Namespace Diagnostics2

Friend NotInheritable Class LogProvider
    Private Shared ReadOnly _instance As New LogProvider()

    Public Shared Function GetInstance() As LogProvider
        Return _instance
    End Function

    Public Sub Write(ByVal moduleName As String, ByVal methodName As String, ByVal messages As String())
        LogManager.GetLogger().Log(moduleName, methodName, messages)
    End Sub
End Class

End Namespace

''' <summary>
''' Hands out the active error log; entries are dropped while no log is open.
''' </summary>
Friend NotInheritable Class LogManager
    Public Shared Function GetLogger() As ErrorLogger
        Return New ErrorLogger(ErrorLog.ActiveErrorLogWriter)
    End Function
End Class

Friend NotInheritable Class ErrorLogger
    Implements IDisposable

    Private ReadOnly _writer As IErrorLogWriter

    ''' <summary>
    ''' The file of the log that Dispose closed last.
    ''' </summary>
    Private Shared _closedLogFile As String = String.Empty

    Friend Sub New(ByVal writer As IErrorLogWriter)
        Me._writer = writer
    End Sub

    Public Sub Log(ByVal moduleName As String, ByVal methodName As String, ByVal ParamArray messages As String())
        If Me._writer IsNot Nothing Then
            Me._writer.LogError(moduleName, methodName, messages)
        End If
    End Sub

    ''' <summary>
    ''' The file entries go to; once the log is closed, the file it wrote to (empty if none was open).
    ''' </summary>
    Public Function GetLoggerFilePath() As String
        If Me._writer Is Nothing OrElse Me._writer.ErrorLogFile Is Nothing Then
            Return _closedLogFile
        End If
        Return Me._writer.ErrorLogFile
    End Function

    ''' <summary>
    ''' Closes the log file; later entries are dropped, and GetLoggerFilePath still names the file.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Me._writer IsNot Nothing Then
            _closedLogFile = Me.GetLoggerFilePath()
            CType(Me._writer, IDisposable).Dispose()
            If ErrorLog.ActiveErrorLogWriter Is Me._writer Then
                ErrorLog.ActiveErrorLogWriter = Nothing
            End If
        End If
    End Sub
End Class
