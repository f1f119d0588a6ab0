Partial Class FormIdentifyExtended
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lvwObjects As System.Windows.Forms.ListView
    Friend WithEvents pnlMain As System.Windows.Forms.Panel
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents pnlLimiter As System.Windows.Forms.Panel
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents clmOID As System.Windows.Forms.ColumnHeader
    Friend WithEvents clmLayer As System.Windows.Forms.ColumnHeader
    Friend WithEvents clmSource As System.Windows.Forms.ColumnHeader
    Friend WithEvents btnFlash As System.Windows.Forms.Button
    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label
        Me.lvwObjects = New System.Windows.Forms.ListView
        Me.clmLayer = New System.Windows.Forms.ColumnHeader
        Me.clmSource = New System.Windows.Forms.ColumnHeader
        Me.clmOID = New System.Windows.Forms.ColumnHeader
        Me.pnlMain = New System.Windows.Forms.Panel
        Me.btnFlash = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.pnlLimiter = New System.Windows.Forms.Panel
        Me.btnCancel = New System.Windows.Forms.Button
        Me.pnlMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(4, 4)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(235, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Sélectionnez l'objet que vous voulez interroger:"
        '
        'lvwObjects
        '
        Me.lvwObjects.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvwObjects.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.clmLayer, Me.clmSource, Me.clmOID})
        Me.lvwObjects.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvwObjects.FullRowSelect = True
        Me.lvwObjects.GridLines = True
        Me.lvwObjects.HideSelection = False
        Me.lvwObjects.Location = New System.Drawing.Point(6, 22)
        Me.lvwObjects.MultiSelect = False
        Me.lvwObjects.Name = "lvwObjects"
        Me.lvwObjects.Size = New System.Drawing.Size(346, 134)
        Me.lvwObjects.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lvwObjects.TabIndex = 1
        Me.lvwObjects.UseCompatibleStateImageBehavior = False
        Me.lvwObjects.View = System.Windows.Forms.View.Details
        '
        'clmLayer
        '
        Me.clmLayer.Text = "Couche"
        Me.clmLayer.Width = 100
        '
        'clmSource
        '
        Me.clmSource.Text = "Source"
        Me.clmSource.Width = 180
        '
        'clmOID
        '
        Me.clmOID.Text = "OID"
        Me.clmOID.Width = 50
        '
        'pnlMain
        '
        Me.pnlMain.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlMain.Controls.Add(Me.btnFlash)
        Me.pnlMain.Controls.Add(Me.btnOK)
        Me.pnlMain.Controls.Add(Me.pnlLimiter)
        Me.pnlMain.Controls.Add(Me.btnCancel)
        Me.pnlMain.Location = New System.Drawing.Point(0, 160)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(360, 46)
        Me.pnlMain.TabIndex = 20
        '
        'btnFlash
        '
        Me.btnFlash.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnFlash.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnFlash.Location = New System.Drawing.Point(8, 12)
        Me.btnFlash.Name = "btnFlash"
        Me.btnFlash.Size = New System.Drawing.Size(74, 26)
        Me.btnFlash.TabIndex = 13
        Me.btnFlash.Text = "Localiser"
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOK.Location = New System.Drawing.Point(192, 12)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(80, 26)
        Me.btnOK.TabIndex = 6
        Me.btnOK.Text = "OK"
        '
        'pnlLimiter
        '
        Me.pnlLimiter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlLimiter.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlLimiter.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlLimiter.Location = New System.Drawing.Point(8, 2)
        Me.pnlLimiter.Name = "pnlLimiter"
        Me.pnlLimiter.Size = New System.Drawing.Size(344, 4)
        Me.pnlLimiter.TabIndex = 12
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.Location = New System.Drawing.Point(272, 12)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(80, 26)
        Me.btnCancel.TabIndex = 7
        Me.btnCancel.Text = "Annuler"
        '
        'FormIdentifyExtended
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.ClientSize = New System.Drawing.Size(360, 206)
        Me.Controls.Add(Me.pnlMain)
        Me.Controls.Add(Me.lvwObjects)
        Me.Controls.Add(Me.Label1)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.MinimumSize = New System.Drawing.Size(368, 232)
        Me.Name = "FormIdentifyExtended"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Interrogation d'un objet"
        Me.pnlMain.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
