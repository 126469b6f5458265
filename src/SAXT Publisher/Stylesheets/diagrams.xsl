<?xml version="1.0" encoding="utf-8"?>
<!-- Shows a diagram of a report and a table of its symbols. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" />
  <xsl:template match="/">
    <html>
      <body>
        <xsl:for-each select="SAReport/SALevel/SAItem">
          <h1><xsl:value-of select="@Name" /></h1>
          <table>
            <tr><th>Symbol</th><th>Type</th><th>Id</th></tr>
            <xsl:for-each select="SAItem">
              <tr><td><xsl:value-of select="@Name" /></td><td><xsl:value-of select="@Type" /></td><td><xsl:value-of select="@DDID" /></td></tr>
            </xsl:for-each>
          </table>
        </xsl:for-each>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
