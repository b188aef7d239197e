Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The code reads and writes C:\FIMProject\... names, which on Linux are plain file names in the
''' working folder: every test runs in one fresh folder of its own.
''' </summary>
Public Module TestFolder
    Public ReadOnly Path As String = CreateFolder()

    Private Function CreateFolder() As String
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath, "fe-tests-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Enters the test folder; call first in each test class's constructor.
    ''' </summary>
    Public Sub Enter()
        Environment.CurrentDirectory = Path
    End Sub

    ''' <summary>
    ''' Points the code at a database server through the FIMService registry key, as the FIM
    ''' installer leaves it. NO_DATABASE names a server this machine cannot reach (it fails at once),
    ''' so the code accepts any attribute name.
    ''' </summary>
    Public Sub SetDatabaseServer(server As String)
        Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(ExpressionCompiler.VELBERIOParseExpressionClass.FIM_SERVICE_REGISTRY_PATH)
            key.SetValue("DatabaseServer", server)
            key.SetValue("DatabaseName", "FIMService")
            key.SetValue("objectName", "FIM\svc-fimservice")
        End Using
    End Sub

    Public Const NO_DATABASE As String = "np:unreachable"

    ''' <summary>
    ''' The SQL Server stand-in started by stubs/with-standins.sh.
    ''' </summary>
    Public ReadOnly Property StandInDatabase As String
        Get
            Return Environment.GetEnvironmentVariable("FIM_SQL_SERVER")
        End Get
    End Property

    Public Sub WriteFile(name As String, text As String)
        Enter()
        IO.File.WriteAllText(name, text)
    End Sub
End Module
