<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmModello
    Inherits System.Windows.Forms.Form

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim rptcFA_DesignTimeLayout As Janus.Windows.GridEX.GridEXLayout = New Janus.Windows.GridEX.GridEXLayout()
        Dim rptcSA_DesignTimeLayout As Janus.Windows.GridEX.GridEXLayout = New Janus.Windows.GridEX.GridEXLayout()
        Dim rptcBL_DesignTimeLayout As Janus.Windows.GridEX.GridEXLayout = New Janus.Windows.GridEX.GridEXLayout()
        Dim rptcFE_DesignTimeLayout As Janus.Windows.GridEX.GridEXLayout = New Janus.Windows.GridEX.GridEXLayout()
        Dim rptcFR_DesignTimeLayout As Janus.Windows.GridEX.GridEXLayout = New Janus.Windows.GridEX.GridEXLayout()
        Dim rptcNE_DesignTimeLayout As Janus.Windows.GridEX.GridEXLayout = New Janus.Windows.GridEX.GridEXLayout()
        Dim rptcNR_DesignTimeLayout As Janus.Windows.GridEX.GridEXLayout = New Janus.Windows.GridEX.GridEXLayout()
        Dim rptcDF_DesignTimeLayout As Janus.Windows.GridEX.GridEXLayout = New Janus.Windows.GridEX.GridEXLayout()
        Dim rptcFN_DesignTimeLayout As Janus.Windows.GridEX.GridEXLayout = New Janus.Windows.GridEX.GridEXLayout()
        Dim rptcSE_DesignTimeLayout As Janus.Windows.GridEX.GridEXLayout = New Janus.Windows.GridEX.GridEXLayout()
        Me.lblAzienda = New System.Windows.Forms.Label()
        Me.cboAziende = New System.Windows.Forms.ComboBox()
        Me.lblTipoDati = New System.Windows.Forms.Label()
        Me.cboTipoDati = New System.Windows.Forms.ComboBox()
        Me.cmdImporta = New System.Windows.Forms.Button()
        Me.cmdImportaAziende = New System.Windows.Forms.Button()
        Me.tabQuadri = New System.Windows.Forms.TabControl()
        Me.stbStato = New System.Windows.Forms.StatusStrip()
        Me.stbPanelLeftTempo = New System.Windows.Forms.ToolStripStatusLabel()
        Me.pgbTempo = New System.Windows.Forms.ToolStripProgressBar()
        Me.tabFA = New System.Windows.Forms.TabPage()
        Me.rptcFA = New Janus.Windows.GridEX.GridEX()
        Me.lblFA = New System.Windows.Forms.Label()
        Me.tabSA = New System.Windows.Forms.TabPage()
        Me.rptcSA = New Janus.Windows.GridEX.GridEX()
        Me.lblSA = New System.Windows.Forms.Label()
        Me.tabBL = New System.Windows.Forms.TabPage()
        Me.rptcBL = New Janus.Windows.GridEX.GridEX()
        Me.lblBL = New System.Windows.Forms.Label()
        Me.tabFE = New System.Windows.Forms.TabPage()
        Me.rptcFE = New Janus.Windows.GridEX.GridEX()
        Me.lblFE = New System.Windows.Forms.Label()
        Me.tabFR = New System.Windows.Forms.TabPage()
        Me.rptcFR = New Janus.Windows.GridEX.GridEX()
        Me.lblFR = New System.Windows.Forms.Label()
        Me.tabNE = New System.Windows.Forms.TabPage()
        Me.rptcNE = New Janus.Windows.GridEX.GridEX()
        Me.lblNE = New System.Windows.Forms.Label()
        Me.tabNR = New System.Windows.Forms.TabPage()
        Me.rptcNR = New Janus.Windows.GridEX.GridEX()
        Me.lblNR = New System.Windows.Forms.Label()
        Me.tabDF = New System.Windows.Forms.TabPage()
        Me.rptcDF = New Janus.Windows.GridEX.GridEX()
        Me.lblDF = New System.Windows.Forms.Label()
        Me.tabFN = New System.Windows.Forms.TabPage()
        Me.rptcFN = New Janus.Windows.GridEX.GridEX()
        Me.lblFN = New System.Windows.Forms.Label()
        Me.tabSE = New System.Windows.Forms.TabPage()
        Me.rptcSE = New Janus.Windows.GridEX.GridEX()
        Me.lblSE = New System.Windows.Forms.Label()
        CType(Me.rptcFA, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rptcSA, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rptcBL, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rptcFE, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rptcFR, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rptcNE, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rptcNR, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rptcDF, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rptcFN, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rptcSE, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabQuadri.SuspendLayout()
        Me.stbStato.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblAzienda
        '
        Me.lblAzienda.AutoSize = True
        Me.lblAzienda.Location = New System.Drawing.Point(12, 15)
        Me.lblAzienda.Name = "lblAzienda"
        Me.lblAzienda.Text = "Azienda:"
        '
        'cboAziende
        '
        Me.cboAziende.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAziende.Location = New System.Drawing.Point(70, 12)
        Me.cboAziende.Name = "cboAziende"
        Me.cboAziende.Size = New System.Drawing.Size(330, 21)
        Me.cboAziende.TabIndex = 0
        '
        'lblTipoDati
        '
        Me.lblTipoDati.AutoSize = True
        Me.lblTipoDati.Location = New System.Drawing.Point(415, 15)
        Me.lblTipoDati.Name = "lblTipoDati"
        Me.lblTipoDati.Text = "Tipo dati:"
        '
        'cboTipoDati
        '
        Me.cboTipoDati.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTipoDati.Items.AddRange(New Object() {"A - Dati aggregati", "D - Dati analitici", "BL - Black list", "SE - Acquisti da non residenti"})
        Me.cboTipoDati.Location = New System.Drawing.Point(475, 12)
        Me.cboTipoDati.Name = "cboTipoDati"
        Me.cboTipoDati.Size = New System.Drawing.Size(200, 21)
        Me.cboTipoDati.TabIndex = 1
        '
        'cmdImporta
        '
        Me.cmdImporta.Location = New System.Drawing.Point(690, 10)
        Me.cmdImporta.Name = "cmdImporta"
        Me.cmdImporta.Size = New System.Drawing.Size(120, 24)
        Me.cmdImporta.TabIndex = 2
        Me.cmdImporta.Text = "Importa dati"
        '
        'cmdImportaAziende
        '
        Me.cmdImportaAziende.Location = New System.Drawing.Point(820, 10)
        Me.cmdImportaAziende.Name = "cmdImportaAziende"
        Me.cmdImportaAziende.Size = New System.Drawing.Size(140, 24)
        Me.cmdImportaAziende.TabIndex = 3
        Me.cmdImportaAziende.Text = "Importa aziende..."
        '
        'tabQuadri
        '
        Me.tabQuadri.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.tabQuadri.Controls.AddRange(New System.Windows.Forms.Control() {Me.tabFA, Me.tabSA, Me.tabBL, Me.tabFE, Me.tabFR, Me.tabNE, Me.tabNR, Me.tabDF, Me.tabFN, Me.tabSE})
        Me.tabQuadri.Location = New System.Drawing.Point(12, 44)
        Me.tabQuadri.Name = "tabQuadri"
        Me.tabQuadri.SelectedIndex = 0
        Me.tabQuadri.Size = New System.Drawing.Size(960, 480)
        Me.tabQuadri.TabIndex = 4
        '
        'tabFA
        '
        Me.tabFA.Controls.Add(Me.rptcFA)
        Me.tabFA.Controls.Add(Me.lblFA)
        Me.tabFA.Name = "tabFA"
        Me.tabFA.Text = "FA - Fatture aggregate"
        '
        'rptcFA
        '
        Me.rptcFA.AllowEdit = Janus.Windows.GridEX.InheritableBoolean.[False]
        rptcFA_DesignTimeLayout.LayoutString = "Sel.|Partita IVA|Codice fiscale|Doc. riepilogativo|N. operazioni attive|N. operazioni passive|Noleggio/leasing|Attive: importo|Attive: imposta|Attive: IVA non esposta|Note a debito: importo|Note a debito: imposta|Passive: importo|Passive: imposta|Passive: IVA non esposta|Note a credito: importo|Note a credito: imposta"
        Me.rptcFA.DesignTimeLayout = rptcFA_DesignTimeLayout
        Me.rptcFA.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rptcFA.Name = "rptcFA"
        '
        'lblFA
        '
        Me.lblFA.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblFA.Name = "lblFA"
        Me.lblFA.Size = New System.Drawing.Size(952, 40)
        '
        'tabSA
        '
        Me.tabSA.Controls.Add(Me.rptcSA)
        Me.tabSA.Controls.Add(Me.lblSA)
        Me.tabSA.Name = "tabSA"
        Me.tabSA.Text = "SA - Senza fattura aggregate"
        '
        'rptcSA
        '
        Me.rptcSA.AllowEdit = Janus.Windows.GridEX.InheritableBoolean.[False]
        rptcSA_DesignTimeLayout.LayoutString = "Sel.|Codice fiscale|N. operazioni|Importo corrispettivi|Noleggio/leasing"
        Me.rptcSA.DesignTimeLayout = rptcSA_DesignTimeLayout
        Me.rptcSA.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rptcSA.Name = "rptcSA"
        '
        'lblSA
        '
        Me.lblSA.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblSA.Name = "lblSA"
        Me.lblSA.Size = New System.Drawing.Size(952, 40)
        '
        'tabBL
        '
        Me.tabBL.Controls.Add(Me.rptcBL)
        Me.tabBL.Controls.Add(Me.lblBL)
        Me.tabBL.Name = "tabBL"
        Me.tabBL.Text = "BL - Black list e non residenti"
        '
        'rptcBL
        '
        Me.rptcBL.AllowEdit = Janus.Windows.GridEX.InheritableBoolean.[False]
        rptcBL_DesignTimeLayout.LayoutString = "Sel.|Cognome|Nome|Data nascita|Comune nascita|Provincia nascita|Stato estero domicilio|Denominazione|Città sede legale|Stato estero sede legale|Indirizzo sede legale|Codice IVA|Paesi black list|Operazioni attive|Operazioni passive|Attive: importo|Attive: imposta|Attive: non imponibili|Attive: esenti|Note a debito: importo|Note a debito: imposta|Passive: importo|Passive: imposta|Passive: non imponibili|Note a credito: importo|Note a credito: imposta|Stabile organizzazione"
        Me.rptcBL.DesignTimeLayout = rptcBL_DesignTimeLayout
        Me.rptcBL.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rptcBL.Name = "rptcBL"
        '
        'lblBL
        '
        Me.lblBL.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblBL.Name = "lblBL"
        Me.lblBL.Size = New System.Drawing.Size(952, 40)
        '
        'tabFE
        '
        Me.tabFE.Controls.Add(Me.rptcFE)
        Me.tabFE.Controls.Add(Me.lblFE)
        Me.tabFE.Name = "tabFE"
        Me.tabFE.Text = "FE - Fatture emesse"
        '
        'rptcFE
        '
        Me.rptcFE.AllowEdit = Janus.Windows.GridEX.InheritableBoolean.[False]
        rptcFE_DesignTimeLayout.LayoutString = "Sel.|Partita IVA|Codice fiscale|Doc. riepilogativo|Noleggio/leasing|Stabile organizzazione|Autofattura|Data documento|Data registrazione|N. documento|Imponibile|Imposta"
        Me.rptcFE.DesignTimeLayout = rptcFE_DesignTimeLayout
        Me.rptcFE.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rptcFE.Name = "rptcFE"
        '
        'lblFE
        '
        Me.lblFE.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblFE.Name = "lblFE"
        Me.lblFE.Size = New System.Drawing.Size(952, 40)
        '
        'tabFR
        '
        Me.tabFR.Controls.Add(Me.rptcFR)
        Me.tabFR.Controls.Add(Me.lblFR)
        Me.tabFR.Name = "tabFR"
        Me.tabFR.Text = "FR - Fatture ricevute"
        '
        'rptcFR
        '
        Me.rptcFR.AllowEdit = Janus.Windows.GridEX.InheritableBoolean.[False]
        rptcFR_DesignTimeLayout.LayoutString = "Sel.|Partita IVA|Doc. riepilogativo|Data documento|Data registrazione|Noleggio/leasing|Reverse charge|Autofattura|Imponibile|Imposta"
        Me.rptcFR.DesignTimeLayout = rptcFR_DesignTimeLayout
        Me.rptcFR.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rptcFR.Name = "rptcFR"
        '
        'lblFR
        '
        Me.lblFR.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblFR.Name = "lblFR"
        Me.lblFR.Size = New System.Drawing.Size(952, 40)
        '
        'tabNE
        '
        Me.tabNE.Controls.Add(Me.rptcNE)
        Me.tabNE.Controls.Add(Me.lblNE)
        Me.tabNE.Name = "tabNE"
        Me.tabNE.Text = "NE - Note emesse"
        '
        'rptcNE
        '
        Me.rptcNE.AllowEdit = Janus.Windows.GridEX.InheritableBoolean.[False]
        rptcNE_DesignTimeLayout.LayoutString = "Sel.|Partita IVA|Codice fiscale|Data documento|Data registrazione|N. documento|Imponibile|Imposta"
        Me.rptcNE.DesignTimeLayout = rptcNE_DesignTimeLayout
        Me.rptcNE.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rptcNE.Name = "rptcNE"
        '
        'lblNE
        '
        Me.lblNE.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblNE.Name = "lblNE"
        Me.lblNE.Size = New System.Drawing.Size(952, 40)
        '
        'tabNR
        '
        Me.tabNR.Controls.Add(Me.rptcNR)
        Me.tabNR.Controls.Add(Me.lblNR)
        Me.tabNR.Name = "tabNR"
        Me.tabNR.Text = "NR - Note ricevute"
        '
        'rptcNR
        '
        Me.rptcNR.AllowEdit = Janus.Windows.GridEX.InheritableBoolean.[False]
        rptcNR_DesignTimeLayout.LayoutString = "Sel.|Partita IVA|Data documento|Data registrazione|Imponibile|Imposta"
        Me.rptcNR.DesignTimeLayout = rptcNR_DesignTimeLayout
        Me.rptcNR.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rptcNR.Name = "rptcNR"
        '
        'lblNR
        '
        Me.lblNR.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblNR.Name = "lblNR"
        Me.lblNR.Size = New System.Drawing.Size(952, 40)
        '
        'tabDF
        '
        Me.tabDF.Controls.Add(Me.rptcDF)
        Me.tabDF.Controls.Add(Me.lblDF)
        Me.tabDF.Name = "tabDF"
        Me.tabDF.Text = "DF - Senza fattura"
        '
        'rptcDF
        '
        Me.rptcDF.AllowEdit = Janus.Windows.GridEX.InheritableBoolean.[False]
        rptcDF_DesignTimeLayout.LayoutString = "Sel.|Codice fiscale|Data operazione|Importo|Noleggio/leasing"
        Me.rptcDF.DesignTimeLayout = rptcDF_DesignTimeLayout
        Me.rptcDF.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rptcDF.Name = "rptcDF"
        '
        'lblDF
        '
        Me.lblDF.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblDF.Name = "lblDF"
        Me.lblDF.Size = New System.Drawing.Size(952, 40)
        '
        'tabFN
        '
        Me.tabFN.Controls.Add(Me.rptcFN)
        Me.tabFN.Controls.Add(Me.lblFN)
        Me.tabFN.Name = "tabFN"
        Me.tabFN.Text = "FN - Non residenti"
        '
        'rptcFN
        '
        Me.rptcFN.AllowEdit = Janus.Windows.GridEX.InheritableBoolean.[False]
        rptcFN_DesignTimeLayout.LayoutString = "Sel.|Cognome|Nome|Data nascita|Comune nascita|Provincia nascita|Stato estero domicilio|Denominazione|Città sede legale|Stato estero sede legale|Indirizzo sede legale|Data operazione|Data documento|N. documento|Imponibile|Imposta"
        Me.rptcFN.DesignTimeLayout = rptcFN_DesignTimeLayout
        Me.rptcFN.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rptcFN.Name = "rptcFN"
        '
        'lblFN
        '
        Me.lblFN.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblFN.Name = "lblFN"
        Me.lblFN.Size = New System.Drawing.Size(952, 40)
        '
        'tabSE
        '
        Me.tabSE.Controls.Add(Me.rptcSE)
        Me.tabSE.Controls.Add(Me.lblSE)
        Me.tabSE.Name = "tabSE"
        Me.tabSE.Text = "SE - Acquisti da non residenti"
        '
        'rptcSE
        '
        Me.rptcSE.AllowEdit = Janus.Windows.GridEX.InheritableBoolean.[False]
        rptcSE_DesignTimeLayout.LayoutString = "Sel.|Cognome|Nome|Data nascita|Comune nascita|Provincia nascita|Stato estero domicilio|Denominazione|Città sede legale|Stato estero sede legale|Indirizzo sede legale|Codice IVA estero|Data documento|Data registrazione|N. documento|Imponibile|Imposta"
        Me.rptcSE.DesignTimeLayout = rptcSE_DesignTimeLayout
        Me.rptcSE.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rptcSE.Name = "rptcSE"
        '
        'lblSE
        '
        Me.lblSE.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblSE.Name = "lblSE"
        Me.lblSE.Size = New System.Drawing.Size(952, 40)
        '
        'stbStato
        '
        Me.stbStato.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.stbPanelLeftTempo, Me.pgbTempo})
        Me.stbStato.Name = "stbStato"
        '
        'stbPanelLeftTempo
        '
        Me.stbPanelLeftTempo.Name = "stbPanelLeftTempo"
        Me.stbPanelLeftTempo.Text = "Importazione in corso..."
        Me.stbPanelLeftTempo.Visible = False
        '
        'pgbTempo
        '
        Me.pgbTempo.Name = "pgbTempo"
        Me.pgbTempo.Size = New System.Drawing.Size(300, 16)
        Me.pgbTempo.Visible = False
        '
        'frmModello
        '
        Me.ClientSize = New System.Drawing.Size(984, 561)
        Me.Controls.Add(Me.lblAzienda)
        Me.Controls.Add(Me.cboAziende)
        Me.Controls.Add(Me.lblTipoDati)
        Me.Controls.Add(Me.cboTipoDati)
        Me.Controls.Add(Me.cmdImporta)
        Me.Controls.Add(Me.cmdImportaAziende)
        Me.Controls.Add(Me.tabQuadri)
        Me.Controls.Add(Me.stbStato)
        Me.Name = "frmModello"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Spesometro 2014"
        CType(Me.rptcFA, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rptcSA, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rptcBL, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rptcFE, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rptcFR, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rptcNE, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rptcNR, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rptcDF, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rptcFN, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rptcSE, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabQuadri.ResumeLayout(False)
        Me.stbStato.ResumeLayout(False)
        Me.stbStato.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblAzienda As System.Windows.Forms.Label
    Friend WithEvents cboAziende As System.Windows.Forms.ComboBox
    Friend WithEvents lblTipoDati As System.Windows.Forms.Label
    Friend WithEvents cboTipoDati As System.Windows.Forms.ComboBox
    Friend WithEvents cmdImporta As System.Windows.Forms.Button
    Friend WithEvents cmdImportaAziende As System.Windows.Forms.Button
    Friend WithEvents tabQuadri As System.Windows.Forms.TabControl
    Friend WithEvents stbStato As System.Windows.Forms.StatusStrip
    Friend WithEvents stbPanelLeftTempo As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents pgbTempo As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents tabFA As System.Windows.Forms.TabPage
    Friend WithEvents rptcFA As Janus.Windows.GridEX.GridEX
    Friend WithEvents lblFA As System.Windows.Forms.Label
    Friend WithEvents tabSA As System.Windows.Forms.TabPage
    Friend WithEvents rptcSA As Janus.Windows.GridEX.GridEX
    Friend WithEvents lblSA As System.Windows.Forms.Label
    Friend WithEvents tabBL As System.Windows.Forms.TabPage
    Friend WithEvents rptcBL As Janus.Windows.GridEX.GridEX
    Friend WithEvents lblBL As System.Windows.Forms.Label
    Friend WithEvents tabFE As System.Windows.Forms.TabPage
    Friend WithEvents rptcFE As Janus.Windows.GridEX.GridEX
    Friend WithEvents lblFE As System.Windows.Forms.Label
    Friend WithEvents tabFR As System.Windows.Forms.TabPage
    Friend WithEvents rptcFR As Janus.Windows.GridEX.GridEX
    Friend WithEvents lblFR As System.Windows.Forms.Label
    Friend WithEvents tabNE As System.Windows.Forms.TabPage
    Friend WithEvents rptcNE As Janus.Windows.GridEX.GridEX
    Friend WithEvents lblNE As System.Windows.Forms.Label
    Friend WithEvents tabNR As System.Windows.Forms.TabPage
    Friend WithEvents rptcNR As Janus.Windows.GridEX.GridEX
    Friend WithEvents lblNR As System.Windows.Forms.Label
    Friend WithEvents tabDF As System.Windows.Forms.TabPage
    Friend WithEvents rptcDF As Janus.Windows.GridEX.GridEX
    Friend WithEvents lblDF As System.Windows.Forms.Label
    Friend WithEvents tabFN As System.Windows.Forms.TabPage
    Friend WithEvents rptcFN As Janus.Windows.GridEX.GridEX
    Friend WithEvents lblFN As System.Windows.Forms.Label
    Friend WithEvents tabSE As System.Windows.Forms.TabPage
    Friend WithEvents rptcSE As Janus.Windows.GridEX.GridEX
    Friend WithEvents lblSE As System.Windows.Forms.Label
End Class
