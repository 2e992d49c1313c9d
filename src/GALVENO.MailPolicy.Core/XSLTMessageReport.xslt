<?xml version="1.0" encoding="utf-8"?>
<!-- Built-in HTML template for the XML that MessageReport writes (root Report). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" indent="yes"/>

  <xsl:template match="/Report">
    <html>
      <head>
        <title><xsl:value-of select="@Title"/></title>
        <style>
          body { font-family: Arial, sans-serif; font-size: 10pt; }
          .Warning, .warning, .warningBig { color: #a06000; }
          .Error, .error, .errorBig, .condition_not_match { color: #c00000; }
          .successBig, .condition_match, .action_changed { color: #007000; }
          pre { font-size: 9pt; }
        </style>
      </head>
      <body>
        <h1><xsl:value-of select="@MainHeader"/></h1>
        <xsl:if test="@StatusDescription">
          <p class="{@IconName}"><b>Status: </b><xsl:value-of select="@StatusDescription"/></p>
        </xsl:if>
        <xsl:if test="Info|Warning|Error">
          <h2>Messages</h2>
          <ul><xsl:apply-templates select="Info|Warning|Error"/></ul>
        </xsl:if>
        <xsl:apply-templates select="*[not(self::Info or self::Warning or self::Error)]"/>
      </body>
    </html>
  </xsl:template>

  <xsl:template match="General|Technical|Log|Recipients|PostActions">
    <h2>
      <xsl:choose>
        <xsl:when test="self::Technical">Technical information</xsl:when>
        <xsl:when test="self::PostActions">Post actions</xsl:when>
        <xsl:otherwise><xsl:value-of select="local-name()"/></xsl:otherwise>
      </xsl:choose>
    </h2>
    <ul><xsl:apply-templates select="*"/></ul>
  </xsl:template>

  <xsl:template match="Exceptions">
    <h2>Exceptions</h2>
    <xsl:for-each select="*">
      <pre class="Error"><xsl:value-of select="."/></pre>
    </xsl:for-each>
  </xsl:template>

  <xsl:template match="Recipient">
    <li>
      <b>Recipient: </b><xsl:value-of select="@Email"/>
      <ul><xsl:apply-templates select="*"/></ul>
    </li>
  </xsl:template>

  <xsl:template match="Rule">
    <li>
      <b>Rule: </b><xsl:value-of select="@Name"/> (<xsl:value-of select="@Direction"/><xsl:text>)</xsl:text>
      <ul><xsl:apply-templates select="*"/></ul>
    </li>
  </xsl:template>

  <xsl:template match="Condition|Action">
    <li class="{@IconName}">
      <b><xsl:value-of select="local-name()"/>: </b><xsl:value-of select="@Description"/>
      <xsl:if test="@Result"> - <i><xsl:value-of select="@Result"/></i></xsl:if>
      <xsl:if test="*">
        <ul><xsl:apply-templates select="*"/></ul>
      </xsl:if>
    </li>
  </xsl:template>

  <xsl:template match="GeneralInfo|TechnicalInfo|RecipientInfo">
    <li><b><xsl:value-of select="@Name"/>: </b><xsl:value-of select="."/></li>
  </xsl:template>

  <xsl:template match="Info|Warning|Error">
    <li class="{local-name()}"><b><xsl:value-of select="local-name()"/>: </b><xsl:value-of select="."/></li>
  </xsl:template>
</xsl:stylesheet>
