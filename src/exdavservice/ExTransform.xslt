<?xml version="1.0"?>
<!-- ExDAV: turns a PROPFIND multistatus into the XML that XmlSerializer reads as an ExObject.
     The first response is the requested resource, each further one a child. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform" xmlns:a="DAV:" exclude-result-prefixes="a">
  <xsl:output method="xml" omit-xml-declaration="yes" />
  <xsl:variable name="RootURL" select="''" />
  <xsl:template match="/">
    <xsl:for-each select="a:multistatus/a:response[1]">
      <ExObject>
        <xsl:call-template name="Object" />
        <xsl:for-each select="following-sibling::a:response">
          <Children>
            <xsl:call-template name="Object" />
          </Children>
        </xsl:for-each>
      </ExObject>
    </xsl:for-each>
  </xsl:template>
  <xsl:template name="Object">
    <xsl:variable name="props" select="a:propstat[contains(a:status, ' 200 ')]/a:prop" />
    <hRef><xsl:value-of select="a:href" /></hRef>
    <ID><xsl:value-of select="$props/a:id" /></ID>
    <IsFolder><xsl:value-of select="$props/a:iscollection = '1' or $props/a:iscollection = 'true'" /></IsFolder>
    <ContentClass><xsl:value-of select="$props/a:contentclass" /></ContentClass>
    <xsl:for-each select="$props/*">
      <ExProps>
        <LocalName><xsl:value-of select="local-name()" /></LocalName>
        <URN><xsl:value-of select="namespace-uri()" /></URN>
        <Value><xsl:value-of select="." /></Value>
      </ExProps>
    </xsl:for-each>
  </xsl:template>
</xsl:stylesheet>
