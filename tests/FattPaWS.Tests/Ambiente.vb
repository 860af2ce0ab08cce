Imports System.IO
Imports FattPA.Frame.Common
Imports FattPA.Frame.Domain
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The upload service stand-in on 127.0.0.1:18080 (user1 / pw1), started once for all the tests
''' and stopped at the end.
''' </summary>
Public Class ServizioFixture
    Implements IDisposable

    Public ReadOnly Archivio As String = Path.Combine(Path.GetTempPath(), "fattpa-servizio-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _servizio As New UploadServiceStandIn("http://127.0.0.1:18080/", Archivio, "user1", "pw1")

    Public Sub New()
        _servizio.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _servizio.Dispose()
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

    Public Sub New(Optional password As String = "pw1")
        Directory.CreateDirectory(Fatture)
        GlobalFattPA.IniPath = Path.Combine(Root, "FattPAlogic.ini")
        File.WriteAllLines(GlobalFattPA.IniPath, {"pathFatture=" & Fatture, "piva=01234567890", "username=user1", "password=" & password,
                                                  "credenziale=cred", "dominio=dom", "email=a@b.it"})
        GlobalFattPA.IniFile = LoadIni(GlobalFattPA.IniPath)
    End Sub

    ''' <summary>Copies the sample invoice into the invoice folder, with the given seller VAT number.</summary>
    Public Function Fattura(nome As String, Optional piva As String = "01234567890") As FatturaXml
        Dim p As String = Path.Combine(Fatture, nome)
        File.WriteAllText(p, File.ReadAllText("data/fattura.xml").Replace("<IdCodice>01234567890</IdCodice></IdFiscaleIVA>", "<IdCodice>" & piva & "</IdCodice></IdFiscaleIVA>"))
        Return New FatturaXml(p)
    End Function

    Public Function Log(f As FatturaXml) As String
        Return File.ReadAllText(Path.Combine(Fatture, "Log", f.FileName & ".log"))
    End Function
End Class
