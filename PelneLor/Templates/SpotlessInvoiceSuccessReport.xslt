<?xml version="1.0" encoding="utf-8"?>
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" indent="yes"/>
  <xsl:template match="/Report">
    <xsl:message>Spotless invoices uploaded (<xsl:value-of select="count(Item)"/>)</xsl:message>
    <html>
      <body>
        <h3>Spotless invoices uploaded</h3>
        <table border="1" cellpadding="4" style="border-collapse: collapse">
          <tr><th>Company</th><th>Code</th><th>Order</th><th>Account</th></tr>
          <xsl:for-each select="Item">
            <tr><td><xsl:value-of select="CompanyName"/></td><td><xsl:value-of select="CompanyCode"/></td><td><xsl:value-of select="OrderID"/></td><td><xsl:value-of select="OrderAccountID"/></td></tr>
          </xsl:for-each>
        </table>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
