<?xml version="1.0" encoding="utf-8"?>
<!-- Shows each item of a report: its name, class, type and id. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" />
  <xsl:template match="/">
    <html>
      <body>
        <xsl:for-each select="SAReport/SALevel/SAItem">
          <h1><xsl:value-of select="@Name" /></h1>
          <p>Class <xsl:value-of select="@Class" />, type <xsl:value-of select="@Type" />, id <xsl:value-of select="@DDID" /></p>
        </xsl:for-each>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
