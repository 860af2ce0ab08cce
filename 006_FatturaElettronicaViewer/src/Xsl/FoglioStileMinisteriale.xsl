<?xml version="1.0" encoding="UTF-8"?>
<!-- Invoice preview in the ministry's layout: one titled section per block of the FatturaPA
     format, each field as "label: value". Works for ordinary and simplified invoices. The two
     placeholders are filled when the invoice is printed. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="UTF-8" />

  <xsl:template match="/*">
    <html>
      <head>
        <style>
          body { font-family: Verdana, sans-serif; font-size: 11px; }
          h2 { font-size: 14px; }
          h3 { font-size: 12px; background: #eee; padding: 2px; }
          div.linea { border-bottom: 1px dotted #999; margin: 4px 0; }
        </style>
      </head>
      <body>
        <h2>FATTURA ELETTRONICA - versione <xsl:value-of select="@versione" /></h2>
        <h3>Dati relativi alla trasmissione</h3>
        <xsl:apply-templates select="FatturaElettronicaHeader/DatiTrasmissione//*[not(*)]" />
        <h3>Dati del cedente / prestatore</h3>
        <xsl:apply-templates select="FatturaElettronicaHeader/CedentePrestatore//*[not(*)]" />
        <h3>Dati del cessionario / committente</h3>
        <xsl:apply-templates select="FatturaElettronicaHeader/CessionarioCommittente//*[not(*)]" />
        <xsl:for-each select="FatturaElettronicaBody">
          <h3>Dati generali del documento</h3>
          <xsl:apply-templates select="DatiGenerali//*[not(*)]" />
          <h3>Dati relativi ai beni ceduti / servizi prestati</h3>
          <xsl:for-each select="DatiBeniServizi/DettaglioLinee | DatiBeniServizi[Descrizione]">
            <div class="linea"><xsl:apply-templates select=".//*[not(*)]" /></div>
          </xsl:for-each>
          <xsl:for-each select="DatiBeniServizi/DatiRiepilogo">
            <div class="linea"><b>Riepilogo IVA</b><xsl:apply-templates select="*" /></div>
          </xsl:for-each>
          <xsl:if test="DatiPagamento">
            <h3>Dati relativi al pagamento</h3>
            <xsl:apply-templates select="DatiPagamento//*[not(*)]" />
          </xsl:if>
          <xsl:if test="Allegati">
            <h3>Allegati</h3>
            <xsl:for-each select="Allegati">
              <div><xsl:value-of select="NomeAttachment" /><xsl:text> </xsl:text><xsl:value-of select="DescrizioneAttachment" /></div>
            </xsl:for-each>
          </xsl:if>
        </xsl:for-each>
        <p><span class="dataricezione-placeholder"></span></p>
        <div class="notifica-placeholder"></div>
      </body>
    </html>
  </xsl:template>

  <!-- A field: its element name and its value. -->
  <xsl:template match="*">
    <div><xsl:value-of select="local-name()" />: <b><xsl:value-of select="." /></b></div>
  </xsl:template>
</xsl:stylesheet>
