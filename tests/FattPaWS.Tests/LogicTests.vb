Imports System.IO
Imports FattPA.Frame.Common
Imports FattPA.Logic.FatturazionePA
Imports Xunit

<Collection("FattPa")>
Public Class LogicTests

    ''' <summary>
    ''' Writes a minimal ini with only pathFatture and piva, and creates that folder so
    ''' StartupHelper can find it.
    ''' </summary>
    Private Shared Function Ini(amb As Ambiente, nome As String, cartella As String) As String
        Dim p As String = Path.Combine(amb.Root, nome)
        Directory.CreateDirectory(cartella)
        File.WriteAllLines(p, {"pathFatture=" & cartella, "piva=01234567890"})
        Return p
    End Function

    <Fact>
    Public Sub StartupHelper_ConfigAndPathArguments_ChooseTheIniAndItsFolder()
        Dim amb As New Ambiente()
        Dim altro As String = Ini(amb, "altro.ini", Path.Combine(amb.Root, "altre"))
        Dim nuove As String = Path.Combine(amb.Root, "nuove")
        Directory.CreateDirectory(nuove)
        ' The padded, upper-case " /CONFIG " checks that switches are matched after trimming and
        ' without regard to case.
        Dim args As New List(Of String) From {" /CONFIG ", altro, "/path", nuove}

        ' StartupHelper returns the ini chosen by /config, consumes the arguments from the list,
        ' makes that ini active and saves the /path folder into it. The default ini keeps its own
        ' folder.
        Assert.Equal(altro, FattPaLogic.StartupHelper(args, GlobalFattPA.IniPath))

        Assert.Empty(args)
        Assert.Equal(altro, GlobalFattPA.IniPath)
        Assert.Equal(nuove, GlobalFattPA.IniFile.PathFatture)
        Assert.Equal(nuove, LoadIni(altro).PathFatture)
        Assert.Equal(amb.Fatture, LoadIni(Path.Combine(amb.Root, "FattPAlogic.ini")).PathFatture)

        ' A config argument alone keeps that ini's own folder.
        Dim terzo As String = Ini(amb, "terzo.ini", Path.Combine(amb.Root, "terze"))
        FattPaLogic.StartupHelper(New List(Of String) From {"/config", terzo}, altro)
        Assert.Equal(Path.Combine(amb.Root, "terze"), LoadIni(terzo).PathFatture)
    End Sub

    <Fact>
    Public Sub StartupHelper_BadArguments_AreLoggedAndThrown()
        Dim amb As New Ambiente()
        Dim ini As String = GlobalFattPA.IniPath
        Dim manca As String = Path.Combine(amb.Root, "manca")
        ' Each entry pairs an expected message with arguments that trigger it: a switch with no
        ' value, an unknown switch, a missing ini file and a missing folder.
        Dim casi As New Dictionary(Of String, String()) From {
            {"Parametri di inizializzazione non corretti", {"/path"}},
            {"Parametro di inizializzazione '/bogus non è stato trovato", {"/bogus", "x"}},
            {"Il file " & manca & " non è stato trovato", {"/config", manca}},
            {"Il percorso " & manca & " non è stato trovato", {"/path", manca}}}

        For Each caso In casi
            Dim ex = Assert.Throws(Of Exception)(Function() FattPaLogic.StartupHelper(caso.Value.ToList(), ini))
            Assert.Equal(caso.Key, ex.Message)
            ' Each failure is also appended to the application log as its last line before being
            ' thrown.
            Assert.EndsWith(caso.Key, File.ReadAllLines(GlobalFattPA.LogFile).Last())
        Next
        ' None of the failing calls may change the folder stored in the active ini.
        Assert.Equal(amb.Fatture, LoadIni(ini).PathFatture)
    End Sub

    <Fact>
    Public Sub SendTimeout_IsWrittenReadBackAndAppliedToTheClient()
        Dim amb As New Ambiente()
        ' This test edits the real config beside the test binaries, so the Finally block restores
        ' its text even when an assertion fails.
        Dim config As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FattPAlogic.config")
        Dim originale As String = File.ReadAllText(config)
        Dim logic As New FattPaLogic()
        Try
            logic.SetSendTimeoutConfig(90)
            ' Seconds are stored as a TimeSpan string: 90 becomes 00:01:30.
            Assert.Contains("timeoutSend=""00:01:30""", File.ReadAllText(config))
            Assert.Equal(90, logic.GetSendTimeoutConfig())
            ' A new client reads the same file in its constructor, so it picks up the 90 seconds.
            Assert.Equal(TimeSpan.FromSeconds(90), New FattPaWS.UploadServiceClient().Endpoint.Binding.SendTimeout)

            ' With the attribute removed, the getter falls back to DEFAULT_SEND_TIMEOUT, 60
            ' seconds. The Replace only has an effect if the file held 00:01:00.
            File.WriteAllText(config, originale.Replace(" timeoutSend=""00:01:00""", ""))
            Assert.Equal(GlobalFattPA.DEFAULT_SEND_TIMEOUT, logic.GetSendTimeoutConfig())
        Finally
            File.WriteAllText(config, originale)
        End Try
    End Sub

    <Fact>
    Public Sub GetListOfFolders_NamesTheUserFolders()
        Dim amb As New Ambiente()
        Directory.CreateDirectory(Path.Combine(amb.Root, "utenti", "mario"))
        Directory.CreateDirectory(Path.Combine(amb.Root, "utenti", "luigi"))

        ' No folder order is assumed, so the names are sorted before comparing. FolderName is the
        ' bare folder name, relative to the base.
        Dim nomi = New FattPaLogic().GetListOfFolders(Path.Combine(amb.Root, "utenti")).Select(Function(w) w.FolderName).OrderBy(Function(n) n)

        Assert.Equal({"luigi", "mario"}, nomi)
    End Sub

    <Fact>
    Public Sub CreateUser_MakesTheFoldersAndTheIniTheMultiUserModeLoads()
        Dim amb As New Ambiente()
        Dim utenti As String = Path.Combine(amb.Root, "utenti")
        Directory.CreateDirectory(utenti)
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        Dim logic As New FattPaLogic()
        Dim inipath As String = Nothing

        ' CreateUser makes the user folder with a dd_MM_yyyy subfolder for today, writes the
        ' user's ini pointing there, makes that ini active, and returns its path through the ByRef
        ' argument.
        Assert.True(logic.CreateUser(utenti, "mario", inipath))

        Dim oggi As String = Path.Combine(utenti, "mario", Now.ToString("dd_MM_yyyy"))
        Assert.True(Directory.Exists(oggi))
        Assert.Equal(inipath, GlobalFattPA.IniPath)
        ' Backslashes become slashes and the path is resolved, so the comparison holds where
        ' backslash is not a path separator.
        Assert.Equal(oggi, Path.GetFullPath(GlobalFattPA.IniFile.PathFatture.Replace("\", "/")))
        ' The main window loads <base>\<user>\Settings.INI for the user picked from the folder list.
        Dim nome As String = logic.GetListOfFolders(utenti).Single().FolderName
        ' This follows how the sending window finds a picked user's ini: the base folder, then the
        ' user folder, then Settings.INI.
        Assert.Equal(GlobalFattPA.IniFile.PathFatture, LoadIni(utenti & "\" & nome & "\Settings.INI").PathFatture)

        Dim altro As String = "invariato"
        ' Creating an existing user returns False and leaves the ByRef path unchanged.
        Assert.False(logic.CreateUser(utenti, "mario", altro))
        Assert.Equal("invariato", altro)
    End Sub

    <Fact>
    Public Sub Ini_LoadAndSave_KeepEveryValue()
        Dim amb As New Ambiente()
        Dim ini = LoadIni(GlobalFattPA.IniPath)
        ini.Firmati = True
        ini.Paese = "IT"
        ini.Email = "x@y.it"

        ' This is a round trip through SaveIni and LoadIni. The values written as text and the
        ' booleans must all survive it.
        SaveIni(ini)
        Dim letto = LoadIni(GlobalFattPA.IniPath)

        Assert.Equal(GlobalFattPA.IniPath, letto.MyPath)
        Assert.Equal({amb.Fatture, "01234567890", "user1", "pw1", "cred", "dom", "x@y.it", "IT"},
                     {letto.PathFatture, letto.Piva, letto.Username, letto.Password, letto.Credenziale, letto.Dominio, letto.Email, letto.Paese})
        Assert.True(letto.Firmati)
        ' Criptato was never in the file, so it reads as an empty string, which LoadIni turns into
        ' False.
        Assert.False(letto.Criptato)
    End Sub
End Class
