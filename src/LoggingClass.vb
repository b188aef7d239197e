Imports System.Threading

''' <summary>
''' Writes date-stamped trace lines at a level read from the shared control file.
''' </summary>
<System.Serializable()> Public Class LoggingClass
    Private LogMessage As String

    Private WorkflowTitle As String

    Public Enum LoggingLevelEnum As Integer
        Information = 0 'Info, warnings and errors
        Warning = 1 'Warnings and errors
        Errors = 2 'Just errors (Default)
        None = 99 'No logging level set - retreive from Control file
    End Enum

    Private mLoggingLevel As LoggingLevelEnum = LoggingLevelEnum.None

    Dim mControlFile As T4FIMcontrolFileClass

    ''' <summary>
    ''' Create a logging object
    ''' </summary>
    ''' <param name="pLoggingMessage">Logging context - usually the Workflow name</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal pLoggingMessage As String, ByVal controlFile As T4FIMcontrolFileClass)
        LogMessage = pLoggingMessage
        mControlFile = controlFile
    End Sub

    ''' <summary>
    ''' Simple log file manager.  Write to a log file.  Concurrently thread safe.
    ''' </summary>
    ''' <param name="message">Text of message to write to the log file</param>
    ''' <remarks></remarks>
    Public Sub log(ByVal message As String, Optional ByVal loggingLevel As LoggingLevelEnum = LoggingLevelEnum.Information)

        ' An empty or Nothing context turns logging off for this instance.
        If LogMessage <> "" Then

            ' The level is read from the control file once per instance and then cached, so later
            ' edits to the file are not seen by this object.
            If mLoggingLevel = LoggingLevelEnum.None Then
                'Get the logging level
                Dim logOptions As String = String.Format("Valid settings are: {0}, {1}, {2}", LoggingLevelEnum.Errors.ToString, LoggingLevelEnum.Warning.ToString, LoggingLevelEnum.Information.ToString)
                Dim logSetting As String = mControlFile.getSetting("LoggingLevel", LoggingLevelEnum.Errors.ToString, logOptions).ToLower
                If logSetting = LoggingLevelEnum.Errors.ToString.ToLower Then
                    mLoggingLevel = LoggingLevelEnum.Errors
                ElseIf logSetting = LoggingLevelEnum.Warning.ToString.ToLower Then
                    mLoggingLevel = LoggingLevelEnum.Warning
                ElseIf logSetting = LoggingLevelEnum.Information.ToString.ToLower Then
                    mLoggingLevel = LoggingLevelEnum.Information
                Else
                    ' An unknown setting falls back to Errors.
                    mLoggingLevel = LoggingLevelEnum.Errors
                End If
            End If

            ' This relies on the enum order. Errors (2) passes every configured level, and
            ' Information (0) passes only when the level is Information.
            If loggingLevel < mLoggingLevel Then Exit Sub

            Dim thisMutex As Mutex = Nothing
            Dim mutexAcquired As Boolean = False
            Dim logFileName As String = ""
            Try

                Dim dateCode As String = Now.ToString("yyyy-MM-dd")
                ' One file per day, for example C:\FIMProject\logs\2024-01-31-trace.txt.
                logFileName = String.Format("C:\FIMProject\logs\{0}-trace.txt", dateCode)

                ' The mutex name comes from the file name, so every writer to the same day's file
                ' shares one lock.
                Dim uniqueMutex As String = "VELBERIO_MUTEX:" & logFileName
                'Mutex names are not allowed to have back slashes - change for a dash
                uniqueMutex = uniqueMutex.Replace("\", "-")
                thisMutex = New Mutex(False, uniqueMutex)
                thisMutex.WaitOne()
                ' This flag lets Finally release the mutex only when WaitOne returned.
                mutexAcquired = True

                If Not System.IO.Directory.Exists("C:\FIMProject\logs\") Then
                    System.IO.Directory.CreateDirectory("C:\FIMProject\logs\")
                End If

                System.IO.File.AppendAllText(logFileName, String.Format("{0} {1}-{2}: {3}" & vbCrLf, Now.ToString("yyyy-MM-dd HH:mm:ss"), "FenvaRa Function Evaluator v4.0.0.1", LogMessage, message))

            Catch ex As System.Exception
                Try
                    'log the error in the event viewer
                    System.Diagnostics.EventLog.WriteEntry("FenvaRa Function Evaluator v4.0.0.1", String.Format("Problem writing to the log file '{0}' - {1}", logFileName, ex.Message), EventLogEntryType.Error)
                Catch ex2 As Exception
                    ' A failure to write the event log must not replace the original exception.
                End Try
                ' After the event log entry, the original exception still reaches the caller.
                Throw

            Finally
                If mutexAcquired Then thisMutex.ReleaseMutex()
                If thisMutex IsNot Nothing Then thisMutex.Close()
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Writes a message to a datafile - not mutexed so this is the only place it is called from and keeps re-entrancy down
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <param name="message"></param>
    ''' <remarks></remarks>
    Public Shared Sub logDataWithoutMutex(ByVal fileName As String, ByVal message As String)
        ' The control file class calls this from its catch block while it holds its own mutex.
        System.IO.File.AppendAllText(fileName, String.Format("{0}: {1}" & vbCrLf, Now.ToString("yyyy-MM-dd HH:mm:ss"), message))
    End Sub


    Public Sub throwException(ByVal ex As Exception)
        ' Only the text and the stack trace carry over; the original exception is not attached as
        ' the inner exception.
        Dim errorMessage As String = ex.Message & "-" & ex.StackTrace
        ' The message is logged at Errors, so it is written under every configured level.
        log("EXCEPTION: " & errorMessage, LoggingLevelEnum.Errors)
        ' This method never returns normally.
        Throw New InvalidOperationException(errorMessage)
    End Sub


End Class
