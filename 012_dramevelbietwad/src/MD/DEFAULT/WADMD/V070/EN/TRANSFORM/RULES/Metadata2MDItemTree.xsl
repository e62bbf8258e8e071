<?xml version="1.0" encoding="utf-8"?>
<!-- Metadata to item parameter tree: the parameters of item MDITEMNAME (or of every item for "ALL") with their
     defaults. PARAMORDER: F all in item order, S mandatory ones only, G grouped by parameter group, A by name.
     FULLCHOICE: choices carry their choice parameters too. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform"
    xmlns:m="http://xml.sap.com/2005/01/bi/wad/metadata/internal1" xmlns:bi="http://xml.sap.com/2005/01/bi/wad/bisp"
    exclude-result-prefixes="m">
  <xsl:param name="MDITEMNAME"/>
  <xsl:param name="PARAMORDER" select="'F'"/>
  <xsl:param name="FULLCHOICE" select="''"/>
  <xsl:key name="pa" match="m:params/m:pa" use="@pn"/>

  <xsl:template match="/m:biwadmd">
    <xsl:choose>
      <xsl:when test="$MDITEMNAME = 'ALL'">
        <bi:items><xsl:apply-templates select="m:mitems/m:it"/></bi:items>
      </xsl:when>
      <xsl:otherwise>
        <xsl:apply-templates select="m:mitems/m:it[@in = $MDITEMNAME]"/>
      </xsl:otherwise>
    </xsl:choose>
  </xsl:template>

  <xsl:template match="m:it">
    <bi:item type="{@in}">
      <xsl:choose>
        <xsl:when test="$PARAMORDER = 'G'">
          <xsl:for-each select="m:ips/m:ip[not(string(key('pa', @pn)/@gr))]">
            <xsl:apply-templates select="key('pa', @pn)"/>
          </xsl:for-each>
          <xsl:variable name="ips" select="m:ips/m:ip"/>
          <xsl:for-each select="$ips[string(key('pa', @pn)/@gr)]">
            <xsl:variable name="gr" select="key('pa', @pn)/@gr"/>
            <xsl:if test="not(preceding-sibling::m:ip[key('pa', @pn)/@gr = $gr])">
              <bi:group GROUPNAME="{$gr}">
                <xsl:for-each select="$ips[key('pa', @pn)/@gr = $gr]">
                  <xsl:apply-templates select="key('pa', @pn)"/>
                </xsl:for-each>
              </bi:group>
            </xsl:if>
          </xsl:for-each>
        </xsl:when>
        <xsl:when test="$PARAMORDER = 'A'">
          <xsl:for-each select="m:ips/m:ip">
            <xsl:sort select="@pn"/>
            <xsl:apply-templates select="key('pa', @pn)"/>
          </xsl:for-each>
        </xsl:when>
        <xsl:when test="$PARAMORDER = 'S'">
          <xsl:for-each select="m:ips/m:ip[@mn = 'X']">
            <xsl:apply-templates select="key('pa', @pn)"/>
          </xsl:for-each>
        </xsl:when>
        <xsl:otherwise>
          <xsl:for-each select="m:ips/m:ip">
            <xsl:apply-templates select="key('pa', @pn)"/>
          </xsl:for-each>
        </xsl:otherwise>
      </xsl:choose>
    </bi:item>
  </xsl:template>

  <xsl:template match="m:pa">
    <bi:param name="{@pn}">
      <xsl:if test="@va"><xsl:attribute name="value"><xsl:value-of select="@va"/></xsl:attribute></xsl:if>
      <xsl:if test="@pc = 'CO' or (@pc = '1O' and $FULLCHOICE = 'X')">
        <xsl:for-each select="m:pcs/m:pc">
          <xsl:apply-templates select="key('pa', @pn)"/>
        </xsl:for-each>
      </xsl:if>
    </bi:param>
  </xsl:template>
</xsl:stylesheet>
