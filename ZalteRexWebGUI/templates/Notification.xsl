<?xml version="1.0" encoding="utf-8"?>
<!-- Body of every notification mail, included by the <Target><Operation>.xslt templates, which set $action. The
     item is the new object, or the old one when it was deleted. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" />
  <xsl:template match="/message">
    <xsl:variable name="item" select="(old | new)[last()]" />
    <html><body>
      <p>Dear %RECIPIENT%,</p>
      <p><xsl:value-of select="$action" /> by <xsl:value-of select="initiator/DisplayName" /> in project
        <xsl:value-of select="($item/ProjectName | $item/Project/Name)[1]" />:</p>
      <p><b><xsl:value-of select="$item/Title | $item/FileName | $item/PostedToTitle" /></b></p>
      <p><xsl:value-of select="$item/DescriptionWithoutTags | $item/MessageText" /></p>
      <p><a href="{serverpath}"><xsl:value-of select="serverpath" /></a></p>
    </body></html>
  </xsl:template>
</xsl:stylesheet>
