<?xml version="1.0" encoding="utf-8"?>
<!-- The message query of the notifications proxy: the Message items that have not expired at the
     client's time (DateTime). The server answers as the user of the authuser header, so its
     permissions choose that user's messages; CurrentUserID is passed too. Parameters: CurrentUserID,
     DateTime, the SOAP envelope start and end. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" omit-xml-declaration="yes"/>
  <xsl:param name="CurrentUserID"/>
  <xsl:param name="DateTime"/>
  <xsl:param name="EnvelopeBodyStart"/>
  <xsl:param name="EnvelopeBodyEnd"/>
  <xsl:template match="/">
    <xsl:value-of select="$EnvelopeBodyStart" disable-output-escaping="yes"/>
    <ApplyAML>
      <AML>
        <Item type="Message" action="get" orderBy="priority">
          <expiration_date condition="gt"><xsl:value-of select="$DateTime"/></expiration_date>
        </Item>
      </AML>
    </ApplyAML>
    <xsl:value-of select="$EnvelopeBodyEnd" disable-output-escaping="yes"/>
  </xsl:template>
</xsl:stylesheet>
