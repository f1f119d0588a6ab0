<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmModifierUG
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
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

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmModifierUG))
        Me.btnAnnuler = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.gpbMain = New System.Windows.Forms.GroupBox
        Me.lblAide = New System.Windows.Forms.Label
        Me.btnSupprimesToAssocies = New System.Windows.Forms.Button
        Me.btnAssociesToSupprimes = New System.Windows.Forms.Button
        Me.btnFlash = New System.Windows.Forms.Button
        Me.btnPresentsToAssocies = New System.Windows.Forms.Button
        Me.btnAssociesToPresents = New System.Windows.Forms.Button
        Me.gpbAssocies = New System.Windows.Forms.GroupBox
        Me.lsvAssocies = New System.Windows.Forms.ListView
        Me.ch1a = New System.Windows.Forms.ColumnHeader
        Me.ch2a = New System.Windows.Forms.ColumnHeader
        Me.gpbSupprimes = New System.Windows.Forms.GroupBox
        Me.lsvSupprimes = New System.Windows.Forms.ListView
        Me.ch1s = New System.Windows.Forms.ColumnHeader
        Me.ch2s = New System.Windows.Forms.ColumnHeader
        Me.gpbPresents = New System.Windows.Forms.GroupBox
        Me.lsvPresents = New System.Windows.Forms.ListView
        Me.ch1 = New System.Windows.Forms.ColumnHeader
        Me.ch2 = New System.Windows.Forms.ColumnHeader
        Me.lblNomUG = New System.Windows.Forms.Label
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.gpbMain.SuspendLayout()
        Me.gpbAssocies.SuspendLayout()
        Me.gpbSupprimes.SuspendLayout()
        Me.gpbPresents.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnAnnuler
        '
        Me.btnAnnuler.BackColor = System.Drawing.SystemColors.Control
        Me.btnAnnuler.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnAnnuler.Location = New System.Drawing.Point(488, 348)
        Me.btnAnnuler.Name = "btnAnnuler"
        Me.btnAnnuler.Size = New System.Drawing.Size(70, 24)
        Me.btnAnnuler.TabIndex = 5
        Me.btnAnnuler.Text = "Annuler"
        Me.btnAnnuler.UseVisualStyleBackColor = False
        '
        'btnOK
        '
        Me.btnOK.BackColor = System.Drawing.SystemColors.Control
        Me.btnOK.Location = New System.Drawing.Point(416, 348)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(70, 24)
        Me.btnOK.TabIndex = 4
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = False
        '
        'gpbMain
        '
        Me.gpbMain.Controls.Add(Me.lblAide)
        Me.gpbMain.Controls.Add(Me.btnSupprimesToAssocies)
        Me.gpbMain.Controls.Add(Me.btnAssociesToSupprimes)
        Me.gpbMain.Controls.Add(Me.btnFlash)
        Me.gpbMain.Controls.Add(Me.btnPresentsToAssocies)
        Me.gpbMain.Controls.Add(Me.btnAssociesToPresents)
        Me.gpbMain.Controls.Add(Me.gpbAssocies)
        Me.gpbMain.Controls.Add(Me.gpbSupprimes)
        Me.gpbMain.Controls.Add(Me.gpbPresents)
        Me.gpbMain.Controls.Add(Me.lblNomUG)
        Me.gpbMain.Location = New System.Drawing.Point(9, 4)
        Me.gpbMain.Name = "gpbMain"
        Me.gpbMain.Size = New System.Drawing.Size(551, 338)
        Me.gpbMain.TabIndex = 6
        Me.gpbMain.TabStop = False
        '
        'lblAide
        '
        Me.lblAide.AutoSize = True
        Me.lblAide.Location = New System.Drawing.Point(148, 317)
        Me.lblAide.Name = "lblAide"
        Me.lblAide.Size = New System.Drawing.Size(371, 13)
        Me.lblAide.TabIndex = 9
        Me.lblAide.Text = "Les arbres en rouge sont associés à l'UG mais non présents dans le périmètre"
        '
        'btnSupprimesToAssocies
        '
        Me.btnSupprimesToAssocies.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSupprimesToAssocies.Location = New System.Drawing.Point(258, 275)
        Me.btnSupprimesToAssocies.Name = "btnSupprimesToAssocies"
        Me.btnSupprimesToAssocies.Size = New System.Drawing.Size(30, 24)
        Me.btnSupprimesToAssocies.TabIndex = 8
        Me.btnSupprimesToAssocies.Text = ">"
        Me.ToolTip1.SetToolTip(Me.btnSupprimesToAssocies, "Déplacer les arbres de la liste ""Supprimés"" à ""Associés""")
        Me.btnSupprimesToAssocies.UseVisualStyleBackColor = True
        '
        'btnAssociesToSupprimes
        '
        Me.btnAssociesToSupprimes.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnAssociesToSupprimes.Location = New System.Drawing.Point(258, 245)
        Me.btnAssociesToSupprimes.Name = "btnAssociesToSupprimes"
        Me.btnAssociesToSupprimes.Size = New System.Drawing.Size(30, 24)
        Me.btnAssociesToSupprimes.TabIndex = 7
        Me.btnAssociesToSupprimes.Text = "<"
        Me.ToolTip1.SetToolTip(Me.btnAssociesToSupprimes, "Déplacer les arbres de la liste ""Associés"" à ""Supprimés""")
        Me.btnAssociesToSupprimes.UseVisualStyleBackColor = True
        '
        'btnFlash
        '
        Me.btnFlash.Image = CType(resources.GetObject("btnFlash.Image"), System.Drawing.Image)
        Me.btnFlash.Location = New System.Drawing.Point(258, 178)
        Me.btnFlash.Name = "btnFlash"
        Me.btnFlash.Size = New System.Drawing.Size(30, 24)
        Me.btnFlash.TabIndex = 6
        Me.ToolTip1.SetToolTip(Me.btnFlash, "Localiser les arbres sélectionnés")
        Me.btnFlash.UseVisualStyleBackColor = True
        '
        'btnPresentsToAssocies
        '
        Me.btnPresentsToAssocies.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPresentsToAssocies.Location = New System.Drawing.Point(258, 129)
        Me.btnPresentsToAssocies.Name = "btnPresentsToAssocies"
        Me.btnPresentsToAssocies.Size = New System.Drawing.Size(30, 24)
        Me.btnPresentsToAssocies.TabIndex = 5
        Me.btnPresentsToAssocies.Text = ">"
        Me.ToolTip1.SetToolTip(Me.btnPresentsToAssocies, "Déplacer les arbres de la liste ""Présents"" à ""Associés""")
        Me.btnPresentsToAssocies.UseVisualStyleBackColor = True
        '
        'btnAssociesToPresents
        '
        Me.btnAssociesToPresents.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnAssociesToPresents.Location = New System.Drawing.Point(258, 99)
        Me.btnAssociesToPresents.Name = "btnAssociesToPresents"
        Me.btnAssociesToPresents.Size = New System.Drawing.Size(30, 24)
        Me.btnAssociesToPresents.TabIndex = 4
        Me.btnAssociesToPresents.Text = "<"
        Me.ToolTip1.SetToolTip(Me.btnAssociesToPresents, "Déplacer les arbres de la liste ""Associés"" à ""Présents""")
        Me.btnAssociesToPresents.UseVisualStyleBackColor = True
        '
        'gpbAssocies
        '
        Me.gpbAssocies.Controls.Add(Me.lsvAssocies)
        Me.gpbAssocies.Location = New System.Drawing.Point(302, 49)
        Me.gpbAssocies.Name = "gpbAssocies"
        Me.gpbAssocies.Size = New System.Drawing.Size(241, 265)
        Me.gpbAssocies.TabIndex = 3
        Me.gpbAssocies.TabStop = False
        Me.gpbAssocies.Text = "Associés"
        '
        'lsvAssocies
        '
        Me.lsvAssocies.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ch1a, Me.ch2a})
        Me.lsvAssocies.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lsvAssocies.FullRowSelect = True
        Me.lsvAssocies.HideSelection = False
        Me.lsvAssocies.Location = New System.Drawing.Point(3, 16)
        Me.lsvAssocies.Name = "lsvAssocies"
        Me.lsvAssocies.Size = New System.Drawing.Size(235, 246)
        Me.lsvAssocies.TabIndex = 1
        Me.lsvAssocies.UseCompatibleStateImageBehavior = False
        Me.lsvAssocies.View = System.Windows.Forms.View.Details
        '
        'ch1a
        '
        Me.ch1a.Text = "ID Arbre"
        Me.ch1a.Width = 76
        '
        'ch2a
        '
        Me.ch2a.Text = "Nom complet"
        Me.ch2a.Width = 150
        '
        'gpbSupprimes
        '
        Me.gpbSupprimes.Controls.Add(Me.lsvSupprimes)
        Me.gpbSupprimes.Location = New System.Drawing.Point(9, 198)
        Me.gpbSupprimes.Name = "gpbSupprimes"
        Me.gpbSupprimes.Size = New System.Drawing.Size(241, 116)
        Me.gpbSupprimes.TabIndex = 2
        Me.gpbSupprimes.TabStop = False
        Me.gpbSupprimes.Text = "Supprimés"
        '
        'lsvSupprimes
        '
        Me.lsvSupprimes.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ch1s, Me.ch2s})
        Me.lsvSupprimes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lsvSupprimes.FullRowSelect = True
        Me.lsvSupprimes.HideSelection = False
        Me.lsvSupprimes.Location = New System.Drawing.Point(3, 16)
        Me.lsvSupprimes.Name = "lsvSupprimes"
        Me.lsvSupprimes.Size = New System.Drawing.Size(235, 97)
        Me.lsvSupprimes.TabIndex = 1
        Me.lsvSupprimes.UseCompatibleStateImageBehavior = False
        Me.lsvSupprimes.View = System.Windows.Forms.View.Details
        '
        'ch1s
        '
        Me.ch1s.Text = "ID Arbre"
        Me.ch1s.Width = 76
        '
        'ch2s
        '
        Me.ch2s.Text = "Nom complet"
        Me.ch2s.Width = 150
        '
        'gpbPresents
        '
        Me.gpbPresents.Controls.Add(Me.lsvPresents)
        Me.gpbPresents.Location = New System.Drawing.Point(9, 49)
        Me.gpbPresents.Name = "gpbPresents"
        Me.gpbPresents.Size = New System.Drawing.Size(241, 133)
        Me.gpbPresents.TabIndex = 1
        Me.gpbPresents.TabStop = False
        Me.gpbPresents.Text = "Présents"
        '
        'lsvPresents
        '
        Me.lsvPresents.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ch1, Me.ch2})
        Me.lsvPresents.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lsvPresents.FullRowSelect = True
        Me.lsvPresents.HideSelection = False
        Me.lsvPresents.Location = New System.Drawing.Point(3, 16)
        Me.lsvPresents.Name = "lsvPresents"
        Me.lsvPresents.Size = New System.Drawing.Size(235, 114)
        Me.lsvPresents.TabIndex = 0
        Me.lsvPresents.UseCompatibleStateImageBehavior = False
        Me.lsvPresents.View = System.Windows.Forms.View.Details
        '
        'ch1
        '
        Me.ch1.Text = "ID Arbre"
        Me.ch1.Width = 76
        '
        'ch2
        '
        Me.ch2.Text = "Nom complet"
        Me.ch2.Width = 150
        '
        'lblNomUG
        '
        Me.lblNomUG.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNomUG.Location = New System.Drawing.Point(6, 13)
        Me.lblNomUG.Name = "lblNomUG"
        Me.lblNomUG.Size = New System.Drawing.Size(534, 29)
        Me.lblNomUG.TabIndex = 0
        Me.lblNomUG.Text = "Nom de l'UG:"
        Me.lblNomUG.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'frmModifierUG
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(562, 374)
        Me.Controls.Add(Me.gpbMain)
        Me.Controls.Add(Me.btnAnnuler)
        Me.Controls.Add(Me.btnOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmModifierUG"
        Me.Text = "Validation des arbres liés à une UG"
        Me.gpbMain.ResumeLayout(False)
        Me.gpbMain.PerformLayout()
        Me.gpbAssocies.ResumeLayout(False)
        Me.gpbSupprimes.ResumeLayout(False)
        Me.gpbPresents.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnAnnuler As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents gpbMain As System.Windows.Forms.GroupBox
    Friend WithEvents lblAide As System.Windows.Forms.Label
    Friend WithEvents btnSupprimesToAssocies As System.Windows.Forms.Button
    Friend WithEvents btnAssociesToSupprimes As System.Windows.Forms.Button
    Friend WithEvents btnFlash As System.Windows.Forms.Button
    Friend WithEvents btnPresentsToAssocies As System.Windows.Forms.Button
    Friend WithEvents btnAssociesToPresents As System.Windows.Forms.Button
    Friend WithEvents gpbAssocies As System.Windows.Forms.GroupBox
    Friend WithEvents gpbSupprimes As System.Windows.Forms.GroupBox
    Friend WithEvents gpbPresents As System.Windows.Forms.GroupBox
    Friend WithEvents lblNomUG As System.Windows.Forms.Label
    Friend WithEvents lsvAssocies As System.Windows.Forms.ListView
    Friend WithEvents ch1a As System.Windows.Forms.ColumnHeader
    Friend WithEvents ch2a As System.Windows.Forms.ColumnHeader
    Friend WithEvents lsvSupprimes As System.Windows.Forms.ListView
    Friend WithEvents ch1s As System.Windows.Forms.ColumnHeader
    Friend WithEvents ch2s As System.Windows.Forms.ColumnHeader
    Friend WithEvents lsvPresents As System.Windows.Forms.ListView
    Friend WithEvents ch1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ch2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
End Class
