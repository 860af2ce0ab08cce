' Runs the startup sequence. It strips the executable path from the command-line arguments and,
' when the first two remaining arguments are "/r" and "true", resets the saved settings. It then
' resolves the INI path, passes it with the other arguments to the logic layer's startup helper,
' saves the returned path and opens the folder selection window. Each stage reports errors in a
' critical message box, so a failure while resolving the path still lets the window open.
Imports System.Windows
Imports FattPA.Frame.Common
Imports FattPA.Logic.FatturazionePA
Imports System.Reflection
Imports FattPA.Frame.Domain

Class Application

    ' Application-level events, such as Startup, Exit, and DispatcherUnhandledException
    ' can be handled in this file.

    Public Sub App_Startup()

        Try
            Dim IsReset As Boolean = False
            Dim ArgList As List(Of String)
            ArgList = Environment.GetCommandLineArgs.ToList
            ' The first element is the executable's own path, so only user arguments remain.
            ArgList.Remove(ArgList.Item(0))

            ' A lone "/r" with no value is ignored, and the arguments are left for the startup
            ' helper.
            If ArgList.Count > 1 Then
                Dim strOpt As String = ArgList.Item(0)
                Dim strVal As String = ArgList.Item(1)

                If strOpt = "/r" Then
                    ArgList.Remove(strOpt)
                    ArgList.Remove(strVal)
                    ' Only the exact lowercase "true" resets the settings. "True" or "1" leaves
                    ' them as they are.
                    IsReset = If(strVal = "true", True, False)
                End If
            End If

            If IsReset = True Then
                My.Settings.Reset()
            End If

            Dim strIniPath As String = My.Settings.IniPath
            Dim strAppPath As String

            ' GetDirectoryName on the file URI keeps a "file:\" prefix, and Substring(6) drops
            ' those six characters to leave a plain directory path.
            strAppPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase).Substring(6) & "\"
            GlobalFattPA.WriteLog("AppPath = " & strAppPath)
            ' With no saved path, the fallback is Default.INI in the executable's directory.
            strIniPath = If(Not String.IsNullOrEmpty(strIniPath), strIniPath, strAppPath & "Default.INI")

            GlobalFattPA.WriteLog("IniPath = " & strIniPath)

            ' The helper may return a different path, and that returned path is the one saved.
            strIniPath = FattPaLogic.StartupHelper(ArgList, strIniPath)

            My.Settings.IniPath = strIniPath
            My.Settings.Save()

        Catch ex As Exception
            AbortExceptionHandler(ex.Message)
        End Try

        Try
            Dim fws As FolderWrapperSelector = New FolderWrapperSelector
            fws.Show()

        Catch ex As Exception
            AbortExceptionHandler(ex.Message)

            Exit Sub
        End Try

    End Sub

    Public Sub AbortExceptionHandler(mess As String)
        MsgBox(mess, MsgBoxStyle.Critical, "FatturazionePA")
    End Sub

End Class
