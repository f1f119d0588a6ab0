Partial Class frmAutoGenerateLocalXml
    Inherits System.Windows.Forms.Form

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'La méthode substituée Dispose du formulaire pour nettoyer la liste des composants.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents pnlMain As System.Windows.Forms.Panel
    Friend WithEvents pnlLimiter As System.Windows.Forms.Panel
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnNext As System.Windows.Forms.Button
    Friend WithEvents btnHelp As System.Windows.Forms.Button
    Friend WithEvents lblPart1 As System.Windows.Forms.Label
    Friend WithEvents txtPart1 As System.Windows.Forms.TextBox
    Friend WithEvents txtPart2 As System.Windows.Forms.TextBox
    Friend WithEvents lblPart2 As System.Windows.Forms.Label
    Friend WithEvents lblPart3 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblThematic As System.Windows.Forms.Label
    Friend WithEvents lvwIDs As System.Windows.Forms.ListView
    Friend WithEvents clmID As System.Windows.Forms.ColumnHeader
    Friend WithEvents clmTable As System.Windows.Forms.ColumnHeader
    Friend WithEvents clmField As System.Windows.Forms.ColumnHeader
    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmAutoGenerateLocalXml))
        Me.pnlMain = New System.Windows.Forms.Panel
        Me.btnHelp = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.pnlLimiter = New System.Windows.Forms.Panel
        Me.btnNext = New System.Windows.Forms.Button
        Me.lblTitle = New System.Windows.Forms.Label
        Me.lblPart1 = New System.Windows.Forms.Label
        Me.txtPart1 = New System.Windows.Forms.TextBox
        Me.txtPart2 = New System.Windows.Forms.TextBox
        Me.lblPart2 = New System.Windows.Forms.Label
        Me.lblPart3 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.lblThematic = New System.Windows.Forms.Label
        Me.lvwIDs = New System.Windows.Forms.ListView
        Me.clmID = New System.Windows.Forms.ColumnHeader
        Me.clmTable = New System.Windows.Forms.ColumnHeader
        Me.clmField = New System.Windows.Forms.ColumnHeader
        Me.pnlMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlMain
        '
        Me.pnlMain.Controls.Add(Me.btnHelp)
        Me.pnlMain.Controls.Add(Me.btnCancel)
        Me.pnlMain.Controls.Add(Me.pnlLimiter)
        Me.pnlMain.Controls.Add(Me.btnNext)
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlMain.Location = New System.Drawing.Point(0, 294)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(444, 46)
        Me.pnlMain.TabIndex = 2
        '
        'btnHelp
        '
        Me.btnHelp.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.btnHelp.CausesValidation = False
        Me.btnHelp.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnHelp.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.btnHelp.Location = New System.Drawing.Point(10, 14)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(86, 22)
        Me.btnHelp.TabIndex = 15
        Me.btnHelp.Text = "Aide"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.btnCancel.CausesValidation = False
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.btnCancel.Location = New System.Drawing.Point(252, 14)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(86, 22)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "Annuler"
        '
        'pnlLimiter
        '
        Me.pnlLimiter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlLimiter.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlLimiter.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlLimiter.Location = New System.Drawing.Point(0, 2)
        Me.pnlLimiter.Name = "pnlLimiter"
        Me.pnlLimiter.Size = New System.Drawing.Size(444, 4)
        Me.pnlLimiter.TabIndex = 0
        '
        'btnNext
        '
        Me.btnNext.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.btnNext.CausesValidation = False
        Me.btnNext.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnNext.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.btnNext.Location = New System.Drawing.Point(348, 14)
        Me.btnNext.Name = "btnNext"
        Me.btnNext.Size = New System.Drawing.Size(86, 22)
        Me.btnNext.TabIndex = 2
        Me.btnNext.Text = "Suivant >"
        '
        'lblTitle
        '
        Me.lblTitle.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTitle.Location = New System.Drawing.Point(10, 12)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(416, 44)
        Me.lblTitle.TabIndex = 3
        Me.lblTitle.Text = "Le programme d'installation doit configurer les paramètres permettant à TopoForms" & _
            " de générer les identifiants uniques pour les enregistrements édités. Veuillez r" & _
            "ensigner les éléments suivants."
        '
        'lblPart1
        '
        Me.lblPart1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblPart1.Location = New System.Drawing.Point(22, 86)
        Me.lblPart1.Name = "lblPart1"
        Me.lblPart1.Size = New System.Drawing.Size(182, 16)
        Me.lblPart1.TabIndex = 4
        Me.lblPart1.Text = "Code 1:"
        '
        'txtPart1
        '
        Me.txtPart1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPart1.Location = New System.Drawing.Point(32, 102)
        Me.txtPart1.Name = "txtPart1"
        Me.txtPart1.Size = New System.Drawing.Size(378, 20)
        Me.txtPart1.TabIndex = 5
        Me.txtPart1.Text = ""
        '
        'txtPart2
        '
        Me.txtPart2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPart2.Location = New System.Drawing.Point(32, 144)
        Me.txtPart2.Name = "txtPart2"
        Me.txtPart2.Size = New System.Drawing.Size(378, 20)
        Me.txtPart2.TabIndex = 7
        Me.txtPart2.Text = ""
        '
        'lblPart2
        '
        Me.lblPart2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblPart2.Location = New System.Drawing.Point(22, 128)
        Me.lblPart2.Name = "lblPart2"
        Me.lblPart2.Size = New System.Drawing.Size(222, 16)
        Me.lblPart2.TabIndex = 6
        Me.lblPart2.Text = "Code 2:"
        '
        'lblPart3
        '
        Me.lblPart3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblPart3.Location = New System.Drawing.Point(22, 170)
        Me.lblPart3.Name = "lblPart3"
        Me.lblPart3.Size = New System.Drawing.Size(402, 16)
        Me.lblPart3.TabIndex = 8
        Me.lblPart3.Text = "Valeur de départ de l'identifiant unique:"
        '
        'Label1
        '
        Me.Label1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(276, 86)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(134, 16)
        Me.Label1.TabIndex = 14
        Me.Label1.Text = "(service, société ou autre)"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label2
        '
        Me.Label2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(248, 128)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(163, 16)
        Me.Label2.TabIndex = 15
        Me.Label2.Text = "(poste, pc, utilisateur ou autre..)"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblThematic
        '
        Me.lblThematic.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblThematic.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblThematic.Location = New System.Drawing.Point(22, 62)
        Me.lblThematic.Name = "lblThematic"
        Me.lblThematic.Size = New System.Drawing.Size(182, 16)
        Me.lblThematic.TabIndex = 16
        Me.lblThematic.Text = "Application: XXXX"
        '
        'lvwIDs
        '
        Me.lvwIDs.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.clmID, Me.clmTable, Me.clmField})
        Me.lvwIDs.FullRowSelect = True
        Me.lvwIDs.GridLines = True
        Me.lvwIDs.HideSelection = False
        Me.lvwIDs.LabelEdit = True
        Me.lvwIDs.LabelWrap = False
        Me.lvwIDs.Location = New System.Drawing.Point(32, 186)
        Me.lvwIDs.MultiSelect = False
        Me.lvwIDs.Name = "lvwIDs"
        Me.lvwIDs.Size = New System.Drawing.Size(378, 94)
        Me.lvwIDs.TabIndex = 17
        Me.lvwIDs.View = System.Windows.Forms.View.Details
        '
        'clmID
        '
        Me.clmID.Text = "Valeur"
        Me.clmID.Width = 80
        '
        'clmTable
        '
        Me.clmTable.Text = "Table"
        Me.clmTable.Width = 170
        '
        'clmField
        '
        Me.clmField.Text = "Champ"
        Me.clmField.Width = 105
        '
        'frmAutoGenerateLocalXml
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(444, 340)
        Me.ControlBox = False
        Me.Controls.Add(Me.lvwIDs)
        Me.Controls.Add(Me.lblThematic)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtPart2)
        Me.Controls.Add(Me.txtPart1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lblPart3)
        Me.Controls.Add(Me.lblPart2)
        Me.Controls.Add(Me.lblPart1)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.pnlMain)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(450, 346)
        Me.Name = "frmAutoGenerateLocalXml"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Configuration générateur d'identifiants"
        Me.TopMost = True
        Me.pnlMain.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
