<?xml version="1.0" encoding="utf-8"?>
<!-- Turns the PNML that the toolkit writes into a coloured-net editor file (format 6): one page with
     every place (colour set UNIT, its initial marking as n`()) and every transition, pages included,
     at the positions the net has (the y axis turned upwards), and one arc for each group of identical
     PNML arcs, whose count is the arc's weight. An arc to a reference place goes to the place it
     refers to; inhibitor, reset and store arcs have no counterpart and are left out. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" indent="yes" encoding="iso-8859-1"
              doctype-public="-//CPN//DTD CPNXML 1.0//EN"
              doctype-system="http://cpntools.org/DTD/6/cpn.dtd"/>

  <xsl:key name="node" match="place|transition|referencePlace" use="@id"/>
  <xsl:key name="flow" match="arc[not(type)]" use="concat(@source, '|', @target)"/>

  <xsl:template match="/">
    <workspaceElements>
      <generator tool="CPN Tools" version="2.2.0" format="6"/>
      <cpnet>
        <globbox>
          <color id="ID_UNIT">
            <id>UNIT</id>
            <unit/>
            <layout>colset UNIT = unit;</layout>
          </color>
        </globbox>
        <page id="ID_page">
          <pageattr name="{/pnml/net/name/text}"/>
          <xsl:apply-templates select="//place"/>
          <xsl:apply-templates select="//transition"/>
          <xsl:for-each select="//arc[not(type)][generate-id() = generate-id(key('flow', concat(@source, '|', @target))[1])]">
            <xsl:call-template name="arc"/>
          </xsl:for-each>
        </page>
        <instances>
          <instance id="ID_instance" page="ID_page"/>
        </instances>
      </cpnet>
    </workspaceElements>
  </xsl:template>

  <xsl:template name="position">
    <posattr x="{graphics/position/@x}" y="{-graphics/position/@y}"/>
  </xsl:template>

  <xsl:template name="label">
    <xsl:choose>
      <xsl:when test="name/text"><xsl:value-of select="name/text"/></xsl:when>
      <xsl:otherwise><xsl:value-of select="@id"/></xsl:otherwise>
    </xsl:choose>
  </xsl:template>

  <xsl:template match="place">
    <place id="ID_{@id}">
      <xsl:call-template name="position"/>
      <text><xsl:call-template name="label"/></text>
      <ellipse w="60.000000" h="40.000000"/>
      <type id="ID_{@id}_type">
        <text>UNIT</text>
      </type>
      <initmark id="ID_{@id}_initmark">
        <text><xsl:if test="initialMarking/text &gt; 0"><xsl:value-of select="initialMarking/text"/>`()</xsl:if></text>
      </initmark>
    </place>
  </xsl:template>

  <xsl:template match="transition">
    <trans id="ID_{@id}" explicit="false">
      <xsl:call-template name="position"/>
      <text><xsl:call-template name="label"/></text>
      <box w="60.000000" h="40.000000"/>
    </trans>
  </xsl:template>

  <!-- The place a place node stands for: a reference place stands for what it refers to. -->
  <xsl:template name="placeOf">
    <xsl:param name="id"/>
    <xsl:variable name="n" select="key('node', $id)"/>
    <xsl:choose>
      <xsl:when test="name($n) = 'referencePlace'">
        <xsl:call-template name="placeOf">
          <xsl:with-param name="id" select="$n/@ref"/>
        </xsl:call-template>
      </xsl:when>
      <xsl:otherwise><xsl:value-of select="$id"/></xsl:otherwise>
    </xsl:choose>
  </xsl:template>

  <xsl:template name="arc">
    <xsl:variable name="toTransition" select="name(key('node', @target)) = 'transition'"/>
    <xsl:variable name="place">
      <xsl:call-template name="placeOf">
        <xsl:with-param name="id">
          <xsl:choose>
            <xsl:when test="$toTransition"><xsl:value-of select="@source"/></xsl:when>
            <xsl:otherwise><xsl:value-of select="@target"/></xsl:otherwise>
          </xsl:choose>
        </xsl:with-param>
      </xsl:call-template>
    </xsl:variable>
    <arc id="ID_{@id}">
      <xsl:attribute name="orientation">
        <xsl:choose>
          <xsl:when test="$toTransition">PtoT</xsl:when>
          <xsl:otherwise>TtoP</xsl:otherwise>
        </xsl:choose>
      </xsl:attribute>
      <xsl:choose>
        <xsl:when test="$toTransition"><transend idref="ID_{@target}"/></xsl:when>
        <xsl:otherwise><transend idref="ID_{@source}"/></xsl:otherwise>
      </xsl:choose>
      <placeend idref="ID_{$place}"/>
      <annot id="ID_{@id}_annot">
        <text><xsl:value-of select="count(key('flow', concat(@source, '|', @target)))"/>`()</text>
      </annot>
    </arc>
  </xsl:template>

</xsl:stylesheet>
