<?xml version="1.0" encoding="utf-8"?>
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" indent="yes"/>
  <xsl:template match="/Report">
    <xsl:message>CaterCare catalogue uploaded (<xsl:value-of select="count(Item)"/>)</xsl:message>
    <html>
      <body>
        <h3>CaterCare catalogue uploaded</h3>
        <table border="1" cellpadding="4" style="border-collapse: collapse">
          <tr><th>Code</th><th>Description</th><th>Unit</th><th>Price</th></tr>
          <xsl:for-each select="Item">
            <tr><td><xsl:value-of select="Code"/></td><td><xsl:value-of select="Description"/></td><td><xsl:value-of select="UnitOfMeasure"/></td><td><xsl:value-of select="Price"/></td></tr>
          </xsl:for-each>
        </table>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
