Imports System.IO
Imports CalraVia.Common
Imports Xunit

Public Class BtLoggerTests
    Private Shared Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "btlogger-" & Guid.NewGuid().ToString("N"))
        Return folder
    End Function

    <Fact>
    Public Sub StartLogWritesEntriesToTheDailyFileUnderTheFolder()
        Dim folder As String = NewFolder()
        Dim logger As New BtLogger("Calc", 2, 1, 37, folder)
        Assert.True(Directory.Exists(folder))

        ' This entry comes before StartLog, so the final DoesNotContain("dropped") check shows
        ' that entries outside a session are not written.
        logger.AppendSLL("Routine", "dropped before the start")
        logger.StartLog()
        logger.AppendSLL("Routine", "first line")
        logger.AppendMLL("Other", "Short", "line one" & Environment.NewLine & "line two")
        logger.StopLog()
        logger.AppendSLL("Routine", "dropped after the stop")

        ' The file name is the logger name, an underscore and today's date as yyyyMMdd, and the
        ' file is read as UTF-16.
        Dim file As String = folder & "\" & "Calc_" & Format(Now, "yyyyMMdd") & ".log"
        Dim text As String = System.IO.File.ReadAllText(file, System.Text.Encoding.Unicode)
        ' The constructor's 2, 1, 37 show up joined as version 2.1.37 after the name.
        Assert.Contains("[Start logging session]" & ControlChars.Tab & "Calc 2.1.37", text)
        Assert.Contains("{SLL}", text)
        Assert.Contains("[Routine]" & ControlChars.Tab & "first line", text)
        Assert.Contains("{MLL}", text)
        Assert.Contains("line two", text)
        Assert.Contains("[Stop logging session]", text)
        Assert.DoesNotContain("dropped", text)
        Assert.False(logger.IsLogging())
    End Sub

    <Fact>
    Public Sub AnUnusableFolderFallsBackAndKeepsTheNameAndVersion()
        ' GetTempFileName creates a file, so no folder can be made beneath it, and BtLogger falls
        ' back to CalraVia under the Personal folder.
        Dim blocker As String = Path.GetTempFileName()
        Dim logger As New BtLogger("Calc", 2, 1, 37, Path.Combine(blocker, "logs"))
        logger.StartLog()

        Dim file As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\CalraVia" & "\" & "Calc_" & Format(Now, "yyyyMMdd") & ".log"
        Dim text As String = System.IO.File.ReadAllText(file, System.Text.Encoding.Unicode)
        ' Both files are deleted before the assert, so a failing assert leaves neither behind.
        System.IO.File.Delete(file) : System.IO.File.Delete(blocker)
        Assert.Contains("[Calc]" & ControlChars.Tab & "[Start logging session]" & ControlChars.Tab & "Calc 2.1.37", text)
    End Sub
End Class
