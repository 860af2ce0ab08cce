<?xml version="1.0" encoding="UTF-8"?>
<!-- Invoice report (JalnorixReport): one printed page per PaginaReport. StatoFatture 2 is the
     received invoices' report, any other value the sent invoices' one. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="UTF-8" />

  <xsl:template match="/JalnorixReport">
    <xsl:variable name="ricevute" select="StatoFatture = 2" />
    <html>
      <head>
        <style>
          body { font-family: Arial, sans-serif; font-size: 10px; }
          table { border-collapse: collapse; width: 100%; }
          th, td { border: 1px solid #999; padding: 2px; text-align: left; }
          td.num { text-align: right; }
          div.pagina { page-break-after: always; }
        </style>
      </head>
      <body>
        <xsl:for-each select="PaginaReport">
          <div class="pagina">
            <h3>
              Report fatture <xsl:if test="$ricevute">ricevute</xsl:if><xsl:if test="not($ricevute)">inviate</xsl:if> -
              <xsl:value-of select="../DenominazioneAzienda" /> (P.IVA <xsl:value-of select="../PartitaIvaAzienda" />)
            </h3>
            <p>Data report: <xsl:value-of select="../DataReport" /> - Pagina <xsl:value-of select="NumeroPagina" /> di <xsl:value-of select="TotalePagine" /></p>
            <table>
              <tr>
                <th>Numero</th><th>Data</th>
                <th><xsl:if test="$ricevute">Fornitore</xsl:if><xsl:if test="not($ricevute)">Cliente</xsl:if></th>
                <th>Totale</th>
                <th><xsl:if test="$ricevute">Data Ricezione</xsl:if><xsl:if test="not($ricevute)">Data Ricezione SdI</xsl:if></th>
                <xsl:if test="not($ricevute)"><th>Data Consegna</th><th>Stato</th></xsl:if>
              </tr>
              <xsl:for-each select="RighePagina">
                <tr>
                  <td><xsl:value-of select="NumeroDocumento" /></td>
                  <td><xsl:value-of select="DataDocumento" /></td>
                  <td><xsl:value-of select="RagioneSociale" /></td>
                  <td class="num"><xsl:value-of select="TotaleDocumento" /></td>
                  <td><xsl:value-of select="DataRicezione" /></td>
                  <xsl:if test="not($ricevute)">
                    <td><xsl:value-of select="DataConsegna" /></td>
                    <td><xsl:value-of select="StatoFattura" /></td>
                  </xsl:if>
                </tr>
              </xsl:for-each>
            </table>
          </div>
        </xsl:for-each>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
