<?xml version="1.0" encoding="utf-8"?>
<!-- The category tree (Categories/Category elements from GetCategoryTreeAsXml) as nested lists of
     links: Url is the address the category id is appended to, Selected the id of the current one. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" omit-xml-declaration="yes" />
  <xsl:param name="Url" />
  <xsl:param name="Selected" />
  <xsl:template match="/Categories">
    <xsl:if test="Category">
      <ul class="dmxCategoryTree"><xsl:apply-templates select="Category" /></ul>
    </xsl:if>
  </xsl:template>
  <xsl:template match="Category">
    <li>
      <a href="{$Url}{@CategoryId}">
        <xsl:if test="@CategoryId = $Selected"><xsl:attribute name="class">selected</xsl:attribute></xsl:if>
        <xsl:value-of select="@CategoryName" />
      </a>
      <xsl:if test="Category"><ul><xsl:apply-templates select="Category" /></ul></xsl:if>
    </li>
  </xsl:template>
</xsl:stylesheet>
