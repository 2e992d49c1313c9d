<?xml version="1.0" encoding="utf-8"?>
<!-- The message report mail: MessageProcessorManager renders the MessageReport XML (root Report) with this template. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" indent="yes"/>

  <xsl:template match="/Report">
    <html>
      <head><title><xsl:value-of select="@Title"/></title></head>
      <body style="font-family: Arial, sans-serif; font-size: 10pt">
        <h1><xsl:value-of select="@MainHeader"/></h1>
        <p class="{@IconName}"><b>Status: </b><xsl:value-of select="@StatusDescription"/></p>
        <xsl:if test="Info|Warning|Error">
          <h2>Messages</h2>
          <ul><xsl:apply-templates select="Info|Warning|Error"/></ul>
        </xsl:if>
        <xsl:for-each select="*[not(self::Info or self::Warning or self::Error)]">
          <h2><xsl:value-of select="local-name()"/></h2>
          <ul><xsl:apply-templates select="*"/></ul>
        </xsl:for-each>
      </body>
    </html>
  </xsl:template>

  <!-- An item: its kind (but for the name-value lines), its name, e-mail or description, its text and result. -->
  <xsl:template match="*">
    <li class="{@IconName}">
      <b>
        <xsl:if test="not(self::GeneralInfo or self::RecipientInfo or self::TechnicalInfo)"><xsl:value-of select="local-name()"/><xsl:text> </xsl:text></xsl:if>
        <xsl:value-of select="(@Name|@Email|@Description)[1]"/>
      </b>
      <xsl:if test="@Direction"> (<xsl:value-of select="@Direction"/>)</xsl:if>
      <xsl:if test="text()">: <xsl:value-of select="text()"/></xsl:if>
      <xsl:if test="@Result"> - <i><xsl:value-of select="@Result"/></i></xsl:if>
      <xsl:if test="*"><ul><xsl:apply-templates select="*"/></ul></xsl:if>
    </li>
  </xsl:template>
</xsl:stylesheet>
