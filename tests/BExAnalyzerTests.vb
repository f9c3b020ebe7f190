Public Class BExAnalyzerTests

    ''' <summary>
    ''' This folder holds BExAnalyzer.exe, BExAnalyzer.xla and BExStubs.dll, and the program reads
    ''' the text pool from it.
    ''' </summary>
    Private Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory

    ' Runs the exe in programFolder as a user does and returns what the Excel stand-in was asked.
    Private Shared Function Start(ByVal programFolder As String, ByVal arguments As String) As String
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(programFolder, "BExAnalyzer.exe") & """ " & arguments)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using program As Process = Process.Start(info)
            ' Reading to the end before WaitForExit keeps a full output pipe from blocking both
            ' processes.
            Dim output As String = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            Return output
        End Using
    End Function

    ' Writes a session file in a folder whose name holds a space and starts the program on it,
    ' its path unquoted, so that it arrives as several arguments.
    Private Shared Function StartSession(ByVal data As String) As String
        Dim sessionFolder As String = Path.Combine(Path.GetTempPath(), "BEx session " & Guid.NewGuid().ToString())
        Directory.CreateDirectory(sessionFolder)
        Dim session As String = Path.Combine(sessionFolder, "logon.txt")
        ' The Data fields "800,USR,EN,host,00,Book,Query,secret" come back as LogOn USR, 800,
        ' host, 0, secret, EN, followed by the file's last two lines, and system number 00 arrives
        ' as 0.
        File.WriteAllLines(session, {"[Session]", "Data=" & data, "history.txt", "result"})
        Return Start(Folder, session)
    End Function

    <Fact>
    Public Sub AlreadyStartedComesFromTheTextPool()
        Dim pool As String = Path.Combine(Folder, "BExTextPool.txt")
        Try
            ' Only entry 687 exists here, so 784 falls back to its default text, and the second
            ' file adds 784, whose text must then win.
            File.WriteAllLines(pool, {"RSR_BEXANALYZER_TEXT,687=Explorer"})
            Assert.Equal("Please close Excel before you start the BExAnalyzer", AlreadyStarted)
            File.WriteAllLines(pool, {"RSR_BEXANALYZER_TEXT,687=Explorer", "RSR_BEXANALYZER_TEXT,784=Close Excel first"})
            Assert.Equal("Close Excel first", AlreadyStarted)
        Finally
            File.Delete(pool)
        End Try
    End Sub

    <Fact>
    Public Sub WithoutSessionLoadsTheAddInAndShowsExcel()
        ' The trailing empty item makes the expected text end with a newline, as the last printed
        ' line does.
        Assert.Equal(String.Join(Environment.NewLine, {"Open " & Path.Combine(Folder, "BExAnalyzer.xla"),
            "RunAutoMacros 1 BExAnalyzer.xla", "Visible True", ""}), Start(Folder, ""))
    End Sub

    <Fact>
    Public Sub SessionLogsOnAndRunsTheQueryBeforeTheWorkbook()
        Dim output As String = StartSession("800,USR,EN,host,00,Book,Query,secret")
        Assert.Contains("Visible True" & Environment.NewLine &
            "Run LogOn USR, 800, host, 0, secret, EN, history.txt, result" & Environment.NewLine &
            "Run runQuery Query" & Environment.NewLine, output)
        Assert.DoesNotContain("runWorkbook", output)
    End Sub

    <Fact>
    Public Sub SessionWithoutQueryRunsTheWorkbook()
        ' With six fields there is no query, so the workbook runs instead.
        Assert.Contains("Run runWorkbook Book", StartSession("800,USR,EN,host,01,Book"))
    End Sub

    <Fact>
    Public Sub SessionWithoutSystemNumberShowsExcelWithoutLogOn()
        Dim output As String = StartSession("800,USR,EN,host")
        Assert.Contains("Visible True", output)
        Assert.DoesNotContain("LogOn", output)
        Assert.DoesNotContain("Quit", output)
    End Sub

    <Fact>
    Public Sub WithoutAddInQuitsExcel()
        Dim bare As String = Path.Combine(Path.GetTempPath(), "BEx bare " & Guid.NewGuid().ToString())
        Directory.CreateDirectory(bare)
        ' No BExAnalyzer.xla is copied, so opening the add-in fails and the only call left is
        ' Quit.
        For Each name As String In {"BExAnalyzer.exe", "BExStubs.dll"}
            File.Copy(Path.Combine(Folder, name), Path.Combine(bare, name))
        Next
        Assert.Equal("Quit" & Environment.NewLine, Start(bare, ""))
    End Sub

End Class
