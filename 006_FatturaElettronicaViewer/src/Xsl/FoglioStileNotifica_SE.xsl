<?xml version="1.0" encoding="UTF-8"?>
<!-- Scarto esito committente (SE) of the exchange system, as an HTML table. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="UTF-8" />
  <xsl:template match="/*">
    <html>
      <body>
        <h3>Scarto esito committente</h3>
        <table border="1" cellpadding="3" style="border-collapse: collapse; font-size: 11px">
          <tr><td>Identificativo SdI</td><td><xsl:value-of select="IdentificativoSdI" /></td></tr>
          <tr><td>Numero fattura</td><td><xsl:value-of select="RiferimentoFattura/NumeroFattura" /></td></tr>
          <tr><td>Anno fattura</td><td><xsl:value-of select="RiferimentoFattura/AnnoFattura" /></td></tr>
          <tr><td>Scarto</td><td><xsl:value-of select="Scarto" /></td></tr>
          <tr><td>Message Id committente</td><td><xsl:value-of select="MessageIdCommittente" /></td></tr>
          <tr><td>Message Id</td><td><xsl:value-of select="MessageId" /></td></tr>
          <tr><td>Note</td><td><xsl:value-of select="Note" /></td></tr>
        </table>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
