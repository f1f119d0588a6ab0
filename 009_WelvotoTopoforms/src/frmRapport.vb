''' <summary>
''' "Afficher un planning": the planned interventions (PLANNING_INTERVENTION) of the chosen category
''' and manager whose planned date falls between two dates, with their intervention, UG, realisation
''' date and status.
''' </summary>
Public Class frmRapport
    Inherits System.Windows.Forms.Form

    Private m_pApplication As ESRI.ArcGIS.Framework.IApplication
    Friend WithEvents dtpDebut As New DateTimePicker
    Friend WithEvents dtpFin As New DateTimePicker
    Friend WithEvents btnAfficher As New Button
    Friend WithEvents lvwPlanning As New ListView

    Public Sub New()
        Me.Text = "Afficher un planning"
        Me.ClientSize = New Size(640, 400)
        Me.StartPosition = FormStartPosition.CenterScreen
        Dim lblDu As New Label With {.Text = "Du", .AutoSize = True, .Location = New Point(10, 14)}
        dtpDebut.SetBounds(40, 10, 130, 20)
        dtpDebut.Format = DateTimePickerFormat.Short
        ' By default the range runs from one month before today to one month after.
        dtpDebut.Value = Today.AddMonths(-1)
        Dim lblAu As New Label With {.Text = "au", .AutoSize = True, .Location = New Point(180, 14)}
        dtpFin.SetBounds(210, 10, 130, 20)
        dtpFin.Format = DateTimePickerFormat.Short
        dtpFin.Value = Today.AddMonths(1)
        btnAfficher.Text = "Afficher"
        btnAfficher.SetBounds(355, 9, 80, 23)
        lvwPlanning.SetBounds(10, 40, 620, 350)
        lvwPlanning.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        lvwPlanning.View = View.Details
        lvwPlanning.FullRowSelect = True
        For Each sCol As String In New String() {"Date planifiée", "Date réalisée", "Intervention", "UG", "Statut"}
            lvwPlanning.Columns.Add(sCol, 120)
        Next
        Me.Controls.AddRange(New System.Windows.Forms.Control() {lblDu, dtpDebut, lblAu, dtpFin, btnAfficher, lvwPlanning})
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
            Dim tPlanning As Engine.Data.ITable = pDataset.Tables("PLANNING_INTERVENTION")
            Dim tIntervention As Engine.Data.ITable = pDataset.Tables("INTERVENTION")
            Dim tUg As Engine.Data.ITable = pDataset.Tables("UG")
            Dim sPlanifie As String = tPlanning.Column("DT_PLANIFIE").SourceColumnName
            Dim sRealise As String = tPlanning.Column("DT_REALISE").SourceColumnName
            Dim sStatut As String = tPlanning.Column("STATUT").SourceColumnName
            ' PARAMETRE gives the labels shown in the Statut column.
            Dim tParametre As Engine.Data.ITable = pDataset.Tables("PARAMETRE")
            Dim sIdParam As String = tParametre.Column("ID_PARAM").SourceColumnName
            Dim sLibelle As String = tParametre.Column("LIBELLE").SourceColumnName
            ' The chosen intervention category and manager (toolbar combos) select the interventions.
            Dim sCategorie As String = modGlobalJALTERIA.Extension.Intervention.GetCode()
            Dim sGestionnaire As String = modGlobalJALTERIA.Extension.Gestionnaire.GetCode()
            ' The title names the category used as the filter.
            Me.Text = "Afficher un planning - " & modGlobalJALTERIA.Extension.Intervention.GetText()
            lvwPlanning.BeginUpdate()
            lvwPlanning.Items.Clear()
            For Each pRow As Engine.Data.IRow In tPlanning.Select("", "", -1)
                ' Planning rows without a planned date are never shown.
                If TypeOf pRow(sPlanifie) Is DBNull Then Continue For
                Dim dPlanifie As Date = CDate(pRow(sPlanifie))
                ' Only the dates are compared, and both bounds count: from 01/03 to 31/03, a date
                ' of 31/03 14:00 is kept. If the start is after the end, no row matches.
                If dPlanifie.Date < dtpDebut.Value.Date OrElse dPlanifie.Date > dtpFin.Value.Date Then Continue For
                Dim pUgInter As Engine.Data.IRow = pRow.GetParentRow("REL_UGINTERVENTION_PLANNING")
                ' The planning row reaches its intervention through its UG-intervention parent,
                ' and a missing link at either step skips the row.
                If pUgInter Is Nothing Then Continue For
                Dim pInter As Engine.Data.IRow = pUgInter.GetParentRow("REL_INTERVENTION_UG")
                ' Unlike the manager, an empty category does not mean all. An empty sCategorie
                ' matches only interventions whose CATEGORIE is null or empty, because
                ' DBNull.ToString is empty.
                If pInter Is Nothing OrElse pInter(tIntervention.Column("CATEGORIE").SourceColumnName).ToString <> sCategorie Then Continue For
                ' An empty manager code keeps every manager, as in the planting report.
                If sGestionnaire <> String.Empty AndAlso pInter(tIntervention.Column("CODE_GESTIONNAIRE").SourceColumnName).ToString <> sGestionnaire Then Continue For
                Dim sIntervention As String = pInter(tIntervention.Column("NOM").SourceColumnName).ToString
                Dim sUg As String = String.Empty
                Dim pUg As Engine.Data.IRow = pUgInter.GetParentRow("REL_UG_UGINTERVENTION")
                ' A missing UG leaves the UG column blank, but the row is still shown.
                If pUg IsNot Nothing Then sUg = pUg(tUg.Column("NOM").SourceColumnName).ToString
                Dim sDtRealise As String = String.Empty
                ' A null realisation date shows as a blank cell.
                If Not TypeOf pRow(sRealise) Is DBNull Then sDtRealise = CDate(pRow(sRealise)).ToShortDateString
                ' The status is shown by its PARAMETRE label, as the tree sheet does; a code without one stays as it is.
                Dim sStatutLibelle As String = pRow(sStatut).ToString
                If sStatutLibelle <> String.Empty Then
                    ' The code is put into the filter without quotes, so STATUT 3 gives "ID_PARAM
                    ' = 3". When several rows match, the first one's label is used.
                    Dim pParams() As Engine.Data.IRow = tParametre.Select(sIdParam & " = " & sStatutLibelle, "", -1)
                    If pParams.Length > 0 Then sStatutLibelle = pParams(0)(sLibelle).ToString
                End If
                ' The cells follow the column headers: planned date, realised date, intervention,
                ' UG, status.
                lvwPlanning.Items.Add(New ListViewItem(New String() {dPlanifie.ToShortDateString, sDtRealise, sIntervention, sUg, sStatutLibelle}))
            Next
        Catch ex As Exception
            Dim ae As New Engine.API.AppException(ex)
            ' Rows added before the error stay listed, and EndUpdate still runs in Finally.
            ae.ShowMsg(modGlobalJALTERIA.ResMan.GetString("IDS_MSG_TITLE"))
        Finally
            lvwPlanning.EndUpdate()
        End Try
    End Sub
End Class
