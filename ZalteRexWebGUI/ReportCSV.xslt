<?xml version="1.0" encoding="utf-8"?>
<!-- Renders the XML of TemplateService.GetXMLReport as comma-separated values (header line, then one line per row). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" encoding="utf-8" />
  <xsl:template match="/report">
    <xsl:for-each select="columns/column"><xsl:call-template name="v"><xsl:with-param name="s" select="@title" /></xsl:call-template><xsl:if test="position() != last()">,</xsl:if></xsl:for-each>
    <xsl:text>&#13;&#10;</xsl:text>
    <xsl:for-each select="rows/row">
      <xsl:for-each select="cell"><xsl:call-template name="v"><xsl:with-param name="s" select="." /></xsl:call-template><xsl:if test="position() != last()">,</xsl:if></xsl:for-each>
      <xsl:text>&#13;&#10;</xsl:text>
    </xsl:for-each>
  </xsl:template>
  <!-- One quoted value; inner quotes are doubled. -->
  <xsl:template name="v"><xsl:param name="s" />"<xsl:call-template name="q"><xsl:with-param name="s" select="$s" /></xsl:call-template>"</xsl:template>
  <xsl:template name="q"><xsl:param name="s" />
    <xsl:choose>
      <xsl:when test="contains($s, '&quot;')"><xsl:value-of select="substring-before($s, '&quot;')" />""<xsl:call-template name="q"><xsl:with-param name="s" select="substring-after($s, '&quot;')" /></xsl:call-template></xsl:when>
      <xsl:otherwise><xsl:value-of select="$s" /></xsl:otherwise>
    </xsl:choose>
  </xsl:template>
</xsl:stylesheet>
