Imports System.IO
Imports System.Reflection

Namespace FattPA.Frame.Common

    ''' <summary>
    ''' Costanti e stato globale del programma: ini attivo, log applicativo, cartella del programma.
    ''' </summary>
    Public Class GlobalFattPA

        ''' <summary>
        ''' Both return codes are four-character strings, so any comparison with them is a text
        ''' comparison, not a numeric one.
        ''' </summary>
        Public Const RETURN_CODE_OK As String = "0000"
        Public Const RETURN_CODE_KO As String = "9999"

        Public Const STATO_DaInviare As String = "Da inviare"
        Public Const STATO_ErroreInvio As String = "Errore invio"
        Public Const STATO_InCarico As String = "In carico"
        Public Const STATO_Trasmessa As String = "Trasmessa"
        Public Const STATO_Notifica As String = "Notifica"
        Public Const STATO_Conservazione As String = "Conservazione"
        Public Const STATO_NonCorrispondente As String = "Non corrispondente"

        ''' <summary>
        ''' The tests pass " /CONFIG " padded and in upper case and expect it to match, so the code
        ''' that reads these switches compares them trimmed and case-insensitively.
        ''' </summary>
        Public Const CMD_LINE_PARAMS_CONFIG As String = "/config"
        Public Const CMD_LINE_PARAMS_PATH As String = "/path"

        ' Secondi
        Public Const DEFAULT_SEND_TIMEOUT As Integer = 60

        Public Const MAX_LENGTH_Nome_Allegato As Integer = 60
        Public Const MAX_LENGTH_Descrizione_Allegato As Integer = 100

        ' Sottocartella di PathFatture con i log di invio delle singole fatture
        Public Const LogDir As String = "Log"

        ''' <summary>
        ''' IniPath and IniFile are shared, process-wide state that are set separately. Setting
        ''' IniPath does not reload IniFile, so callers such as the test Ambiente assign IniPath and
        ''' then assign the result of LoadIni.
        ''' </summary>
        Public Shared Property IniPath As String
        Public Shared Property IniFile As Ini.IniFile

        ''' <summary>
        ''' Computed once, when the type is first used, from the assembly's CodeBase URI. LocalPath
        ''' turns the file URI into a plain path, and GetDirectoryName drops the file name.
        ''' </summary>
        Private Shared ReadOnly Cartella As String = Path.GetDirectoryName(New Uri(Assembly.GetExecutingAssembly().CodeBase).LocalPath)

        ''' <summary>
        ''' Cartella del programma nella forma "file:\cartella": Substring(6) dà la cartella.
        ''' </summary>
        Public Shared ReadOnly Property AppPath As String
            Get
                ' UploadServiceClient strips this exact six-character prefix with Substring(6), so
                ' changing the prefix changes the folder it reads its config from.
                Return "file:\" & Cartella
            End Get
        End Property

        Public Shared ReadOnly Property LogFile As String
            Get
                ' The application log sits under the program folder. It is separate from the
                ' per-invoice LogDir, which lives under PathFatture.
                Return Path.Combine(Cartella, "Log", "FattPA.log")
            End Get
        End Property

        Public Shared Sub WriteLog(ByVal msg As String)
            ' CreateDirectory does nothing when the folder already exists, so every call can
            ' create it as needed. Each message becomes one line, prefixed with the current local
            ' date and time.
            Directory.CreateDirectory(Path.GetDirectoryName(LogFile))
            File.AppendAllText(LogFile, Now.ToString & " " & msg & Environment.NewLine)
        End Sub

    End Class

    ''' <summary>
    ''' Lettura e scrittura dei file ini (righe chiave=valore).
    ''' </summary>
    Public Module ModINI

        ''' <summary>
        ''' The order of these keys must match the valori array in SaveIni, because the two are
        ''' paired by index.
        ''' </summary>
        Private ReadOnly Chiavi As String() = {"pathFatture", "piva", "username", "password", "credenziale", "dominio", "email", "paese", "firmati", "attivazione", "criptato"}

        Public Function LoadIni(ByVal path As String) As Ini.IniFile
            Dim v As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each line In File.ReadAllLines(path)
                Dim i As Integer = line.IndexOf("="c)
                ' Only the first '=' splits the line, so a value may itself contain '='. Lines
                ' with no '=', lines that start with '=', and lines that start with ';' are
                ' skipped. A repeated key keeps its last value, and keys match case-insensitively.
                If i > 0 AndAlso Not line.StartsWith(";") Then v(line.Substring(0, i).Trim()) = line.Substring(i + 1).Trim()
            Next
            ' A missing key reads as an empty string, so no property comes back as Nothing.
            ' Firmati and Criptato are True only for the text "true" in any case: "TRUE" gives
            ' True, while "1" gives False.
            Dim g = Function(k As String) If(v.ContainsKey(k), v(k), "")
            Return New Ini.IniFile With {.MyPath = path, .PathFatture = g("pathFatture"), .Piva = g("piva"),
                .Username = g("username"), .Password = g("password"), .Credenziale = g("credenziale"),
                .Dominio = g("dominio"), .Email = g("email"), .Paese = g("paese"),
                .Firmati = g("firmati").ToLower() = "true", .Attivazione = g("attivazione"),
                .Criptato = g("criptato").ToLower() = "true"}
        End Function

        Public Sub SaveIni(ByVal ini As Ini.IniFile)
            Dim valori As Object() = {ini.PathFatture, ini.Piva, ini.Username, ini.Password, ini.Credenziale, ini.Dominio,
                ini.Email, ini.Paese, ini.Firmati, ini.Attivazione, ini.Criptato}
            ' CStr writes the booleans as "True" or "False", which LoadIni's lowercase comparison
            ' reads back correctly. The whole file is rewritten, so only the keys in Chiavi
            ' survive.
            File.WriteAllLines(ini.MyPath, Chiavi.Select(Function(k, i) k & "=" & CStr(valori(i))))
        End Sub

    End Module

End Namespace

' IniFile sta in un namespace proprio: in FattPaLogic il nome IniFile indica GlobalFattPA.IniFile.
Namespace FattPA.Frame.Common.Ini

    Public Class IniFile
        Public Property MyPath As String
        Public Property PathFatture As String
        Public Property Piva As String
        Public Property Username As String
        Public Property Password As String
        Public Property Credenziale As String
        Public Property Dominio As String
        Public Property Email As String
        Public Property Paese As String
        Public Property Firmati As Boolean
        Public Property Attivazione As String
        Public Property Criptato As Boolean

        Public Function Clone() As IniFile
            ' MemberwiseClone makes a shallow copy. Every property is a String or a Boolean, so
            ' the copy and the original share no mutable object.
            Return CType(MemberwiseClone(), IniFile)
        End Function
    End Class

End Namespace
