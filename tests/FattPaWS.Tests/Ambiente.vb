Imports System.IO
Imports FattPA.Frame.Common
Imports FattPA.Frame.Domain
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The upload service stand-in on 127.0.0.1:18080 (user1 / pw1), started as a process for all the
''' tests and stopped at the end.
''' </summary>
Public Class ServizioFixture
    Implements IDisposable

    Public ReadOnly Archivio As String = Path.Combine(Path.GetTempPath(), "fattpa-servizio-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _servizio As Process

    Public Sub New()
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FattPaUploadService.exe")
        Dim args As String = """" & Archivio & """ user1 pw1"
        Dim mono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing
        _servizio = Process.Start(New ProcessStartInfo(If(mono, "mono", exe), If(mono, """" & exe & """ ", "") & args) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
        _servizio.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _servizio.StandardInput.WriteLine()
        _servizio.WaitForExit()
    End Sub
End Class

<CollectionDefinition("FattPa")>
Public Class FattPaCollection
    Implements ICollectionFixture(Of ServizioFixture)
End Class

''' <summary>
''' A scratch folder with an invoice folder and an ini loaded as the active one.
''' </summary>
Public Class Ambiente
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "fattpa-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Fatture As String = Path.Combine(Root, "fatture")

    Public Sub New(Optional user As String = "user1")
        Directory.CreateDirectory(Fatture)
        GlobalFattPA.IniPath = Path.Combine(Root, "FattPAlogic.ini")
        File.WriteAllLines(GlobalFattPA.IniPath, {"pathFatture=" & Fatture, "piva=01234567890", "username=" & user, "password=pw1",
                                                  "credenziale=cred", "dominio=dom", "email=a@b.it"})
        GlobalFattPA.IniFile = LoadIni(GlobalFattPA.IniPath)
    End Sub

    ''' <summary>Copies the sample invoice into the invoice folder, with the given seller VAT number.</summary>
    Public Function Fattura(nome As String, Optional piva As String = "01234567890") As FatturaXml
        Dim p As String = Path.Combine(Fatture, nome)
        File.WriteAllText(p, File.ReadAllText("data/fattura.xml").Replace("<IdCodice>01234567890</IdCodice></IdFiscaleIVA>", "<IdCodice>" & piva & "</IdCodice></IdFiscaleIVA>"))
        Return New FatturaXml(p)
    End Function

    ''' <summary>Copies the signed sample invoice into the invoice folder.</summary>
    Public Function Firmata(nome As String) As FatturaXml
        Dim p As String = Path.Combine(Fatture, nome)
        File.Copy("data/fattura.xml.p7m", p)
        Return New FatturaXml(p)
    End Function

    Public Function Log(f As FatturaXml) As String
        Return File.ReadAllText(Path.Combine(Fatture, "Log", f.FileName & ".log"))
    End Function
End Class
