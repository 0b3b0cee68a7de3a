<?xml version="1.0" encoding="utf-8"?>
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" indent="yes"/>
  <xsl:template match="/Report">
    <xsl:message>CaterCare purchase orders failed (<xsl:value-of select="count(Item)"/>)</xsl:message>
    <html>
      <body>
        <h3>CaterCare purchase orders failed</h3>
        <table border="1" cellpadding="4" style="border-collapse: collapse">
          <tr><th>Company</th><th>Code</th><th>Purchase order</th><th>File</th><th>Failure</th></tr>
          <xsl:for-each select="Item">
            <tr><td><xsl:value-of select="CompanyName"/></td><td><xsl:value-of select="CompanyCode"/></td><td><xsl:value-of select="PurchaseOrderNumber"/></td><td><xsl:value-of select="Filename"/></td><td><xsl:for-each select="FailureReason|FailureItem"><div><xsl:value-of select="."/></div></xsl:for-each></td></tr>
          </xsl:for-each>
        </table>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
