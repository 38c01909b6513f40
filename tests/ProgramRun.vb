''' <summary>
''' One start of the built program, as its users start it, in a temporary folder of its own.
''' </summary>
Public Class ProgramRun
    Public Shared ReadOnly Sample As String() = File.ReadAllLines(Path.Combine(AppContext.BaseDirectory, "rechnung.csv"))
    Public ReadOnly Folder As String = Directory.CreateTempSubdirectory("ralletor-").FullName
    Public ExitCode As Integer
    Public StdErr As String

    ''' <summary>
    ''' Writes a file of CSV rows into the folder; a "|" in a row stands for a tab.
    ''' </summary>
    Public Function WriteCsv(name As String, ParamArray rows As String()) As ProgramRun
        File.WriteAllText(Path.Combine(Folder, name), String.Join(vbLf, rows).Replace("|", vbTab) & vbLf)
        Return Me
    End Function

    Public Function Start(ParamArray args As String()) As ProgramRun
        Dim info As New ProcessStartInfo("dotnet") With {.WorkingDirectory = Folder, .RedirectStandardOutput = True, .RedirectStandardError = True}
        info.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "RalleTor.dll"))
        For Each arg In args
            info.ArgumentList.Add(arg)
        Next
        Using program = Process.Start(info)
            Dim stderrText = program.StandardError.ReadToEndAsync()
            program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            ExitCode = program.ExitCode
            StdErr = stderrText.Result
        End Using
        Return Me
    End Function

    Public Function Log(Optional subfolder As String = "") As String
        Dim file = Path.Combine(Folder, subfolder, "ZUGFeRD.log")
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function

    Public Function Xml(Optional name As String = "rechnung.xml") As XDocument
        Return XDocument.Load(Path.Combine(Folder, name))
    End Function

    Public Shared Function Values(elements As IEnumerable(Of XElement)) As String()
        Return elements.Select(Function(e) e.Value).ToArray
    End Function
End Class
