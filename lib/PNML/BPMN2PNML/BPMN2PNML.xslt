<?xml version="1.0" encoding="utf-8"?>
<!-- BPMN 2.0 to PNML, used by BPMN2PNML.Translator.
     Every task, event or gateway of the processes becomes a transition (an exclusive gateway an XOR
     transition), every sequence flow a place between its two ends, with an arc from the source
     transition to the place and one from the place to the target transition. A node's position is
     the centre of its diagram bounds; a flow's place lies midway between its ends' centres. -->
<xsl:stylesheet version="1.0"
    xmlns:xsl="http://www.w3.org/1999/XSL/Transform"
    xmlns:bpmn="http://www.omg.org/spec/BPMN/20100524/MODEL"
    xmlns:bpmndi="http://www.omg.org/spec/BPMN/20100524/DI"
    xmlns:dc="http://www.omg.org/spec/DD/20100524/DC"
    xmlns="http://www.pnml.org/version-2009/grammar/pnml"
    exclude-result-prefixes="bpmn bpmndi dc">

  <xsl:output method="xml" indent="yes" encoding="utf-8"/>

  <xsl:key name="bounds" match="bpmndi:BPMNShape/dc:Bounds" use="../@bpmnElement"/>

  <!-- The flow nodes that become transitions. -->
  <xsl:template name="isNode">
    <xsl:param name="n" select="local-name()"/>
    <xsl:variable name="len" select="string-length($n)"/>
    <xsl:if test="$n = 'task' or $n = 'subProcess' or $n = 'callActivity'
                  or substring($n, $len - 3) = 'Task' or substring($n, $len - 4) = 'Event'
                  or substring($n, $len - 6) = 'Gateway'">yes</xsl:if>
  </xsl:template>

  <xsl:template match="/bpmn:definitions">
    <xsl:variable name="process" select="bpmn:process[1]"/>
    <pnml>
      <net id="{$process/@id}" type="http://www.pnml.org/version-2009/grammar/ptnet">
        <xsl:if test="$process/@name">
          <name><text><xsl:value-of select="$process/@name"/></text></name>
        </xsl:if>
        <page id="{$process/@id}_top">
          <xsl:for-each select="bpmn:process/*">
            <xsl:variable name="isNode"><xsl:call-template name="isNode"/></xsl:variable>
            <xsl:if test="$isNode = 'yes'">
              <xsl:apply-templates select="." mode="transition"/>
            </xsl:if>
          </xsl:for-each>
          <xsl:apply-templates select="bpmn:process/bpmn:sequenceFlow"/>
        </page>
      </net>
    </pnml>
  </xsl:template>

  <xsl:template match="*" mode="transition">
    <transition id="{@id}">
      <xsl:if test="@name">
        <name><text><xsl:value-of select="@name"/></text></name>
      </xsl:if>
      <xsl:variable name="b" select="key('bounds', @id)"/>
      <xsl:if test="$b">
        <graphics>
          <position x="{round($b/@x + $b/@width div 2)}" y="{round($b/@y + $b/@height div 2)}"/>
        </graphics>
      </xsl:if>
      <xsl:if test="self::bpmn:exclusiveGateway">
        <toolspecific tool="EPNML" version="1"><xor/></toolspecific>
      </xsl:if>
    </transition>
  </xsl:template>

  <xsl:template match="bpmn:sequenceFlow">
    <xsl:variable name="s" select="key('bounds', @sourceRef)"/>
    <xsl:variable name="t" select="key('bounds', @targetRef)"/>
    <place id="{@id}">
      <xsl:if test="@name">
        <name><text><xsl:value-of select="@name"/></text></name>
      </xsl:if>
      <xsl:if test="$s and $t">
        <graphics>
          <position x="{round(($s/@x + $s/@width div 2 + $t/@x + $t/@width div 2) div 2)}"
                    y="{round(($s/@y + $s/@height div 2 + $t/@y + $t/@height div 2) div 2)}"/>
        </graphics>
      </xsl:if>
    </place>
    <arc id="{@id}-in" source="{@sourceRef}" target="{@id}"/>
    <arc id="{@id}-out" source="{@id}" target="{@targetRef}"/>
  </xsl:template>

</xsl:stylesheet>
