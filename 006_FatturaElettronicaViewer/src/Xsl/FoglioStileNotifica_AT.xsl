<?xml version="1.0" encoding="UTF-8"?>
<!-- Attestazione di avvenuta trasmissione con impossibilità di recapito (AT) of the exchange system, as an HTML table. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="UTF-8" />
  <xsl:template match="/*">
    <html>
      <body>
        <h3>Attestazione di avvenuta trasmissione con impossibilità di recapito</h3>
        <table border="1" cellpadding="3" style="border-collapse: collapse; font-size: 11px">
          <tr><td>Identificativo SdI</td><td><xsl:value-of select="IdentificativoSdI" /></td></tr>
          <tr><td>Nome file</td><td><xsl:value-of select="NomeFile" /></td></tr>
          <tr><td>Data e ora ricezione</td><td><xsl:value-of select="DataOraRicezione" /></td></tr>
          <tr><td>Destinatario</td><td><xsl:value-of select="Destinatario/Codice" /></td></tr>
          <tr><td>Descrizione destinatario</td><td><xsl:value-of select="Destinatario/Descrizione" /></td></tr>
          <tr><td>Message Id</td><td><xsl:value-of select="MessageId" /></td></tr>
          <tr><td>Note</td><td><xsl:value-of select="Note" /></td></tr>
        </table>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
