<?xml version="1.0" encoding="utf-8"?>
<!-- Renders the XML of ReportGenerator.Operations.TemplateService.GetXMLReport as an HTML table
     (display, print and HTML/Excel export of the custom reports). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" indent="no" />
  <xsl:template match="/report">
    <table class="report" cellspacing="0" cellpadding="2" border="1">
      <tr>
        <xsl:for-each select="columns/column">
          <th class="list-header"><xsl:value-of select="@title" /></th>
        </xsl:for-each>
      </tr>
      <xsl:for-each select="rows/row">
        <tr>
          <xsl:for-each select="cell">
            <xsl:variable name="pos" select="position()" />
            <xsl:variable name="col" select="/report/columns/column[$pos]" />
            <td>
              <xsl:attribute name="style">
                <xsl:if test="$col/@width">width:<xsl:value-of select="$col/@width" />ex;</xsl:if>
                <xsl:if test="$col/@align">text-align:<xsl:value-of select="$col/@align" />;</xsl:if>
                <xsl:if test="$col/@font">font-family:<xsl:value-of select="$col/@font" />;</xsl:if>
                <xsl:if test="$col/@size">font-size:<xsl:value-of select="$col/@size" />pt;</xsl:if>
                <xsl:if test="$col/@bold='true'">font-weight:bold;</xsl:if>
                <xsl:if test="$col/@italic='true'">font-style:italic;</xsl:if>
                <xsl:if test="$col/@underline='true'">text-decoration:underline;</xsl:if>
              </xsl:attribute>
              <xsl:value-of select="." />
            </td>
          </xsl:for-each>
        </tr>
      </xsl:for-each>
    </table>
  </xsl:template>
</xsl:stylesheet>
