<?xml version="1.0" encoding="utf-8"?>
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" indent="yes"/>
  <xsl:template match="/Report">
    <xsl:message>Spotless invoices failed (<xsl:value-of select="count(Item)"/>)</xsl:message>
    <html>
      <body>
        <h3>Spotless invoices failed</h3>
        <table border="1" cellpadding="4" style="border-collapse: collapse">
          <tr><th>Company</th><th>Code</th><th>Order</th><th>Account</th><th>Failure</th></tr>
          <xsl:for-each select="Item">
            <tr><td><xsl:value-of select="CompanyName"/></td><td><xsl:value-of select="CompanyCode"/></td><td><xsl:value-of select="OrderID"/></td><td><xsl:value-of select="OrderAccountID"/></td><td><xsl:for-each select="FailureReason|FailureItem"><div><xsl:value-of select="."/></div></xsl:for-each></td></tr>
          </xsl:for-each>
        </table>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
