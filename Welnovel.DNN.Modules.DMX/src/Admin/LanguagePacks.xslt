<?xml version="1.0" encoding="utf-8"?>
<!-- Lists the language packs the pack server offers (LanguagePacks.vb) as checkboxes named SelectedDownloads;
     each value is "url|locale|name|version", the fields Languages.cmdDownload_Click and PackInstaller read. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" omit-xml-declaration="yes" />
  <xsl:template match="/">
    <xsl:choose>
      <xsl:when test="/*/Object/Pack">
        <table class="dmxGrid">
          <xsl:for-each select="/*/Object/Pack">
            <tr>
              <td><input type="checkbox" name="SelectedDownloads" value="{@url}|{@locale}|{../@name}|{@version}" /></td>
              <td class="Normal"><xsl:value-of select="../@name" /></td>
              <td class="Normal"><xsl:value-of select="@version" /></td>
              <td class="Normal"><xsl:value-of select="@locale" /></td>
            </tr>
          </xsl:for-each>
        </table>
      </xsl:when>
      <xsl:otherwise>
        <p class="Normal">No language packs are available for this language.</p>
      </xsl:otherwise>
    </xsl:choose>
  </xsl:template>
</xsl:stylesheet>
