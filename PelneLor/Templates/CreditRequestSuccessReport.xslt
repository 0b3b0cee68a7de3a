<?xml version="1.0" encoding="utf-8"?>
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" indent="yes"/>
  <xsl:template match="/Report">
    <xsl:message>CaterCare credit requests downloaded (<xsl:value-of select="count(Item)"/>)</xsl:message>
    <html>
      <body>
        <h3>CaterCare credit requests downloaded</h3>
        <table border="1" cellpadding="4" style="border-collapse: collapse">
          <tr><th>Company code</th><th>Invoice</th><th>File</th></tr>
          <xsl:for-each select="Item">
            <tr><td><xsl:value-of select="CompanyCode"/></td><td><xsl:value-of select="InvoiceNumber"/></td><td><xsl:value-of select="Filename"/></td></tr>
          </xsl:for-each>
        </table>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
