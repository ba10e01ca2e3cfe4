''' <summary>
''' Points the coredll stand-in's registry, power-supply folder and log at a new folder for each test.
''' </summary>
Public MustInherit Class StandInTest
    Implements IDisposable

    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "norrinor-" & Guid.NewGuid().ToString("N"))

    Protected Sub New()
        Directory.CreateDirectory(Path.Combine(Folder, "power"))
        Environment.SetEnvironmentVariable("COREDLL_REGISTRY", Path.Combine(Folder, "registry.xml"))
        Environment.SetEnvironmentVariable("COREDLL_POWER_SUPPLY", Path.Combine(Folder, "power"))
        Environment.SetEnvironmentVariable("COREDLL_LOG", Path.Combine(Folder, "log.txt"))
    End Sub

    Protected Function LogText() As String
        Dim file As String = Path.Combine(Folder, "log.txt")
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function

    ''' <summary>A shell script with its run bit that writes "ran" into the file named.</summary>
    Protected Function Script(ByVal name As String, ByVal output As String) As String
        Dim file As String = Path.Combine(Folder, name)
        IO.File.WriteAllText(file, "#!/bin/sh" & vbLf & "echo ran > '" & output & "'" & vbLf)
        Process.Start("chmod", "+x " & file).WaitForExit()
        Return file
    End Function

    ''' <summary>Waits up to five seconds for a file to appear.</summary>
    Protected Shared Function Appears(ByVal file As String) As Boolean
        For i As Integer = 1 To 50
            If IO.File.Exists(file) Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub
End Class
