Imports System.IO

''' <summary>
''' A simple logging utility class that writes log messages to a file.
''' </summary>
Public Class SimpleLogger
    ''' <summary>
    ''' All entries go to one "log.txt" in the given folder and are appended across runs.
    ''' Nothing here trims or rotates it.
    ''' </summary>
    Private ReadOnly _logFilePath As String

    ''' <summary>
    ''' Initializes a new instance of the <see cref="SimpleLogger"/> class.
    ''' </summary>
    ''' <param name="logFolderPath">The path to the folder where the log file will be created.</param>
    ''' <remarks>
    ''' Creates the log directory if it doesn't exist and sets the default log file path.
    ''' </remarks>
    Public Sub New(logFolderPath As String)
        ' Create the log directory if it doesn't exist
        If Not Directory.Exists(logFolderPath) Then
            ' CreateDirectory also creates missing parent folders. A failure here is not
            ' caught, so constructing the logger throws.
            Directory.CreateDirectory(logFolderPath)
        End If

        ' Default log file path
        _logFilePath = Path.Combine(logFolderPath, "log.txt")
    End Sub

    ''' <summary>
    ''' Logs an informational message.
    ''' </summary>
    ''' <param name="message">The message to log.</param>
    ''' <param name="source">The optional source name.</param>
    ''' <remarks>
    ''' This is the non-critical information message informer (System Initialization, Parameters Modification, etc.)
    ''' </remarks>
    Public Sub Info(message As String, Optional source As String = Nothing)
        WriteLog("INFO", message, source)
    End Sub

    ''' <summary>
    ''' Logs a warning message.
    ''' </summary>
    ''' <param name="message">The message to log.</param>
    ''' <param name="source">The optional source name.</param>
    ''' <remarks>
    ''' This is used for unexpected non-critical problems.
    ''' It can be used to mark a problem that needs an investigation but actually does not affect the behavior right now.
    ''' </remarks>
    Public Sub Warning(message As String, Optional source As String = Nothing)
        WriteLog("WARNING", message, source)
    End Sub

    ''' <summary>
    ''' Logs an error message with optional exception details.
    ''' </summary>
    ''' <param name="message">The error message to log.</param>
    ''' <param name="exceptionText">The optional stack trace of the exception.</param>
    ''' <param name="source">The optional source name.</param>
    ''' <remarks>
    ''' This kind of use indicates that the function or subroutine will not operate as expected.
    ''' </remarks>
    Public Sub [Error](message As String, Optional exceptionText As String = Nothing, Optional source As String = Nothing)
        Dim fullMessage As String = message
        ' Details are appended only when present. ValidateInputs passes Nothing, so its error
        ' entries carry no Details part.
        If Not String.IsNullOrEmpty(exceptionText) Then
            fullMessage = $"{message} | Details: {exceptionText}"
        End If
        WriteLog("ERROR", fullMessage, source)
    End Sub

    ''' <summary>
    ''' Logs a debug message.
    ''' </summary>
    ''' <param name="message">The debug message to log.</param>
    ''' <param name="source">The optional source name.</param>
    ''' <remarks>
    ''' Debug messages are used to track specific values of variables or parameters during each execution of a common instance of the code.
    ''' </remarks>
    Public Sub Debug(message As String, Optional source As String = Nothing)
        ' No level is filtered out, so Debug entries are written just like errors.
        WriteLog("DEBUG", message, source)
    End Sub

    ''' <summary>
    ''' Writes a log entry to the log file.
    ''' </summary>
    ''' <param name="level">The log level (INFO, WARNING, DEBUG, ERROR).</param>
    ''' <param name="message">The message to log.</param>
    ''' <param name="source">The optional source name.</param>
    Private Sub WriteLog(level As String, message As String, source As String)
        ' A failed write never reaches the caller. A modal message box blocks the calling
        ' thread until it is closed, and the entry is lost.
        Try
            Dim timestamp = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
            Dim sourcePart = If(String.IsNullOrEmpty(source), "", $" [{source}]")
            ' The format is "[yyyy-MM-dd HH:mm:ss] [LEVEL] [source] message" in local time to
            ' the second. The source bracket is omitted when no source is given.
            Dim logEntry = $"[{timestamp}] [{level}]{sourcePart} {message}"


            ' The lock serializes writes from threads sharing this instance. Other instances
            ' or processes writing the same file are not coordinated. The file is opened and
            ' closed for every entry.
            SyncLock Me
                File.AppendAllText(_logFilePath, logEntry & Environment.NewLine)
            End SyncLock

        Catch ex As Exception
            ' Prevent a crash when logging fails
            MessageBox.Show(ex.Message, "Logging Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
