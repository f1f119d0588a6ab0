Imports Welvoto.Topoforms
Namespace Global.Welvoto.Topoforms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSelectTaxonomie
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.chkSensStrict = New System.Windows.Forms.CheckBox
        Me.txtIdCultivar = New System.Windows.Forms.TextBox
        Me.txtIdNom = New System.Windows.Forms.TextBox
        Me.lblIdCultivar = New System.Windows.Forms.Label
        Me.lblIdNom = New System.Windows.Forms.Label
        Me.cmbGenre = New System.Windows.Forms.ComboBox
        Me.cmbEspece = New System.Windows.Forms.ComboBox
        Me.cmbSousEspece = New System.Windows.Forms.ComboBox
        Me.cmbCultivar = New System.Windows.Forms.ComboBox
        Me.cmbFamille = New System.Windows.Forms.ComboBox
        Me.lblCultivar = New System.Windows.Forms.Label
        Me.lblGenre = New System.Windows.Forms.Label
        Me.lblEspece = New System.Windows.Forms.Label
        Me.lblSousEspece = New System.Windows.Forms.Label
        Me.lblFamille = New System.Windows.Forms.Label
        Me.btnRetablir = New System.Windows.Forms.Button
        Me.btnAnnuler = New System.Windows.Forms.Button
        Me.btnOk = New System.Windows.Forms.Button
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkSensStrict)
        Me.GroupBox1.Controls.Add(Me.txtIdCultivar)
        Me.GroupBox1.Controls.Add(Me.txtIdNom)
        Me.GroupBox1.Controls.Add(Me.lblIdCultivar)
        Me.GroupBox1.Controls.Add(Me.lblIdNom)
        Me.GroupBox1.Controls.Add(Me.cmbGenre)
        Me.GroupBox1.Controls.Add(Me.cmbEspece)
        Me.GroupBox1.Controls.Add(Me.cmbSousEspece)
        Me.GroupBox1.Controls.Add(Me.cmbCultivar)
        Me.GroupBox1.Controls.Add(Me.cmbFamille)
        Me.GroupBox1.Controls.Add(Me.lblCultivar)
        Me.GroupBox1.Controls.Add(Me.lblGenre)
        Me.GroupBox1.Controls.Add(Me.lblEspece)
        Me.GroupBox1.Controls.Add(Me.lblSousEspece)
        Me.GroupBox1.Controls.Add(Me.lblFamille)
        Me.GroupBox1.Location = New System.Drawing.Point(6, 7)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(266, 235)
        Me.GroupBox1.TabIndex = 4
        Me.GroupBox1.TabStop = False
        '
        'chkSensStrict
        '
        Me.chkSensStrict.AutoSize = True
        Me.chkSensStrict.Location = New System.Drawing.Point(93, 94)
        Me.chkSensStrict.Name = "chkSensStrict"
        Me.chkSensStrict.Size = New System.Drawing.Size(81, 20)
        Me.chkSensStrict.TabIndex = 14
        Me.chkSensStrict.Text = "Sens strict"
        '
        'txtIdCultivar
        '
        Me.txtIdCultivar.Location = New System.Drawing.Point(113, 204)
        Me.txtIdCultivar.Name = "txtIdCultivar"
        Me.txtIdCultivar.ReadOnly = True
        Me.txtIdCultivar.Size = New System.Drawing.Size(145, 20)
        Me.txtIdCultivar.TabIndex = 13
        '
        'txtIdNom
        '
        Me.txtIdNom.Location = New System.Drawing.Point(113, 176)
        Me.txtIdNom.Name = "txtIdNom"
        Me.txtIdNom.ReadOnly = True
        Me.txtIdNom.Size = New System.Drawing.Size(145, 20)
        Me.txtIdNom.TabIndex = 11
        '
        'lblIdCultivar
        '
        Me.lblIdCultivar.AutoSize = True
        Me.lblIdCultivar.Location = New System.Drawing.Point(3, 206)
        Me.lblIdCultivar.Name = "lblIdCultivar"
        Me.lblIdCultivar.Size = New System.Drawing.Size(108, 16)
        Me.lblIdCultivar.TabIndex = 12
        Me.lblIdCultivar.Text = "Identifiant cultivar:"
        '
        'lblIdNom
        '
        Me.lblIdNom.AutoSize = True
        Me.lblIdNom.Location = New System.Drawing.Point(3, 178)
        Me.lblIdNom.Name = "lblIdNom"
        Me.lblIdNom.Size = New System.Drawing.Size(89, 16)
        Me.lblIdNom.TabIndex = 10
        Me.lblIdNom.Text = "Identifiant nom:"
        '
        'cmbGenre
        '
        Me.cmbGenre.Location = New System.Drawing.Point(92, 34)
        Me.cmbGenre.Name = "cmbGenre"
        Me.cmbGenre.Size = New System.Drawing.Size(165, 24)
        Me.cmbGenre.TabIndex = 3
        '
        'cmbEspece
        '
        Me.cmbEspece.Location = New System.Drawing.Point(93, 62)
        Me.cmbEspece.Name = "cmbEspece"
        Me.cmbEspece.Size = New System.Drawing.Size(165, 24)
        Me.cmbEspece.TabIndex = 5
        '
        'cmbSousEspece
        '
        Me.cmbSousEspece.BackColor = System.Drawing.SystemColors.Window
        Me.cmbSousEspece.Location = New System.Drawing.Point(92, 118)
        Me.cmbSousEspece.Name = "cmbSousEspece"
        Me.cmbSousEspece.Size = New System.Drawing.Size(165, 24)
        Me.cmbSousEspece.TabIndex = 7
        '
        'cmbCultivar
        '
        Me.cmbCultivar.Location = New System.Drawing.Point(92, 146)
        Me.cmbCultivar.Name = "cmbCultivar"
        Me.cmbCultivar.Size = New System.Drawing.Size(165, 24)
        Me.cmbCultivar.TabIndex = 9
        '
        'cmbFamille
        '
        Me.cmbFamille.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.cmbFamille.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.cmbFamille.Location = New System.Drawing.Point(92, 6)
        Me.cmbFamille.Name = "cmbFamille"
        Me.cmbFamille.Size = New System.Drawing.Size(165, 24)
        Me.cmbFamille.TabIndex = 1
        '
        'lblCultivar
        '
        Me.lblCultivar.AutoSize = True
        Me.lblCultivar.Location = New System.Drawing.Point(3, 150)
        Me.lblCultivar.Name = "lblCultivar"
        Me.lblCultivar.Size = New System.Drawing.Size(52, 16)
        Me.lblCultivar.TabIndex = 8
        Me.lblCultivar.Text = "Cultivar:"
        '
        'lblGenre
        '
        Me.lblGenre.AutoSize = True
        Me.lblGenre.Location = New System.Drawing.Point(3, 38)
        Me.lblGenre.Name = "lblGenre"
        Me.lblGenre.Size = New System.Drawing.Size(42, 16)
        Me.lblGenre.TabIndex = 2
        Me.lblGenre.Text = "Genre:"
        '
        'lblEspece
        '
        Me.lblEspece.AutoSize = True
        Me.lblEspece.Location = New System.Drawing.Point(3, 66)
        Me.lblEspece.Name = "lblEspece"
        Me.lblEspece.Size = New System.Drawing.Size(47, 16)
        Me.lblEspece.TabIndex = 4
        Me.lblEspece.Text = "Espèce:"
        '
        'lblSousEspece
        '
        Me.lblSousEspece.AutoSize = True
        Me.lblSousEspece.Location = New System.Drawing.Point(3, 122)
        Me.lblSousEspece.Name = "lblSousEspece"
        Me.lblSousEspece.Size = New System.Drawing.Size(73, 16)
        Me.lblSousEspece.TabIndex = 6
        Me.lblSousEspece.Text = "Sous-espèce:"
        '
        'lblFamille
        '
        Me.lblFamille.AutoSize = True
        Me.lblFamille.Location = New System.Drawing.Point(3, 10)
        Me.lblFamille.Name = "lblFamille"
        Me.lblFamille.Size = New System.Drawing.Size(45, 16)
        Me.lblFamille.TabIndex = 0
        Me.lblFamille.Text = "Famille:"
        '
        'btnRetablir
        '
        Me.btnRetablir.Location = New System.Drawing.Point(6, 247)
        Me.btnRetablir.Name = "btnRetablir"
        Me.btnRetablir.Size = New System.Drawing.Size(60, 24)
        Me.btnRetablir.TabIndex = 5
        Me.btnRetablir.Text = "Rétablir"
        '
        'btnAnnuler
        '
        Me.btnAnnuler.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnAnnuler.Location = New System.Drawing.Point(212, 247)
        Me.btnAnnuler.Name = "btnAnnuler"
        Me.btnAnnuler.Size = New System.Drawing.Size(60, 24)
        Me.btnAnnuler.TabIndex = 7
        Me.btnAnnuler.Text = "Annuler"
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(148, 247)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(60, 24)
        Me.btnOk.TabIndex = 6
        Me.btnOk.Text = "OK"
        '
        'frmSelectTaxonomie
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(277, 274)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnRetablir)
        Me.Controls.Add(Me.btnAnnuler)
        Me.Controls.Add(Me.btnOk)
        Me.Font = New System.Drawing.Font("Trebuchet MS", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Name = "frmSelectTaxonomie"
        Me.Text = "Taxonomie"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents chkSensStrict As System.Windows.Forms.CheckBox
    Friend WithEvents txtIdCultivar As System.Windows.Forms.TextBox
    Friend WithEvents txtIdNom As System.Windows.Forms.TextBox
    Friend WithEvents lblIdCultivar As System.Windows.Forms.Label
    Friend WithEvents lblIdNom As System.Windows.Forms.Label
    Friend WithEvents cmbGenre As System.Windows.Forms.ComboBox
    Friend WithEvents cmbEspece As System.Windows.Forms.ComboBox
    Friend WithEvents cmbSousEspece As System.Windows.Forms.ComboBox
    Friend WithEvents cmbCultivar As System.Windows.Forms.ComboBox
    Friend WithEvents cmbFamille As System.Windows.Forms.ComboBox
    Friend WithEvents lblCultivar As System.Windows.Forms.Label
    Friend WithEvents lblGenre As System.Windows.Forms.Label
    Friend WithEvents lblEspece As System.Windows.Forms.Label
    Friend WithEvents lblSousEspece As System.Windows.Forms.Label
    Friend WithEvents lblFamille As System.Windows.Forms.Label
    Friend WithEvents btnRetablir As System.Windows.Forms.Button
    Friend WithEvents btnAnnuler As System.Windows.Forms.Button
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Private WithEvents GroupBox1 As System.Windows.Forms.GroupBox
End Class
End Namespace
