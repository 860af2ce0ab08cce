<?xml version="1.0" encoding="UTF-8"?>
<!-- Notifica di esito del committente (EC) of the exchange system, as an HTML table. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="UTF-8" />
  <xsl:template match="/*">
    <html>
      <body>
        <h3>Notifica di esito del committente</h3>
        <table border="1" cellpadding="3" style="border-collapse: collapse; font-size: 11px">
          <tr><td>Identificativo SdI</td><td><xsl:value-of select="IdentificativoSdI" /></td></tr>
          <tr><td>Numero fattura</td><td><xsl:value-of select="RiferimentoFattura/NumeroFattura" /></td></tr>
          <tr><td>Anno fattura</td><td><xsl:value-of select="RiferimentoFattura/AnnoFattura" /></td></tr>
          <tr><td>Esito</td><td><xsl:value-of select="Esito" /></td></tr>
          <tr><td>Descrizione</td><td><xsl:value-of select="Descrizione" /></td></tr>
          <tr><td>Message Id committente</td><td><xsl:value-of select="MessageIdCommittente" /></td></tr>
        </table>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
