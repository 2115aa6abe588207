<?xml version="1.0" encoding="utf-8"?>
<!-- The folder tree of DirectoryViewer's data (root/directory/directory...) as nested tree items. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" omit-xml-declaration="yes"/>
  <xsl:template match="/root">
    <tree>
      <xsl:apply-templates select="directory"/>
    </tree>
  </xsl:template>
  <xsl:template match="directory">
    <item text="{@name}" path="{@rootRelativePath}">
      <xsl:apply-templates select="directory"/>
    </item>
  </xsl:template>
</xsl:stylesheet>
