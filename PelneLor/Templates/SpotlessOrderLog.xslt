<?xml version="1.0" encoding="utf-8"?>
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" indent="yes"/>
  <xsl:template match="/SpotlessOrderLog">
    <xsl:message>Spotless order log (<xsl:value-of select="count(Item)"/>)</xsl:message>
    <html>
      <body>
        <h3>Spotless order log</h3>
        <table border="1" cellpadding="4" style="border-collapse: collapse">
          <tr><th>Time</th><th>Spotless order</th><th>Order date</th><th>Delivery date</th><th>Site</th><th>Order</th><th>Error</th></tr>
          <xsl:for-each select="Item">
            <tr><td><xsl:value-of select="Timestamp"/></td><td><xsl:value-of select="SpotlessOrderID"/></td><td><xsl:value-of select="SpotlessOrderDate"/></td><td><xsl:value-of select="SpotlessDeliveryDate"/></td><td><xsl:value-of select="OrderSite"/></td><td><xsl:value-of select="OrderID"/></td><td><xsl:value-of select="Error"/></td></tr>
          </xsl:for-each>
        </table>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
