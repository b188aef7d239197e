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

    Public Sub WriteFile(name As String, text As String)
        Enter()
        IO.File.WriteAllText(name, text)
    End Sub
End Module
