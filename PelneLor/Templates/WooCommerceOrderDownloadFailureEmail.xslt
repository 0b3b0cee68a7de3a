<?xml version="1.0" encoding="utf-8"?>
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" indent="yes"/>
  <xsl:template match="/Report">
    <xsl:message>WooCommerce order <xsl:value-of select="WooOrder/OrderNumber"/> from <xsl:value-of select="SiteName"/> failed to import</xsl:message>
    <html>
      <body>
        <h3>WooCommerce order <xsl:value-of select="WooOrder/OrderNumber"/> (<xsl:value-of select="SiteName"/>) was not imported</h3>
        <p>Customer: <xsl:value-of select="WooOrder/BillingAddress/FirstName"/>&#160;<xsl:value-of select="WooOrder/BillingAddress/LastName"/>, <xsl:value-of select="WooOrder/BillingAddress/Email"/><br/>
        Generated <xsl:value-of select="GeneratedDateTime"/></p>
        <table border="1" cellpadding="4" style="border-collapse: collapse">
          <tr><th>Reason</th><th>PLU</th><th>Line item</th><th>Quantity</th><th>Product</th></tr>
          <xsl:for-each select="Failures/Failure">
            <tr><td><xsl:value-of select="Reason"/></td><td><xsl:value-of select="WooPLU"/></td><td><xsl:value-of select="WooLineItem/Name"/></td><td><xsl:value-of select="WooLineItem/Quantity"/></td><td><xsl:value-of select="WooProduct/Name"/></td></tr>
          </xsl:for-each>
        </table>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
