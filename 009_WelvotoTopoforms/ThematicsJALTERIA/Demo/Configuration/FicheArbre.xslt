<?xml version="1.0" encoding="utf-8"?>
<!-- FicheArbre: the tree sheet's data (<Report>, serialised FicheArbreData) as XHTML for the PDF report. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" encoding="utf-8" omit-xml-declaration="yes"/>
  <xsl:template name="row">
    <xsl:param name="label"/>
    <xsl:param name="value"/>
    <tr><td width="35%"><b><xsl:value-of select="$label"/></b></td><td><xsl:value-of select="$value"/></td></tr>
  </xsl:template>
  <xsl:template match="/Report">
    <html>
      <head><title>Fiche arbre</title></head>
      <body style="font-size:10pt">
        <h2>Arbre <xsl:value-of select="noInventaire"/> (n° <xsl:value-of select="idArbre"/>)</h2>
        <p>Générée le <xsl:value-of select="genereLe"/></p>
        <table width="100%" border="1" cellpadding="3">
          <xsl:call-template name="row"><xsl:with-param name="label">Nom scientifique</xsl:with-param><xsl:with-param name="value" select="nomComplet"/></xsl:call-template>
          <xsl:call-template name="row"><xsl:with-param name="label">Nom français</xsl:with-param><xsl:with-param name="value" select="nomFrancais"/></xsl:call-template>
          <xsl:call-template name="row"><xsl:with-param name="label">Parcelle</xsl:with-param><xsl:with-param name="value" select="parcelle"/></xsl:call-template>
          <xsl:call-template name="row"><xsl:with-param name="label">Adresse</xsl:with-param><xsl:with-param name="value" select="adresse"/></xsl:call-template>
          <xsl:call-template name="row"><xsl:with-param name="label">Route cantonale</xsl:with-param><xsl:with-param name="value" select="routeCantonale"/></xsl:call-template>
          <xsl:call-template name="row"><xsl:with-param name="label">Unités de gestion</xsl:with-param><xsl:with-param name="value" select="listUg"/></xsl:call-template>
          <xsl:call-template name="row"><xsl:with-param name="label">Date de plantation</xsl:with-param><xsl:with-param name="value" select="dtPlantation"/></xsl:call-template>
          <xsl:call-template name="row"><xsl:with-param name="label">Date de plantation estimée</xsl:with-param><xsl:with-param name="value" select="dtPlantationEstimee"/></xsl:call-template>
          <xsl:call-template name="row"><xsl:with-param name="label">Circonférence à 1 m (cm)</xsl:with-param><xsl:with-param name="value" select="concat(circonference, ' (', dtCirconference, ')')"/></xsl:call-template>
          <xsl:call-template name="row"><xsl:with-param name="label">Diamètre de couronne (m)</xsl:with-param><xsl:with-param name="value" select="concat(tailleCouronne, ' (', dttailleCouronne, ')')"/></xsl:call-template>
          <xsl:call-template name="row"><xsl:with-param name="label">Hauteur totale (m)</xsl:with-param><xsl:with-param name="value" select="concat(hauteurTotale, ' (', dthauteurTotale, ')')"/></xsl:call-template>
          <xsl:call-template name="row"><xsl:with-param name="label">Mode de gestion</xsl:with-param><xsl:with-param name="value" select="modeGestion"/></xsl:call-template>
          <xsl:call-template name="row"><xsl:with-param name="label">Requête d'abattage</xsl:with-param><xsl:with-param name="value" select="noRequeteAb"/></xsl:call-template>
          <xsl:call-template name="row"><xsl:with-param name="label">Dommage</xsl:with-param><xsl:with-param name="value" select="concat(typeDommage, ' ', dtDommage)"/></xsl:call-template>
          <xsl:call-template name="row"><xsl:with-param name="label">Remarques</xsl:with-param><xsl:with-param name="value" select="remarques"/></xsl:call-template>
        </table>
        <xsl:if test="string(carte) != ''">
          <p><b><xsl:value-of select="titreCarte"/></b></p>
          <img src="{carte}" width="480"/>
        </xsl:if>
        <h3>Interventions</h3>
        <table width="100%" border="1" cellpadding="3">
          <tr><td><b>Intervention</b></td><td><b>Type</b></td><td><b>Statut</b></td><td><b>À faire</b></td><td><b>Effectuée</b></td></tr>
          <xsl:for-each select="Interventions/InterventionData">
            <tr><td><xsl:value-of select="nom"/></td><td><xsl:value-of select="type"/></td><td><xsl:value-of select="statut"/></td><td><xsl:value-of select="dtAFaire"/></td><td><xsl:value-of select="dtEffectuee"/></td></tr>
          </xsl:for-each>
        </table>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
