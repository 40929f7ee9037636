<?xml version="1.0"?>
<!-- ExDAV: turns a SEARCH or PROPFIND multistatus into DataSet XML, one row per response
     with its href and a column for each property found. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform" xmlns:a="DAV:" exclude-result-prefixes="a">
  <xsl:output method="xml" omit-xml-declaration="yes" />
  <xsl:variable name="RootURL" select="''" />
  <xsl:variable name="DataSetName" select="'DsResponses'" />
  <xsl:variable name="TableName" select="'Responses'" />
  <xsl:template match="/">
    <xsl:element name="{$DataSetName}">
      <xsl:for-each select="a:multistatus/a:response">
        <xsl:element name="{$TableName}">
          <href><xsl:value-of select="a:href" /></href>
          <xsl:for-each select="a:propstat[contains(a:status, ' 200 ')]/a:prop/*[not(self::a:href)]">
            <xsl:element name="{local-name()}"><xsl:value-of select="." /></xsl:element>
          </xsl:for-each>
        </xsl:element>
      </xsl:for-each>
    </xsl:element>
  </xsl:template>
</xsl:stylesheet>
