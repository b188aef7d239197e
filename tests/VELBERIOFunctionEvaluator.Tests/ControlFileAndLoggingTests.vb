Imports Xunit

''' <summary>
''' The control file that sets the logging level, and the trace log that obeys it.
''' </summary>
Public Class ControlFileAndLoggingTests

    ''' <summary>
    ''' This path is shared by all tests in this class; the tests that write their own content
    ''' delete it again at the end.
    ''' </summary>
    Private Const CONTROL_FILE As String = "C:\FIMProject\T4FIMcontrolFile.xml"

    Public Sub New()
        TestFolder.Enter()
    End Sub

    Private Shared Function TraceFile() As String
        ' There is one trace file per day, named after today's date in yyyy-MM-dd form.
        Return String.Format("C:\FIMProject\logs\{0}-trace.txt", Now.ToString("yyyy-MM-dd"))
    End Function

    Private Shared Function TraceText() As String
        ' Gives an empty string while no trace file exists, so the Contains and DoesNotContain
        ' checks still work before anything has been logged.
        Return If(IO.File.Exists(TraceFile), IO.File.ReadAllText(TraceFile), "")
    End Function

    <Fact>
    Public Sub ControlFile_CreatesAMissingSettingWithItsDefaultAndComment()
        ' Deleting the file first makes getSetting create it, writing the default value and its
        ' comment.
        IO.File.Delete(CONTROL_FILE)
        Dim controlFile As New T4FIMcontrolFileClass
        Assert.Equal("Errors", controlFile.getSetting("LoggingLevel", "Errors", "Valid settings are: Errors"))
        Dim saved As String = IO.File.ReadAllText(CONTROL_FILE)
        Assert.Contains("<!-- Valid settings are: Errors -->", saved)
        Assert.Contains("<FenvaRa_Function_Evaluator>", saved)
        Assert.Contains("<LoggingLevel>Errors</LoggingLevel>", saved)
        ' The same instance then returns Warning, so getSetting reads the file again on each call
        ' rather than keeping the first value it saw.
        IO.File.WriteAllText(CONTROL_FILE, saved.Replace(">Errors<", ">Warning<"))
        Assert.Equal("Warning", controlFile.getSetting("LoggingLevel", "Errors"))
    End Sub

    <Fact>
    Public Sub ControlFile_WithAnotherRootFailsAndIsLogged()
        IO.File.WriteAllText(CONTROL_FILE, "<OTHER/>")
        Assert.ThrowsAny(Of Exception)(Function() New T4FIMcontrolFileClass().getSetting("LoggingLevel", "Errors"))
        Assert.Contains("T4FIMcontrolFileClass-", IO.File.ReadAllText("C:\FIMProject\controlLog.txt"))
        IO.File.Delete(CONTROL_FILE)
    End Sub

    <Theory>
    <InlineData("Errors", False, False)>
    <InlineData("Warning", False, True)>
    <InlineData("Information", True, True)>
    <InlineData("Unknown", False, False)>
    Public Sub Logging_WritesOnlyAtOrAboveTheControlFileLevel(level As String, infoWritten As Boolean, warningWritten As Boolean)
        ' Per the inline data, Unknown behaves like Errors: information and warnings are dropped,
        ' and errors are written at every level.
        IO.File.WriteAllText(CONTROL_FILE, String.Format("<VELBERIO><FenvaRa_Function_Evaluator><LoggingLevel>{0}</LoggingLevel></FenvaRa_Function_Evaluator></VELBERIO>", level))
        ' A fresh GUID tells this run's lines apart from older entries in the shared daily trace
        ' file.
        Dim marker As String = Guid.NewGuid.ToString
        Dim logging As New LoggingClass("level test", New T4FIMcontrolFileClass)
        logging.log("info " & marker, LoggingClass.LoggingLevelEnum.Information)
        logging.log("warning " & marker, LoggingClass.LoggingLevelEnum.Warning)
        logging.log("error " & marker, LoggingClass.LoggingLevelEnum.Errors)
        Assert.Equal(infoWritten, TraceText.Contains("info " & marker))
        Assert.Equal(warningWritten, TraceText.Contains("warning " & marker))
        Assert.Contains("level test: error " & marker, TraceText)
        IO.File.Delete(CONTROL_FILE)
    End Sub

    <Fact>
    Public Sub Logging_WithoutAContextWritesNothing()
        Dim marker As String = Guid.NewGuid.ToString
        ' With an empty context and no control file, not even an error is written.
        Dim logging As New LoggingClass("", Nothing)
        logging.log(marker, LoggingClass.LoggingLevelEnum.Errors)
        Assert.DoesNotContain(marker, TraceText)
    End Sub

    <Fact>
    Public Sub ThrowException_LogsAndThrowsTheMessage()
        Dim marker As String = Guid.NewGuid.ToString
        Dim logging As New LoggingClass("throw test", New T4FIMcontrolFileClass)
        ' Whatever the type of the exception passed in, an InvalidOperationException comes out,
        ' and its message starts with the original message followed by a dash.
        Dim thrown As Exception = Assert.Throws(Of InvalidOperationException)(Sub() logging.throwException(New Exception(marker)))
        Assert.StartsWith(marker & "-", thrown.Message)
        Assert.Contains("EXCEPTION: " & marker, TraceText)
    End Sub

End Class
