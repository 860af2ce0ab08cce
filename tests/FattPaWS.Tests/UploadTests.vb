Imports System.IO
Imports FattPA.Frame.Common
Imports FattPA.Logic.FatturazionePA
Imports Xunit

<Collection("FattPa")>
Public Class UploadTests
    Private ReadOnly _servizio As ServizioFixture

    Public Sub New(servizio As ServizioFixture)
        _servizio = servizio
    End Sub

    <Fact>
    Public Sub UploadFattura_SendsTheInvoice_LogsIt_AndTheStateIsInCarico()
        Dim amb As New Ambiente()
        Dim f = amb.Fattura("IT01234567890_00042.xml")
        Dim logic As New FattPaLogic()

        Dim r = logic.UploadFattura(f)

        Assert.Equal("0000", r.returnCode)
        Assert.Matches("^IT01234567890_\d{5}\.xml$", r.uploadFilename)
        Assert.Equal(File.ReadAllBytes(f.FilePath), File.ReadAllBytes(Path.Combine(_servizio.Archivio, r.uploadFilename)))
        Assert.Contains("Return Code: 0000", amb.Log(f))
        Assert.Contains("Nome file fattureonline: " & r.uploadFilename, amb.Log(f))
        Assert.Equal(GlobalFattPA.STATO_InCarico, logic.StatoFattura(f))
        Assert.Equal(r.uploadFilename, logic.NomeFileAruba(f))
    End Sub
End Class
