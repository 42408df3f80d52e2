<?xml version="1.0" encoding="utf-8"?>
<!-- web.config of the web application (4.0.x layout): the installer's sections (SolvetixConfig storage,
     ZalteRexConfig with the attachment mode, BugByEmail) and the settings of system.web it owns; everything
     else of the packaged web.config is copied. Parameters come from WebConfigHelper.WriteFile. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" indent="yes" encoding="utf-8"/>
  <xsl:param name="connectionString"/>
  <xsl:param name="attachmentSaveMode" select="'Database'"/>
  <xsl:param name="directoryStorage"/>
  <xsl:param name="maxRequestLength"/>
  <xsl:param name="authenticationMode" select="'Forms'"/>
  <xsl:param name="sessionStateMode"/>
  <xsl:param name="sessionStateConnString"/>
  <xsl:param name="sessionStateCookieless"/>
  <xsl:param name="sessionStateTimeout"/>
  <xsl:param name="sessionStateServerConnString"/>
  <xsl:param name="passwordHashKey"/>
  <xsl:variable name="owned" select="'|SolvetixConfig|ZalteRexConfig|BugByEmail|'"/>

  <xsl:template match="@*|node()">
    <xsl:copy><xsl:apply-templates select="@*|node()"/></xsl:copy>
  </xsl:template>

  <xsl:template match="/configuration">
    <configuration>
      <configSections>
        <section name="SolvetixConfig" type="Solvetix.Core.SolvetixConfigSectionHanlder,Solvetix.Core"/>
        <section name="ZalteRexConfig" type="ZalteRex.Common.EPConfigSectionHandler,ZalteRex.Common"/>
        <section name="BugByEmail" type="ZalteRex.Web.BugByEmail.BugByEmailSectionHandler,ZalteRex.Web.BugByEmail"/>
        <xsl:apply-templates select="configSections/*[not(contains($owned, concat('|', @name, '|')))]"/>
      </configSections>
      <xsl:choose>
        <xsl:when test="BugByEmail"><xsl:apply-templates select="BugByEmail"/></xsl:when>
        <xsl:otherwise>
          <BugByEmail enabled="false">
            <Options projectName="Default project name for BugByEmail" userName="ZalteRexUserNameToAddBug"/>
            <Connection interval="10" server="POP3Server" user="POP3UserName" password="POP3Password"/>
          </BugByEmail>
        </xsl:otherwise>
      </xsl:choose>
      <SolvetixConfig>
        <Storage mode="SQL" connectionString="{$connectionString}"/>
        <FileHelper provider="ZalteRex.Common.WebFileHelper" assembly="ZalteRex.Web.Common"/>
        <DataProvider mode="SQL" assembly="ZalteRex.DataFacade.SqlProvider"/>
        <EntityAssembly name="ZalteRex.BusinessLogic.Entities"/>
        <EntityAssembly name="ReportGenerator.Core"/>
        <EntityAssembly name="Solvetix.Core"/>
        <MapperAssembly name="ZalteRex.DataFacade"/>
        <MapperAssembly name="ReportGenerator.Core"/>
        <MapperAssembly name="Solvetix.Core"/>
      </SolvetixConfig>
      <ZalteRexConfig>
        <xsl:choose>
          <xsl:when test="ZalteRexConfig"><xsl:apply-templates select="ZalteRexConfig/*[name() != 'Uploading']"/></xsl:when>
          <xsl:otherwise>
            <CacheProvider assembly="ZalteRex.Web.Common" type="ZalteRex.Common.WebCacheProvider"/>
            <CommandFolderRel path="queries\"/>
            <TemplateFolderRel path="templates\"/>
            <ResourceProvider provider="ZalteRex.Web.Resources.EnglishResourceProvider" assembly="ZalteRex.Web.Resources.English"/>
            <Emailer assembly="ZalteRex.Templates"/>
            <DefaultRoleForNewUser value="1"/>
            <FirstDayOfWeek value="1"/>
            <ReportsXSLT folderpath="" display="ReportDefault.xslt" print="ReportDefault.xslt" csvexport="ReportCSV.xslt"/>
          </xsl:otherwise>
        </xsl:choose>
        <xsl:choose>
          <xsl:when test="$attachmentSaveMode = 'Database'"><Uploading mode="db"/></xsl:when>
          <xsl:when test="$attachmentSaveMode = 'Disabled'"><Uploading mode="disable"/></xsl:when>
          <xsl:otherwise><Uploading mode="folder" folder="{$directoryStorage}"/></xsl:otherwise>
        </xsl:choose>
      </ZalteRexConfig>
      <xsl:apply-templates select="*[name() != 'configSections' and not(contains($owned, concat('|', name(), '|')))]"/>
    </configuration>
  </xsl:template>

  <xsl:template match="/configuration/system.web">
    <xsl:copy>
      <xsl:apply-templates select="@*|node()"/>
      <xsl:if test="$passwordHashKey != '' and not(machineKey)">
        <machineKey validationKey="{$passwordHashKey}" decryptionKey="AutoGenerate,IsolateApps" validation="SHA1"/>
      </xsl:if>
    </xsl:copy>
  </xsl:template>
  <xsl:template match="system.web/machineKey/@validationKey">
    <xsl:attribute name="validationKey"><xsl:choose><xsl:when test="$passwordHashKey != ''"><xsl:value-of select="$passwordHashKey"/></xsl:when><xsl:otherwise><xsl:value-of select="."/></xsl:otherwise></xsl:choose></xsl:attribute>
  </xsl:template>
  <xsl:template match="system.web/httpRuntime/@maxRequestLength">
    <xsl:attribute name="maxRequestLength"><xsl:choose><xsl:when test="$maxRequestLength != ''"><xsl:value-of select="$maxRequestLength"/></xsl:when><xsl:otherwise><xsl:value-of select="."/></xsl:otherwise></xsl:choose></xsl:attribute>
  </xsl:template>
  <xsl:template match="system.web/authentication/@mode">
    <xsl:attribute name="mode"><xsl:choose><xsl:when test="$authenticationMode != ''"><xsl:value-of select="$authenticationMode"/></xsl:when><xsl:otherwise><xsl:value-of select="."/></xsl:otherwise></xsl:choose></xsl:attribute>
  </xsl:template>
  <xsl:template match="system.web/sessionState">
    <xsl:copy>
      <xsl:apply-templates select="@*"/>
      <xsl:if test="$sessionStateMode != ''"><xsl:attribute name="mode"><xsl:value-of select="$sessionStateMode"/></xsl:attribute></xsl:if>
      <xsl:if test="$sessionStateConnString != ''"><xsl:attribute name="sqlConnectionString"><xsl:value-of select="$sessionStateConnString"/></xsl:attribute></xsl:if>
      <xsl:if test="$sessionStateCookieless != ''"><xsl:attribute name="cookieless"><xsl:value-of select="$sessionStateCookieless"/></xsl:attribute></xsl:if>
      <xsl:if test="$sessionStateTimeout != ''"><xsl:attribute name="timeout"><xsl:value-of select="$sessionStateTimeout"/></xsl:attribute></xsl:if>
      <xsl:if test="$sessionStateServerConnString != ''"><xsl:attribute name="stateConnectionString"><xsl:value-of select="$sessionStateServerConnString"/></xsl:attribute></xsl:if>
      <xsl:apply-templates select="node()"/>
    </xsl:copy>
  </xsl:template>
</xsl:stylesheet>
