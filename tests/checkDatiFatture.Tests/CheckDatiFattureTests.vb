Imports System.IO
Imports System.Threading
Imports Xunit

' An own Xvfb display, so that a box found by its title is this program's box, and a recording
' xdg-open ahead of the system one on PATH.
Public Class DesktopFixture
    Implements IDisposable

    ''' <summary>
    ''' The folder is unique for each fixture and holds the fake xdg-open, opened.txt and files made
    ''' by tests.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "checkdati-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Display As String
    Private ReadOnly _xvfb As Process

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Dim opener = Path.Combine(Folder, "xdg-open")
        ' The fake xdg-open appends its first argument, one per line, to opened.txt in this
        ' folder.
        File.WriteAllText(opener, "#!/bin/sh" & vbLf & "echo ""$1"" >> """ & Folder & "/opened.txt""" & vbLf)
        ' The script must be executable to be found and run through PATH.
        Process.Start(New ProcessStartInfo("chmod", "+x " & opener) With {.UseShellExecute = False}).WaitForExit()
        ' With -displayfd 1, Xvfb picks a free display number and writes it to its standard output
        ' when it is ready. -noreset keeps the server up between clients.
        _xvfb = Process.Start(New ProcessStartInfo("Xvfb", "-displayfd 1 -nolisten tcp -noreset") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' ReadLine waits for that number, so the display exists before any test starts.
        Display = ":" & _xvfb.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _xvfb.Kill()
        Directory.Delete(Folder, True)
    End Sub
End Class

Public Class CheckDatiFattureTests
    Implements IClassFixture(Of DesktopFixture)

    ''' <summary>
    ''' The program writes its reports to this fixed absolute folder, so it is shared with anything
    ''' else that writes there.
    ''' </summary>
    Private Const Reports As String = "/relax/reltmp/telematico/"
    Private ReadOnly _desktop As DesktopFixture

    Public Sub New(desktop As DesktopFixture)
        _desktop = desktop
        ' Leftovers from an earlier test are removed from Reports, and opened.txt from the fixture
        ' folder. File.Delete does nothing for a missing file.
        For Each name In {"report.log", "report2.log", "diag.log", "diag2.log", "opened.txt"}
            File.Delete(Path.Combine(If(name = "opened.txt", desktop.Folder, Reports), name))
        Next
    End Sub

    Private Function Start(file As String, arguments As String) As Process
        Dim info As New ProcessStartInfo(file, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        info.EnvironmentVariables("DISPLAY") = _desktop.Display
        ' MONO_IOMAP=all makes Mono match file names without case and accept backslash separators.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        ' The fixture folder comes first on PATH, so the program's xdg-open calls reach the
        ' recording script.
        info.EnvironmentVariables("PATH") = _desktop.Folder & ":" & Environment.GetEnvironmentVariable("PATH")
        Return Process.Start(info)
    End Function

    ' Runs the program, presses Return on the box with the given title until it ends, returns its output.
    Private Function Run(boxTitle As String, ParamArray files() As String) As String
        ' Path.Combine returns the second path unchanged when it is absolute. Files given with a
        ' full path, such as rotta.xml in the fixture folder, pass through as they are.
        Dim args = String.Join(" ", files.Select(Function(f) """" & Path.Combine(AppContext.BaseDirectory, f) & """"))
        Using p = Start("mono", """" & Path.Combine(AppContext.BaseDirectory, "checkDatiFatture.exe") & """ " & args)
            Dim pressed = False
            ' While a title is given and the program runs, xdotool is started every 500 ms to
            ' press Return on a window with exactly that title.
            While boxTitle IsNot Nothing AndAlso Not p.WaitForExit(500)
                Using x = Start("xdotool", "search --name ""^" & boxTitle & "$"" key Return")
                    x.WaitForExit()
                    ' xdotool exits with 0 only when the search found a window, so pressed records
                    ' that a box really was closed.
                    pressed = pressed OrElse x.ExitCode = 0
                End Using
            End While
            ' With no title this is the only wait. In every case the program must end within 30 s.
            Assert.True(p.WaitForExit(30000))
            Dim output = p.StandardOutput.ReadToEnd()
            ' A box must have been pressed exactly when a title was given, so an unexpected box or
            ' a missing one both fail, showing output, exit code and errors.
            Assert.True(pressed = (boxTitle IsNot Nothing), "box " & boxTitle & " pressed: " & pressed & " - " & output & p.ExitCode & p.StandardError.ReadToEnd())
            Return output
        End Using
    End Function

    Private Function DiagLine(name As String) As String
        Return File.ReadAllLines(Reports & name)(0)
    End Function

    ' The reports that were handed to xdg-open, once the given number of them has arrived (the
    ' opener runs apart from the program).
    Private Function Opened(count As Integer) As String()
        Dim file = Path.Combine(_desktop.Folder, "opened.txt")
        Dim lines = New String() {}
        ' The list is read up to 50 times, 100 ms apart, until it has at least count lines. It is
        ' sorted so that the order in which the openers ran does not matter.
        For i = 1 To 50
            If IO.File.Exists(file) Then lines = IO.File.ReadAllLines(file)
            If lines.Length >= count Then Exit For
            Thread.Sleep(100)
        Next
        Array.Sort(lines)
        Return lines
    End Function

    <Fact>
    Public Sub SupplyWithoutErrors_CanBeSentAndOpensReport()
        Run("Check file", "fornitura-ok.xml")

        ' The check must have written its diag line, a report saying the supply can be sent, and
        ' handed that report to xdg-open.
        Assert.EndsWith("fornitura-ok.xml|0|0", DiagLine("diag.log"))
        Assert.Contains("La fornitura può essere trasmessa", File.ReadAllText(Reports & "report.log"))
        Assert.Equal({Reports & "report.log"}, Opened(1))
    End Sub

    <Fact>
    Public Sub SupplyWithBlockingErrors_IsReportedBlocking()
        Run("Check file", "fornitura-errata.xml")

        Assert.EndsWith("fornitura-errata.xml|2|1", DiagLine("diag.log"))
        Dim report = File.ReadAllText(Reports & "report.log")
        Assert.Contains("[BLOCCANTE] DatiFatture/DTE/CessionarioCommittenteDTE/DatiFatturaBodyDTE/DatiGenerali: Numero mancante", report)
        Assert.Contains("[AVVISO] DatiFatture/DTE/CessionarioCommittenteDTE/DatiFatturaBodyDTE/DatiRiepilogo/DatiIVA: imposta 10.00", report)
    End Sub

    <Fact>
    Public Sub TwoFiles_AreCheckedSeparatelyAndBothReportsOpen()
        ' Two files give two diag files and two reports, numbered 2 for the second file.
        Run("Check file", "fornitura-ok.xml", "fornitura-errata.xml")

        Assert.EndsWith("fornitura-ok.xml|0|0", DiagLine("diag.log"))
        Assert.EndsWith("fornitura-errata.xml|2|1", DiagLine("diag2.log"))
        Assert.Equal({Reports & "report.log", Reports & "report2.log"}, Opened(2))
    End Sub

    <Fact>
    Public Sub NoArguments_AreRefused()
        ' Nothing binds to boxTitle, so no file is passed and no box is expected.
        Assert.Contains("Parametri errati", Run(Nothing))
    End Sub

    <Fact>
    Public Sub MissingFile_IsNotChecked()
        ' A missing file is reported on the console without a box, and no diag file is written.
        Assert.Contains("File non trovato", Run(Nothing, "manca.xml"))
        Assert.False(File.Exists(Reports & "diag.log"))
    End Sub

    <Fact>
    Public Sub FileNotXml_ShowsControlError()
        Dim broken = Path.Combine(_desktop.Folder, "rotta.xml")
        File.WriteAllText(broken, "<DatiFatture versione=")

        Run("Errore", broken)

        Assert.False(File.Exists(Reports & "diag.log"))
        ' Opened(0) returns on its first pass, since any length is at least 0. It shows that no
        ' report was opened.
        Assert.Empty(Opened(0))
    End Sub

End Class
