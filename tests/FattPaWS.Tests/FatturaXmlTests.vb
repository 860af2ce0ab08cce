Imports System.IO
Imports FattPA.Frame.Domain
Imports Xunit

''' <summary>
''' The collection shares ServizioFixture. With parallelization disabled, the tests also never run
''' at the same time on the shared GlobalFattPA state.
''' </summary>
<Collection("FattPa")>
Public Class FatturaXmlTests

    <Fact>
    Public Sub FatturaXml_ReadsTheInvoice_FromXmlAndFromP7m()
        Dim amb As New Ambiente()
        Dim xml = amb.Fattura("a.xml")
        Dim p7m = amb.Firmata("b.xml.p7m")

        ' Both files come from the same sample, so the plain reader and the SignedCms reader must
        ' give identical values.
        For Each f In {xml, p7m}
            Assert.Equal({"01234567890", "00042", "17", "2026-12-01", "Comune di Prova", "Via Roma 1 Roma RM", ""},
                         {f.PivaCedentePrestatore, f.Protocollo, f.NumeroFattura, f.DataFattura, f.Destinatario, f.Sede, f.NomeAllegato})
            Assert.Equal(New FileInfo(f.FilePath).Length, f.Dimensione)
        Next
        Assert.False(xml.Firmato)
        Assert.True(p7m.Firmato)
    End Sub

    <Fact>
    Public Sub Allegato_IsWrittenIntoTheInvoice_AndRemoved()
        Dim amb As New Ambiente()
        Dim f = amb.Fattura("a.xml")
        Dim originale = XDocument.Load(f.FilePath)

        ' Each setter rewrites the file. The name creates the block, then each later setter
        ' removes it by that name and writes it again, so only one Allegati block remains.
        f.NomeAllegato = "contratto.pdf"
        f.Allegato = "JVBERi0x"
        f.DescrizioneAllegato = "Contratto"

        Dim body = XDocument.Load(f.FilePath).Root.Element("FatturaElettronicaBody")
        Dim allegati = body.Elements().Last()
        Assert.Equal("Allegati", allegati.Name.LocalName)
        ' Name.ToString() would include any namespace, so this also checks that the new elements
        ' are unqualified, like the sample's.
        Assert.Equal({"NomeAttachment", "DescrizioneAttachment", "Attachment"}, allegati.Elements().Select(Function(e) e.Name.ToString()))
        Assert.Equal({"contratto.pdf", "Contratto", "JVBERi0x"}, allegati.Elements().Select(Function(e) e.Value))
        Assert.Single(body.Elements("Allegati"))

        Dim riletta As New FatturaXml(f.FilePath)
        Assert.Equal("contratto.pdf", riletta.NomeAllegato)
        riletta.RimuoviAllegato()

        Assert.Equal("", New FatturaXml(f.FilePath).NomeAllegato)
        ' Deep equality shows the add-and-remove round trip restores the original document
        ' exactly.
        Assert.True(XNode.DeepEquals(originale.Root, XDocument.Load(f.FilePath).Root))
    End Sub

    <Fact>
    Public Sub Allegato_OnASignedInvoice_IsRefused()
        Dim amb As New Ambiente()
        Dim f = amb.Firmata("b.xml.p7m")

        Assert.Throws(Of InvalidOperationException)(Sub() f.NomeAllegato = "contratto.pdf")
        ' The refused edit leaves the name empty and the file byte-identical to the signed sample.
        Assert.Equal("", f.NomeAllegato)
        Assert.Equal(File.ReadAllBytes("data/fattura.xml.p7m"), File.ReadAllBytes(f.FilePath))
    End Sub
End Class
