''' <summary>
''' Checks one or two files named on the command line and shows the outcome in a message box. For
''' each file, ControllaFornitura on one shared clsInterface instance writes a report and a
''' diagnostic log into a fixed relax folder. The first line of that diag log is split on pipes, and
''' its third field selects the verdict text. With two arguments, the second file writes to report2
''' and diag2, so the first file's logs stay in place. Both verdicts are then joined into a single
''' message, and both reports are opened afterwards.
''' </summary>
Module Main

    <STAThread>
    Sub Main(ByVal sArgs() As String)

        ' Check parametri
        If sArgs.Length = 0 OrElse sArgs.Length > 2 Then
            ' Zero or more than two arguments stop the process here via End, so the ElseIf branch
            ' below is always taken when reached.
            Console.WriteLine("Parametri errati")
            End
        ElseIf sArgs.Length = 1 Or sArgs.Length = 2 Then
            ' This path has no drive letter, so on Windows it resolves against the current drive.
            Dim sRelaxFolder As String = "\relax\reltmp\telematico\"
            Dim sReportFile As String = IO.Path.Combine(sRelaxFolder, "report.log")
            Dim sDiagLogFile As String = IO.Path.Combine(sRelaxFolder, "diag.log")

            ' Check file
            If My.Computer.FileSystem.FileExists(sArgs(0)) = False Then
                Console.WriteLine("File non trovato")
                End
            End If

            ' Controllo FPR
            Dim oCtrlFornitura As New BN.ControlloDatiFatture.clsInterface
            ' A False result exits through the message box and End, with the reason taken from
            ' LastError.
            Dim bResult As Boolean = oCtrlFornitura.ControllaFornitura(sArgs(0), sReportFile, sDiagLogFile)
            If bResult = False Then
                MsgBox("Nel controllo del file " & sArgs(0) & " si è verificato il seguente errore:" & vbCrLf & oCtrlFornitura.LastError, MsgBoxStyle.Critical, "Errore")
                End
            End If

            ' Check esito controllo
            Dim oReader As New IO.StreamReader(sDiagLogFile)
            Dim sLine As String = oReader.ReadLine()
            oReader.Close()
            ' For example, a first line "x|y|1" gives aLine(2) = "1", which means blocking errors;
            ' any other third field reads as transmittable.
            Dim aLine() As String = sLine.Split("|")

            Dim sMessage As String
            If aLine(2) = "1" Then
                sMessage = "La fornitura " & sArgs(0) & " presenta degli errori bloccanti"
            Else
                sMessage = "La fornitura " & sArgs(0) & " può essere trasmessa"
            End If

            ' Controllo file aggiuntivo
            If sArgs.Length = 2 Then
                ' Controllo FPR
                Dim sReportFile2 As String = IO.Path.Combine(sRelaxFolder, "report2.log")
                Dim sDiagLogFile2 As String = IO.Path.Combine(sRelaxFolder, "diag2.log")

                If My.Computer.FileSystem.FileExists(sArgs(1)) = False Then
                    Console.WriteLine("File non trovato")
                    End
                End If

                ' This reuses the first instance, but the separate log names keep the first file's
                ' output for OpenReport.
                bResult = oCtrlFornitura.ControllaFornitura(sArgs(1), sReportFile2, sDiagLogFile2)
                If bResult = False Then
                    MsgBox("Nel controllo del file " & sArgs(1) & " si è verificato il seguente errore:" & vbCrLf & oCtrlFornitura.LastError, MsgBoxStyle.Critical, "Errore")
                    End
                End If

                ' Check esito controllo
                oReader = New IO.StreamReader(sDiagLogFile2)
                sLine = oReader.ReadLine()
                oReader.Close()
                aLine = sLine.Split("|")
                If aLine(2) = "1" Then
                    sMessage = sMessage & Environment.NewLine & "La fornitura " & sArgs(1) & " presenta degli errori bloccanti"
                Else
                    sMessage = sMessage & Environment.NewLine & "La fornitura " & sArgs(1) & " può essere trasmessa"
                End If

                ' MsgBox blocks, so the reports open only after the user closes it.
                MsgBox(sMessage, MsgBoxStyle.Information, "Check file")

                OpenReport(sReportFile)
                OpenReport(sReportFile2)

            Else
                MsgBox(sMessage, MsgBoxStyle.Information, "Check file")

                OpenReport(sReportFile)
            End If
        End If
    End Sub

    ' Opens a report with the desktop's handler: the shell on Windows, xdg-open elsewhere.
    Private Sub OpenReport(ByVal sFile As String)
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            ' The full path is quoted so that a path containing spaces reaches xdg-open as a
            ' single argument.
            Process.Start("xdg-open", """" & IO.Path.GetFullPath(sFile) & """")
        Else
            Process.Start(sFile)
        End If
    End Sub

End Module
