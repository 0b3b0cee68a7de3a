<?xml version="1.0" encoding="utf-8"?>
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" indent="yes"/>
  <xsl:template match="/Report">
    <xsl:message>WooCommerce order <xsl:value-of select="WooOrder/OrderNumber"/> imported from <xsl:value-of select="SiteName"/> as order <xsl:value-of select="SmsOrder/ID"/></xsl:message>
    <html>
      <body>
        <h3>WooCommerce order <xsl:value-of select="WooOrder/OrderNumber"/> (<xsl:value-of select="SiteName"/>)</h3>
        <p>Customer: <xsl:value-of select="WooOrder/BillingAddress/FirstName"/>&#160;<xsl:value-of select="WooOrder/BillingAddress/LastName"/>, <xsl:value-of select="WooOrder/BillingAddress/Email"/><br/>
        Order <xsl:value-of select="SmsOrder/ID"/>, total <xsl:value-of select="WooOrder/TotalInc"/>, generated <xsl:value-of select="GeneratedDateTime"/></p>
        <table border="1" cellpadding="4" style="border-collapse: collapse">
          <tr><th>PLU</th><th>Product</th><th>Quantity</th><th>Price ex</th><th>Notes</th></tr>
          <xsl:for-each select="SmsOrder/OrderItems/OrderItem">
            <tr><td><xsl:value-of select="PLU"/></td><td><xsl:value-of select="Name"/></td><td><xsl:value-of select="Quantity"/></td><td><xsl:value-of select="PriceEx"/></td><td><xsl:value-of select="Notes"/></td></tr>
          </xsl:for-each>
        </table>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
