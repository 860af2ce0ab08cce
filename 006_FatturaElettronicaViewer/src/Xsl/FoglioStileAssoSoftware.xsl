<?xml version="1.0" encoding="UTF-8"?>
<!-- Invoice preview, compact layout: parties side by side, then each body with its document
     data, lines, VAT summary, payment and attachments. Works for ordinary (FPA12/FPR12) and
     simplified (FSM10) invoices. The two placeholders are filled when the invoice is printed. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="UTF-8" indent="yes" />

  <xsl:template match="/*">
    <html>
      <head>
        <style>
          body { font-family: Arial, sans-serif; font-size: 11px; }
          table { border-collapse: collapse; width: 100%; margin-bottom: 8px; }
          th, td { border: 1px solid #999; padding: 3px; text-align: left; vertical-align: top; }
          th { background: #ddd; }
          td.num { text-align: right; }
        </style>
      </head>
      <body>
        <table>
          <tr><th>Cedente / Prestatore</th><th>Cessionario / Committente</th></tr>
          <tr>
            <td><xsl:apply-templates select="FatturaElettronicaHeader/CedentePrestatore" /></td>
            <td><xsl:apply-templates select="FatturaElettronicaHeader/CessionarioCommittente" /></td>
          </tr>
        </table>
        <xsl:for-each select="FatturaElettronicaBody">
          <xsl:variable name="doc" select="DatiGenerali/DatiGeneraliDocumento" />
          <table>
            <tr><th>Tipo documento</th><th>Numero</th><th>Data</th><th>Divisa</th><th>Totale documento</th></tr>
            <tr>
              <td><xsl:value-of select="$doc/TipoDocumento" /></td>
              <td><xsl:value-of select="$doc/Numero" /></td>
              <td><xsl:value-of select="$doc/Data" /></td>
              <td><xsl:value-of select="$doc/Divisa" /></td>
              <td class="num"><xsl:value-of select="$doc/ImportoTotaleDocumento" /></td>
            </tr>
          </table>
          <xsl:for-each select="$doc/Causale"><p><xsl:value-of select="." /></p></xsl:for-each>
          <xsl:for-each select="DatiGenerali/DatiDDT">
            <p>DDT n. <xsl:value-of select="NumeroDDT" /> del <xsl:value-of select="DataDDT" /></p>
          </xsl:for-each>
          <table>
            <tr><th>Descrizione</th><th>Quantità</th><th>Prezzo unitario</th><th>Importo</th><th>IVA %</th></tr>
            <xsl:for-each select="DatiBeniServizi/DettaglioLinee | DatiBeniServizi[Descrizione]">
              <xsl:for-each select="*[starts-with(local-name(), 'OpzPreLinea')]/textDescrizione">
                <tr><td colspan="5"><xsl:value-of select="." /></td></tr>
              </xsl:for-each>
              <tr>
                <td><xsl:value-of select="Descrizione" /></td>
                <td class="num"><xsl:value-of select="Quantita" /><xsl:text> </xsl:text><xsl:value-of select="UnitaMisura" /></td>
                <td class="num"><xsl:value-of select="PrezzoUnitario" /></td>
                <td class="num"><xsl:value-of select="PrezzoTotale | Importo" /></td>
                <td class="num"><xsl:value-of select="AliquotaIVA | DatiIVA/Aliquota" /><xsl:value-of select="Natura" /></td>
              </tr>
            </xsl:for-each>
          </table>
          <xsl:if test="DatiBeniServizi/DatiRiepilogo">
            <table>
              <tr><th>IVA %</th><th>Natura</th><th>Imponibile</th><th>Imposta</th><th>Esigibilità</th></tr>
              <xsl:for-each select="DatiBeniServizi/DatiRiepilogo">
                <tr>
                  <td class="num"><xsl:value-of select="AliquotaIVA" /></td>
                  <td><xsl:value-of select="Natura" /></td>
                  <td class="num"><xsl:value-of select="ImponibileImporto" /></td>
                  <td class="num"><xsl:value-of select="Imposta" /></td>
                  <td><xsl:value-of select="EsigibilitaIVA" /></td>
                </tr>
              </xsl:for-each>
            </table>
          </xsl:if>
          <xsl:for-each select="DatiPagamento/DettaglioPagamento">
            <p>Pagamento <xsl:value-of select="ModalitaPagamento" /> di <xsl:value-of select="ImportoPagamento" />
              entro il <xsl:value-of select="DataScadenzaPagamento" /><xsl:if test="IBAN"> - IBAN <xsl:value-of select="IBAN" /></xsl:if></p>
          </xsl:for-each>
          <xsl:for-each select="Allegati">
            <p>Allegato: <xsl:value-of select="NomeAttachment" /><xsl:text> </xsl:text><xsl:value-of select="DescrizioneAttachment" /></p>
          </xsl:for-each>
        </xsl:for-each>
        <p><span class="dataricezione-placeholder"></span></p>
        <div class="notifica-placeholder"></div>
      </body>
    </html>
  </xsl:template>

  <!-- A party of either format: name, VAT and tax code, address. -->
  <xsl:template match="CedentePrestatore | CessionarioCommittente">
    <b><xsl:value-of select=".//Denominazione" /><xsl:value-of select=".//Cognome" /><xsl:text> </xsl:text><xsl:value-of select=".//Nome" /></b><br />
    <xsl:if test=".//IdFiscaleIVA">P.IVA <xsl:value-of select=".//IdFiscaleIVA/IdPaese" /><xsl:value-of select=".//IdFiscaleIVA/IdCodice" /><br /></xsl:if>
    <xsl:if test=".//CodiceFiscale">C.F. <xsl:value-of select=".//CodiceFiscale" /><br /></xsl:if>
    <xsl:for-each select=".//Sede[1]">
      <xsl:value-of select="Indirizzo" /><xsl:text> </xsl:text><xsl:value-of select="NumeroCivico" /><br />
      <xsl:value-of select="CAP" /><xsl:text> </xsl:text><xsl:value-of select="Comune" /><xsl:text> </xsl:text><xsl:value-of select="Provincia" /><xsl:text> </xsl:text><xsl:value-of select="Nazione" />
    </xsl:for-each>
  </xsl:template>
</xsl:stylesheet>
