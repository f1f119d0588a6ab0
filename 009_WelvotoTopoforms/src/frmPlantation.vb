''' <summary>
''' Planting report: the trees (ARBRE) of the chosen manager planted (or estimated planted) in a chosen
''' year, with their taxon, and their count.
''' </summary>
Public Class frmPlantation
    Inherits System.Windows.Forms.Form

    Private m_pApplication As ESRI.ArcGIS.Framework.IApplication
    Friend WithEvents nudAnnee As New NumericUpDown
    Friend WithEvents btnAfficher As New Button
    Friend WithEvents lblTotal As New Label
    Friend WithEvents lvwArbres As New ListView

    Public Sub New()
        Me.Text = "Bilan plantation"
        Me.ClientSize = New Size(560, 400)
        Me.StartPosition = FormStartPosition.CenterScreen
        Dim lblAnnee As New Label With {.Text = "Année", .AutoSize = True, .Location = New Point(10, 14)}
        nudAnnee.SetBounds(60, 10, 80, 20)
        ' Minimum and Maximum are set before Value, because Value must lie in the range and the
        ' default Maximum of 100 would reject the current year.
        nudAnnee.Minimum = 1900
        nudAnnee.Maximum = 2100
        nudAnnee.Value = Today.Year
        btnAfficher.Text = "Afficher"
        btnAfficher.SetBounds(150, 9, 80, 23)
        lblTotal.SetBounds(245, 14, 300, 20)
        lvwArbres.SetBounds(10, 40, 540, 350)
        lvwArbres.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        lvwArbres.View = View.Details
        lvwArbres.FullRowSelect = True
        For Each sCol As String In New String() {"Arbre", "N° inventaire", "Date de plantation", "Taxon"}
            lvwArbres.Columns.Add(sCol, 130)
        Next
        Me.Controls.AddRange(New System.Windows.Forms.Control() {lblAnnee, nudAnnee, btnAfficher, lblTotal, lvwArbres})
    End Sub

    Public Property Application() As ESRI.ArcGIS.Framework.IApplication
        Get
            Return m_pApplication
        End Get
        Set(ByVal value As ESRI.ArcGIS.Framework.IApplication)
            m_pApplication = value
        End Set
    End Property

    Private Sub btnAfficher_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAfficher.Click
        Try
            Dim pDataset As Engine.Data.IDataset = modGlobalJALTERIA.Extension.Workspace.Dataset("")
            Dim tArbre As Engine.Data.ITable = pDataset.Tables("ARBRE")
            Dim tTaxon As Engine.Data.ITable = pDataset.Tables("TAXONOMIE")
            Dim sPlantation As String = tArbre.Column("DT_PLANTATION").SourceColumnName
            Dim sEstimee As String = tArbre.Column("DT_PLANT_ESTIMEE").SourceColumnName
            ' The trees of the manager chosen in the toolbar (all when none is chosen).
            Dim sGestionnaire As String = modGlobalJALTERIA.Extension.Gestionnaire.GetCode()
            lvwArbres.BeginUpdate()
            lvwArbres.Items.Clear()
            ' Every filter below runs in this loop on the rows that Select returns.
            For Each pRow As Engine.Data.IRow In tArbre.Select("", "", -1)
                ' An empty manager code keeps every tree. Otherwise the code is compared as text
                ' with CODE_GESTIONNAIRE, so a null there never matches.
                If sGestionnaire <> String.Empty AndAlso pRow(tArbre.Column("CODE_GESTIONNAIRE").SourceColumnName).ToString <> sGestionnaire Then Continue For
                ' Without a plantation date, the estimated one counts.
                Dim sDate As String = If(TypeOf pRow(sPlantation) Is DBNull, sEstimee, sPlantation)
                ' A tree with neither date is never listed or counted.
                If TypeOf pRow(sDate) Is DBNull Then Continue For
                Dim dPlantation As Date = CDate(pRow(sDate))
                ' Only the year is compared: with 2021 chosen, an estimated date of 15/03/2021 is
                ' kept and shown as "15/03/2021 (estimée)".
                If dPlantation.Year <> CInt(nudAnnee.Value) Then Continue For
                Dim sTaxon As String = String.Empty
                ' A tree without a taxon parent is still listed, with an empty Taxon column.
                Dim pTaxon As Engine.Data.IRow = pRow.GetParentRow("REL_TAXONOMIE_ARBRE")
                If pTaxon IsNot Nothing Then sTaxon = pTaxon(tTaxon.Column("NOM_COMPLET").SourceColumnName).ToString
                lvwArbres.Items.Add(New ListViewItem(New String() {pRow(tArbre.Column("ID_ARBRE").SourceColumnName).ToString, _
                    pRow(tArbre.Column("NO_INVENTAIRE").SourceColumnName).ToString, dPlantation.ToShortDateString & If(sDate = sEstimee, " (estimée)", ""), sTaxon}))
            Next
            ' The list was cleared before the loop, so its item count is the number of trees that
            ' passed every filter.
            lblTotal.Text = lvwArbres.Items.Count & " arbre(s) planté(s) en " & nudAnnee.Value
        Catch ex As Exception
            ' Rows added before the error stay in the list.
            Dim ae As New Engine.API.AppException(ex)
            ae.ShowMsg(modGlobalJALTERIA.ResMan.GetString("IDS_MSG_TITLE"))
        Finally
            ' EndUpdate runs on success and on error alike, so the list repaints in both cases.
            lvwArbres.EndUpdate()
        End Try
    End Sub
End Class
