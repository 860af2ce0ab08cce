Imports System.IO
Imports System.Security.Cryptography.Pkcs

Namespace FattPA.Frame.Domain

    ''' <summary>
    ''' Una fattura della cartella: i valori letti dal file .xml, o dall'xml dentro il .p7m, il suo stato,
    ''' e l'allegato, che si scrive nel file come blocco Allegati.
    ''' </summary>
    Public Class FatturaXml
        ''' <summary>
        ''' These hold the attachment values read at construction. The setters change them and then
        ''' rewrite the file through ScriviAllegato.
        ''' </summary>
        Private _nomeAllegato As String
        Private _allegato As String
        Private _descrizioneAllegato As String

        ''' <summary>
        ''' The file is read once, here. Missing elements become empty strings through Valore, but a
        ''' missing file or XML that cannot be parsed throws.
        ''' </summary>
        Public Sub New(ByVal path As String)
            FilePath = path
            FileName = IO.Path.GetFileName(path)
            ' Whether the invoice counts as signed depends only on the .p7m extension, compared
            ' case-insensitively. This flag decides how Leggi reads the file and whether
            ' NonFirmata refuses edits.
            Firmato = path.EndsWith(".p7m", StringComparison.OrdinalIgnoreCase)
            Dimensione = New FileInfo(path).Length

            Dim root As XElement = Leggi().Root
            Dim header As XElement = Elemento(root, "FatturaElettronicaHeader")
            Dim body As XElement = Elemento(root, "FatturaElettronicaBody")
            Dim documento As XElement = Elemento(body, "DatiGenerali", "DatiGeneraliDocumento")
            Dim cessionario As XElement = Elemento(header, "CessionarioCommittente")

            PivaCedentePrestatore = Valore(header, "CedentePrestatore", "DatiAnagrafici", "IdFiscaleIVA", "IdCodice")
            Protocollo = Valore(header, "DatiTrasmissione", "ProgressivoInvio")
            NumeroFattura = Valore(documento, "Numero")
            DataFattura = Valore(documento, "Data")
            Destinatario = Valore(cessionario, "DatiAnagrafici", "Anagrafica", "Denominazione")
            ' When there is no Denominazione, the name is built from Nome and Cognome. If Cognome
            ' is missing, Trim removes the trailing space and leaves just the Nome.
            If Destinatario = "" Then Destinatario = (Valore(cessionario, "DatiAnagrafici", "Anagrafica", "Nome") & " " & Valore(cessionario, "DatiAnagrafici", "Anagrafica", "Cognome")).Trim()
            ' Trim removes only outer spaces. The sample's Indirizzo, Comune and Provincia give
            ' "Via Roma 1 Roma RM", as the test expects.
            Sede = (Valore(cessionario, "Sede", "Indirizzo") & " " & Valore(cessionario, "Sede", "Comune") & " " & Valore(cessionario, "Sede", "Provincia")).Trim()

            ' Only the first Allegati block is read. If the body has none, all three values stay
            ' empty.
            Dim allegati As XElement = Elemento(body, "Allegati")
            _nomeAllegato = Valore(allegati, "NomeAttachment")
            _descrizioneAllegato = Valore(allegati, "DescrizioneAttachment")
            _allegato = Valore(allegati, "Attachment")
        End Sub

        Public Property FilePath As String
        Public Property FileName As String
        Public Property Firmato As Boolean
        Public Property Dimensione As Long
        Public Property PivaCedentePrestatore As String
        Public Property Protocollo As String
        Public Property NumeroFattura As String
        Public Property DataFattura As String
        Public Property Destinatario As String
        Public Property Sede As String
        Public Property IsChecked As Boolean
        Public Property Stato As String
        Public Property FileNameAruba As String

        Public Property NomeAllegato As String
            Get
                Return _nomeAllegato
            End Get
            Set(value As String)
                ' The check runs before any field changes, so a refused edit leaves both the
                ' values and the file untouched, as the signed-invoice test checks.
                NonFirmata()
                ' The old name is passed on so that ScriviAllegato can find and remove the block
                ' written under it before writing the renamed one.
                Dim vecchio As String = _nomeAllegato
                _nomeAllegato = value
                ScriviAllegato(vecchio)
            End Set
        End Property

        ''' <summary>Contenuto dell'allegato in base64.</summary>
        Public Property Allegato As String
            Get
                Return _allegato
            End Get
            Set(value As String)
                NonFirmata()
                _allegato = value
                ScriviAllegato(_nomeAllegato)
            End Set
        End Property

        Public Property DescrizioneAllegato As String
            Get
                Return _descrizioneAllegato
            End Get
            Set(value As String)
                NonFirmata()
                _descrizioneAllegato = value
                ScriviAllegato(_nomeAllegato)
            End Set
        End Property

        Public Sub RimuoviAllegato()
            NonFirmata()
            Dim nome As String = _nomeAllegato
            _nomeAllegato = ""
            _allegato = ""
            _descrizioneAllegato = ""
            ' With the name now empty, ScriviAllegato only removes the old block and writes no new
            ' one.
            ScriviAllegato(nome)
        End Sub

        ''' <summary>
        ''' Toglie dal file il blocco Allegati col nome dato e, se c'è un nome, scrive in fondo al corpo
        ''' il blocco con i valori attuali.
        ''' </summary>
        Private Sub ScriviAllegato(ByVal nome As String)
            Dim doc As XDocument = Leggi()
            Dim body As XElement = Elemento(doc.Root, "FatturaElettronicaBody")
            ' Every Allegati block with a matching name is removed, not just the first; blocks
            ' with other names stay. When nome is empty, only blocks whose NomeAttachment is empty
            ' or missing match.
            body.Elements().Where(Function(e) e.Name.LocalName = "Allegati" AndAlso Valore(e, "NomeAttachment") = nome).Remove()

            If Not String.IsNullOrEmpty(_nomeAllegato) Then
                ' The body's own namespace is reused so the new block sits in the same namespace
                ' as its siblings.
                Dim ns As XNamespace = body.Name.Namespace
                Dim blocco As New XElement(ns + "Allegati", New XElement(ns + "NomeAttachment", _nomeAllegato))
                ' The element order is fixed: name, description, content. The description is left
                ' out when it is empty, but Attachment is always written, even when empty.
                If Not String.IsNullOrEmpty(_descrizioneAllegato) Then blocco.Add(New XElement(ns + "DescrizioneAttachment", _descrizioneAllegato))
                blocco.Add(New XElement(ns + "Attachment", _allegato))
                body.Add(blocco)
            End If

            ' Whitespace is preserved on load and not reformatted on save. This is why adding and
            ' then removing an attachment gives back a document deep-equal to the original, as the
            ' test checks.
            doc.Save(FilePath, SaveOptions.DisableFormatting)
            ' Dimensione is refreshed because the rewrite changes the file's length.
            Dimensione = New FileInfo(FilePath).Length
        End Sub

        ' Una fattura firmata non si modifica: si rifiuta prima che cambi un valore.
        Private Sub NonFirmata()
            If Firmato Then Throw New InvalidOperationException("La fattura firmata " & FileName & " non può essere modificata.")
        End Sub

        Private Function Leggi() As XDocument
            If Not Firmato Then Return XDocument.Load(FilePath, LoadOptions.PreserveWhitespace)

            ' For .p7m files, the SignedCms envelope is decoded and its embedded content is parsed
            ' as the invoice. Decode does not check the signature. This path is only ever read,
            ' because NonFirmata stops any save first.
            Dim cms As New SignedCms()
            cms.Decode(File.ReadAllBytes(FilePath))
            Using ms As New MemoryStream(cms.ContentInfo.Content)
                Return XDocument.Load(ms)
            End Using
        End Function

        ' Gli elementi si cercano per nome locale: i figli della fattura non hanno namespace.
        Private Shared Function Elemento(ByVal parent As XElement, ByVal ParamArray nomi As String()) As XElement
            For Each nome In nomi
                ' A missing step ends the walk with Nothing, so callers can pass paths through
                ' absent elements without checking each level.
                If parent Is Nothing Then Exit For
                parent = parent.Elements().FirstOrDefault(Function(e) e.Name.LocalName = nome)
            Next
            Return parent
        End Function

        Private Shared Function Valore(ByVal parent As XElement, ByVal ParamArray nomi As String()) As String
            Dim e As XElement = Elemento(parent, nomi)
            ' Absent elements read as an empty string. XElement.Value joins the text of all
            ' descendants.
            Return If(e Is Nothing, "", e.Value)
        End Function

    End Class

End Namespace
