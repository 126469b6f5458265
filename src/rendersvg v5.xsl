<?xml version="1.0" encoding="utf-8"?>
<!-- Turns the Diagram Detail report into SVG: a box, a name and the image of each symbol. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform" xmlns:xlink="http://www.w3.org/1999/xlink">
  <xsl:output method="xml" />
  <xsl:param name="AssemblyFilePath" />
  <xsl:template match="/">
    <xsl:variable name="diagram" select="SAReport/SALevel/SAItem[1]" />
    <svg width="{count($diagram/SAItem) * 160 + 20}" height="140">
      <title><xsl:value-of select="$diagram/@Name" /></title>
      <desc><xsl:value-of select="$AssemblyFilePath" /></desc>
      <xsl:for-each select="$diagram/SAItem">
        <xsl:variable name="x" select="(position() - 1) * 160 + 20" />
        <rect x="{$x}" y="20" width="140" height="100" fill="white" stroke="black" />
        <text x="{$x + 10}" y="40"><xsl:value-of select="@Name" /></text>
        <xsl:if test="@Image">
          <image x="{$x + 10}" y="50" width="60" height="60" xlink:href="{@Image}" />
        </xsl:if>
      </xsl:for-each>
    </svg>
  </xsl:template>
</xsl:stylesheet>
