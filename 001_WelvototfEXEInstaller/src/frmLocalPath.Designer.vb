Partial Class frmLocalPath
    Inherits System.Windows.Forms.Form

    'La méthode Dispose remplace la méthode Dispose du parent pour nettoyer la liste de composants.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    Friend WithEvents pnlMain As System.Windows.Forms.Panel
    Friend WithEvents pnlLimiter As System.Windows.Forms.Panel
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnNext As System.Windows.Forms.Button
    Friend WithEvents lblFileTarget As System.Windows.Forms.Label
    Friend WithEvents lblPart3More As System.Windows.Forms.Label
    Friend WithEvents btnFileTarget As System.Windows.Forms.Button
    Friend WithEvents txtTarget As System.Windows.Forms.TextBox
    Friend WithEvents dlgDialog As System.Windows.Forms.FolderBrowserDialog
    'REMARQUE: la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmLocalPath))
        Me.pnlMain = New System.Windows.Forms.Panel
        Me.btnCancel = New System.Windows.Forms.Button
        Me.pnlLimiter = New System.Windows.Forms.Panel
        Me.btnNext = New System.Windows.Forms.Button
        Me.lblTitle = New System.Windows.Forms.Label
        Me.txtTarget = New System.Windows.Forms.TextBox
        Me.lblFileTarget = New System.Windows.Forms.Label
        Me.lblPart3More = New System.Windows.Forms.Label
        Me.btnFileTarget = New System.Windows.Forms.Button
        Me.dlgDialog = New System.Windows.Forms.FolderBrowserDialog
        Me.pnlMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlMain
        '
        Me.pnlMain.Controls.Add(Me.btnCancel)
        Me.pnlMain.Controls.Add(Me.pnlLimiter)
        Me.pnlMain.Controls.Add(Me.btnNext)
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlMain.Location = New System.Drawing.Point(0, 268)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(444, 46)
        Me.pnlMain.TabIndex = 2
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
        Me.lblTitle.Text = "Le programme d'installation doit definir le répertoire de destination des fichier" & _
            "s de configuration du générateur d'identifiants. Veuillez renseigner les élément" & _
            "s suivants."
        '
        'txtTarget
        '
        Me.txtTarget.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtTarget.Location = New System.Drawing.Point(32, 84)
        Me.txtTarget.Name = "txtTarget"
        Me.txtTarget.Size = New System.Drawing.Size(376, 20)
        Me.txtTarget.TabIndex = 11
        Me.txtTarget.Text = ""
        '
        'lblFileTarget
        '
        Me.lblFileTarget.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblFileTarget.Location = New System.Drawing.Point(22, 68)
        Me.lblFileTarget.Name = "lblFileTarget"
        Me.lblFileTarget.Size = New System.Drawing.Size(402, 16)
        Me.lblFileTarget.TabIndex = 10
        Me.lblFileTarget.Text = "Répertoire de destination:"
        '
        'lblPart3More
        '
        Me.lblPart3More.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblPart3More.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPart3More.Location = New System.Drawing.Point(32, 106)
        Me.lblPart3More.Name = "lblPart3More"
        Me.lblPart3More.Size = New System.Drawing.Size(374, 32)
        Me.lblPart3More.TabIndex = 12
        Me.lblPart3More.Text = "Attention: le répertoire doit possèder les doits nénessaires pour permettre à l'e" & _
            "nsemble des utilisateurs de l'application d'éditer le fichier."
        '
        'btnFileTarget
        '
        Me.btnFileTarget.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnFileTarget.CausesValidation = False
        Me.btnFileTarget.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnFileTarget.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.btnFileTarget.Location = New System.Drawing.Point(288, 132)
        Me.btnFileTarget.Name = "btnFileTarget"
        Me.btnFileTarget.Size = New System.Drawing.Size(120, 24)
        Me.btnFileTarget.TabIndex = 13
        Me.btnFileTarget.Text = "Parcourir"
        '
        'dlgDialog
        '
        Me.dlgDialog.RootFolder = System.Environment.SpecialFolder.ProgramFiles
        '
        'frmLocalPath
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(444, 314)
        Me.ControlBox = False
        Me.Controls.Add(Me.txtTarget)
        Me.Controls.Add(Me.btnFileTarget)
        Me.Controls.Add(Me.lblPart3More)
        Me.Controls.Add(Me.lblFileTarget)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.pnlMain)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(450, 346)
        Me.Name = "frmLocalPath"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Configuration générateur d'identifiants"
        Me.TopMost = True
        Me.pnlMain.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
