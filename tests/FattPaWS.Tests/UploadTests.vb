Imports System.IO
Imports FattPA.Frame.Common
Imports FattPA.Frame.Domain
Imports FattPA.Logic.FatturazionePA
Imports Xunit

''' <summary>
''' The collection puts these tests in "FattPa", so they run one at a time and each gets the
''' ServizioFixture in its constructor. That matters because
''' StatoFattura_FollowsTheServiceState_OfTheLastUpload changes GlobalFattPA.IniFile.Piva, which
''' later tests in the collection also see.
''' </summary>
<Collection("FattPa")>
Public Class UploadTests
    ''' <summary>
    ''' The tests use Archivio as the folder where the service keeps each upload under its upload
    ''' name. They compare bytes there and write a "&lt;name&gt;.stato" file next to an upload to
    ''' set the state the service reports.
    ''' </summary>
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
        ' Only the shape of the upload name is checked: the same VAT prefix and five digits, not
        ' necessarily 00042.
        Assert.Matches("^IT01234567890_\d{5}\.xml$", r.uploadFilename)
        ' The archived copy must equal the local invoice byte for byte, so the upload must not
        ' change its content.
        Assert.Equal(File.ReadAllBytes(f.FilePath), File.ReadAllBytes(Path.Combine(_servizio.Archivio, r.uploadFilename)))
        Assert.Contains("Return Code: 0000", amb.Log(f))
        Assert.Contains("Nome file fattureonline: " & r.uploadFilename, amb.Log(f))
        ' StatoFattura and NomeFileAruba are read back on the same logic object straight after the
        ' upload, so they must reflect this upload.
        Assert.Equal(GlobalFattPA.STATO_InCarico, logic.StatoFattura(f))
        Assert.Equal(r.uploadFilename, logic.NomeFileAruba(f))
    End Sub

    <Fact>
    Public Sub UploadFattura_OtherVatNumber_IsRefusedWithoutCallingTheService()
        Dim amb As New Ambiente()
        ' The second argument gives the invoice a VAT number other than the configured one. The
        ' file count on the next line lets the test prove that nothing reached the archive.
        Dim f = amb.Fattura("IT09999999999_00001.xml", "09999999999")
        Dim archiviate As Integer = Directory.GetFiles(_servizio.Archivio).Length
        Dim logic As New FattPaLogic()

        Dim r = logic.UploadFattura(f)

        Assert.Equal(GlobalFattPA.RETURN_CODE_KO, r.returnCode)
        Assert.Equal("La partita iva del cedente/prestatore è diversa dalla vostra partita iva", r.description)
        Assert.Equal(archiviate, Directory.GetFiles(_servizio.Archivio).Length)
        Assert.Contains("Return Code: " & GlobalFattPA.RETURN_CODE_KO, amb.Log(f))
        Assert.Equal(GlobalFattPA.STATO_ErroreInvio, logic.StatoFattura(f))
        ' A refused upload leaves no upload name, only the empty string.
        Assert.Equal("", logic.NomeFileAruba(f))
    End Sub

    <Fact>
    Public Sub UploadFatturaSigned_SendsTheP7m()
        Dim amb As New Ambiente()
        Dim f = amb.Firmata("IT01234567890_00042.xml.p7m")
        Dim logic As New FattPaLogic()

        Dim r = logic.UploadFatturaSigned(f)

        Assert.Equal("0000", r.returnCode)
        Assert.EndsWith(".xml.p7m", r.uploadFilename)
        Assert.Equal(File.ReadAllBytes(f.FilePath), File.ReadAllBytes(Path.Combine(_servizio.Archivio, r.uploadFilename)))
        Assert.Equal(GlobalFattPA.STATO_InCarico, logic.StatoFattura(f))
    End Sub

    <Fact>
    Public Sub ServiceRefusal_IsLoggedAsSendError_AndStopsTheListLoad()
        ' With "intruso" the service refuses the upload, and the asserts below show it answers
        ' with code 0001.
        Dim amb As New Ambiente("intruso")
        Dim f = amb.Fattura("IT01234567890_00050.xml")
        Dim logic As New FattPaLogic()

        Dim r = logic.UploadFattura(f)

        Assert.Equal("0001", r.returnCode)
        Assert.Contains("Descrizione: " & r.description, amb.Log(f))
        Assert.Equal(GlobalFattPA.STATO_ErroreInvio, logic.StatoFattura(f))
        ' Loading the list of sent invoices does not skip the refused entry: it throws an
        ' Exception whose message joins the code and the description.
        Dim ex = Assert.Throws(Of Exception)(Sub() logic.LoadListaFattureInviate())
        Assert.Equal("Errore stato fattura. Codice: 0001 Esito: " & r.description, ex.Message)
    End Sub

    <Fact>
    Public Sub StatoFattura_FollowsTheServiceState_OfTheLastUpload()
        Dim amb As New Ambiente()
        Dim f = amb.Fattura("IT01234567890_00060.xml")
        ' The upload runs on a throwaway FattPaLogic, so the logic created below starts without a
        ' list loaded before the state file exists.
        Dim nome As String = New FattPaLogic().UploadFattura(f).uploadFilename
        Dim stato As String = Path.Combine(_servizio.Archivio, nome & ".stato")

        ' Writing "trasmessa" into the state file is enough for a fresh logic to report
        ' STATO_Trasmessa.
        File.WriteAllText(stato, "trasmessa")
        Dim logic As New FattPaLogic()
        Assert.Equal(GlobalFattPA.STATO_Trasmessa, logic.StatoFattura(f))

        File.WriteAllText(stato, "scartata")
        ' The list is kept between calls, so UpdateListaFatureInviate is needed before the new
        ' "scartata" state shows. That state comes back as "Sconosciuto".
        logic.UpdateListaFatureInviate()
        Assert.Equal("Sconosciuto", logic.StatoFattura(f))

        ' An upload that the service no longer lists does not match it.
        File.Delete(Path.Combine(_servizio.Archivio, nome))
        ' After the archived file is deleted, the service no longer lists the upload, so the
        ' invoice counts as not matching.
        logic.UpdateListaFatureInviate()
        Assert.Equal(GlobalFattPA.STATO_NonCorrispondente, logic.StatoFattura(f))

        ' A later refused upload is the last block of the log.
        GlobalFattPA.IniFile.Piva = "00000000000"
        logic.UploadFattura(f)
        Assert.Equal(GlobalFattPA.STATO_ErroreInvio, logic.StatoFattura(f))
        Assert.Equal("", logic.NomeFileAruba(f))
    End Sub

    <Fact>
    Public Sub ListaFattureInviate_ListsTheUploads_AndKeepsTheListUntilReloaded()
        Dim amb As New Ambiente()
        Dim nome As String = New FattPaLogic().UploadFattura(amb.Fattura("IT01234567890_00070.xml")).uploadFilename
        Dim logic As New FattPaLogic()
        ' The lambda reads the list on each call. Single fails the test unless exactly one entry
        ' has the upload name.
        Dim stato = Function() logic.ListaFattureInviate().fatturapalist.Single(Function(s) s.filename = nome).status

        Assert.Equal("inCarico", stato())
        File.WriteAllText(Path.Combine(_servizio.Archivio, nome & ".stato"), "notifica")
        ' The state file changed, but the list kept by logic still says "inCarico" until
        ' LoadListaFattureInviate reloads it.
        Assert.Equal("inCarico", stato())
        logic.LoadListaFattureInviate()
        Assert.Equal("notifica", stato())
    End Sub
End Class
