Partial Class F_ExportAR
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()

        pnlCabecera = New Panel()
        lblMarca = New Label()
        lblTitulo = New Label()
        cmbIdioma = New ComboBox()
        grpModelo = New GroupBox()
        lblModeloEtiqueta = New Label()
        lblModelo = New Label()
        lblConfiguracionEtiqueta = New Label()
        lblConfiguracion = New Label()
        lblCuentaAr = New Label()
        btnRecargar = New Button()
        grpOpciones = New GroupBox()
        lblModoGlb = New Label()
        cboModoGlb = New ComboBox()
        lblOrientacion = New Label()
        cboOrientacion = New ComboBox()
        chkSubensamblajes = New CheckBox()
        chkGenerarPdf = New CheckBox()
        pnlQr = New Panel()
        chkQrEnPlano = New CheckBox()
        lblQrPosicion = New Label()
        cboQrPosicion = New ComboBox()
        lblQrTam = New Label()
        nudQrTam = New NumericUpDown()
        lblQrTamUnidad = New Label()
        lblQrMargen = New Label()
        nudQrMargen = New NumericUpDown()
        lblQrMargenUnidad = New Label()
        lblQrX = New Label()
        nudQrX = New NumericUpDown()
        lblQrY = New Label()
        nudQrY = New NumericUpDown()
        lblQrCoordenadasUnidad = New Label()
        grpProgreso = New GroupBox()
        barraProgreso = New ProgressBar()
        lblEstado = New Label()
        txtConsola = New RichTextBox()
        grpResultado = New GroupBox()
        picQr = New PictureBox()
        lblUrl = New LinkLabel()
        btnCopiar = New Button()
        btnAbrir = New Button()
        btnTokenAr = New Button()
        btnExportar = New Button()
        btnCerrar = New Button()
        tt = New ToolTip(components)

        pnlCabecera.SuspendLayout()
        grpModelo.SuspendLayout()
        grpOpciones.SuspendLayout()
        pnlQr.SuspendLayout()
        CType(nudQrTam, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudQrMargen, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudQrX, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudQrY, ComponentModel.ISupportInitialize).BeginInit()
        grpProgreso.SuspendLayout()
        grpResultado.SuspendLayout()
        CType(picQr, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()

        ' ===== pnlCabecera =====
        pnlCabecera.BackColor = Color.FromArgb(28, 75, 115)
        pnlCabecera.Controls.Add(lblMarca)
        pnlCabecera.Controls.Add(lblTitulo)
        pnlCabecera.Controls.Add(cmbIdioma)
        pnlCabecera.Dock = DockStyle.Top
        pnlCabecera.Location = New Point(0, 0)
        pnlCabecera.Name = "pnlCabecera"
        pnlCabecera.Size = New Size(620, 50)
        pnlCabecera.TabIndex = 0

        ' ===== lblMarca =====
        lblMarca.BackColor = Color.FromArgb(72, 149, 239)
        lblMarca.Font = New Font("Segoe UI", 11F, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
        lblMarca.ForeColor = Color.White
        lblMarca.Location = New Point(12, 8)
        lblMarca.Name = "lblMarca"
        lblMarca.Size = New Size(36, 34)
        lblMarca.TabIndex = 0
        lblMarca.TextAlign = ContentAlignment.MiddleCenter

        ' ===== lblTitulo =====
        lblTitulo.Anchor = CType(((AnchorStyles.Top Or AnchorStyles.Left) _
            Or AnchorStyles.Right), AnchorStyles)
        lblTitulo.Font = New Font("Segoe UI Semibold", 13F, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
        lblTitulo.ForeColor = Color.White
        lblTitulo.Location = New Point(58, 9)
        lblTitulo.Name = "lblTitulo"
        lblTitulo.Size = New Size(447, 32)
        lblTitulo.TabIndex = 1
        lblTitulo.TextAlign = ContentAlignment.MiddleLeft

        ' ===== cmbIdioma =====
        cmbIdioma.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        cmbIdioma.DropDownStyle = ComboBoxStyle.DropDownList
        cmbIdioma.FormattingEnabled = True
        cmbIdioma.Location = New Point(521, 14)
        cmbIdioma.Name = "cmbIdioma"
        cmbIdioma.Size = New Size(82, 23)
        cmbIdioma.TabIndex = 2

        ' ===== grpModelo =====
        grpModelo.Anchor = CType(((AnchorStyles.Top Or AnchorStyles.Left) _
            Or AnchorStyles.Right), AnchorStyles)
        grpModelo.Controls.Add(lblModeloEtiqueta)
        grpModelo.Controls.Add(lblModelo)
        grpModelo.Controls.Add(lblConfiguracionEtiqueta)
        grpModelo.Controls.Add(lblConfiguracion)
        grpModelo.Controls.Add(lblCuentaAr)
        grpModelo.Controls.Add(btnRecargar)
        grpModelo.Location = New Point(10, 57)
        grpModelo.Name = "grpModelo"
        grpModelo.Padding = New Padding(10, 5, 10, 8)
        grpModelo.Size = New Size(600, 68)
        grpModelo.TabIndex = 1
        grpModelo.TabStop = False

        lblModeloEtiqueta.AutoSize = True
        lblModeloEtiqueta.Location = New Point(12, 22)
        lblModeloEtiqueta.Name = "lblModeloEtiqueta"
        lblModeloEtiqueta.Size = New Size(0, 15)
        lblModeloEtiqueta.TabIndex = 0

        lblModelo.Anchor = CType(((AnchorStyles.Top Or AnchorStyles.Left) _
            Or AnchorStyles.Right), AnchorStyles)
        lblModelo.AutoEllipsis = True
        lblModelo.Font = New Font("Segoe UI Semibold", 9F, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
        lblModelo.Location = New Point(115, 21)
        lblModelo.Name = "lblModelo"
        lblModelo.Size = New Size(423, 18)
        lblModelo.TabIndex = 1

        lblConfiguracionEtiqueta.AutoSize = True
        lblConfiguracionEtiqueta.Location = New Point(12, 44)
        lblConfiguracionEtiqueta.Name = "lblConfiguracionEtiqueta"
        lblConfiguracionEtiqueta.Size = New Size(0, 15)
        lblConfiguracionEtiqueta.TabIndex = 2

        lblConfiguracion.Anchor = CType(((AnchorStyles.Top Or AnchorStyles.Left) _
            Or AnchorStyles.Right), AnchorStyles)
        lblConfiguracion.AutoEllipsis = True
        lblConfiguracion.Font = New Font("Segoe UI Semibold", 9F, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
        lblConfiguracion.Location = New Point(115, 43)
        lblConfiguracion.Name = "lblConfiguracion"
        lblConfiguracion.Size = New Size(194, 18)
        lblConfiguracion.TabIndex = 3

        lblCuentaAr.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        lblCuentaAr.AutoEllipsis = True
        lblCuentaAr.BackColor = Color.FromArgb(240, 244, 248)
        lblCuentaAr.BorderStyle = BorderStyle.FixedSingle
        lblCuentaAr.Cursor = Cursors.Hand
        lblCuentaAr.Font = New Font("Segoe UI Semibold", 8.25F, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
        lblCuentaAr.Location = New Point(319, 41)
        lblCuentaAr.Name = "lblCuentaAr"
        lblCuentaAr.Size = New Size(219, 21)
        lblCuentaAr.TabIndex = 4
        lblCuentaAr.TextAlign = ContentAlignment.MiddleCenter

        btnRecargar.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        btnRecargar.FlatAppearance.BorderColor = Color.Silver
        btnRecargar.FlatStyle = FlatStyle.Flat
        btnRecargar.Font = New Font("Segoe UI", 12F, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
        btnRecargar.Location = New Point(550, 20)
        btnRecargar.Name = "btnRecargar"
        btnRecargar.Size = New Size(36, 36)
        btnRecargar.TabIndex = 5
        btnRecargar.UseVisualStyleBackColor = True

        ' ===== grpOpciones =====
        grpOpciones.Anchor = CType(((AnchorStyles.Top Or AnchorStyles.Left) _
            Or AnchorStyles.Right), AnchorStyles)
        grpOpciones.Controls.Add(lblModoGlb)
        grpOpciones.Controls.Add(cboModoGlb)
        grpOpciones.Controls.Add(lblOrientacion)
        grpOpciones.Controls.Add(cboOrientacion)
        grpOpciones.Controls.Add(chkSubensamblajes)
        grpOpciones.Controls.Add(chkGenerarPdf)
        grpOpciones.Controls.Add(pnlQr)
        grpOpciones.Location = New Point(10, 131)
        grpOpciones.Name = "grpOpciones"
        grpOpciones.Padding = New Padding(10, 6, 10, 8)
        grpOpciones.Size = New Size(600, 183)
        grpOpciones.TabIndex = 2
        grpOpciones.TabStop = False

        lblModoGlb.AutoSize = True
        lblModoGlb.Location = New Point(12, 27)
        lblModoGlb.Name = "lblModoGlb"
        lblModoGlb.Size = New Size(0, 15)
        lblModoGlb.TabIndex = 0

        cboModoGlb.DropDownStyle = ComboBoxStyle.DropDownList
        cboModoGlb.FormattingEnabled = True
        cboModoGlb.Location = New Point(110, 23)
        cboModoGlb.Name = "cboModoGlb"
        cboModoGlb.Size = New Size(180, 23)
        cboModoGlb.TabIndex = 1

        lblOrientacion.AutoSize = True
        lblOrientacion.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        lblOrientacion.Location = New Point(350, 27)
        lblOrientacion.Name = "lblOrientacion"
        lblOrientacion.Size = New Size(0, 15)
        lblOrientacion.TabIndex = 2

        cboOrientacion.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        cboOrientacion.DropDownStyle = ComboBoxStyle.DropDownList
        cboOrientacion.FormattingEnabled = True
        cboOrientacion.Location = New Point(448, 23)
        cboOrientacion.Name = "cboOrientacion"
        cboOrientacion.Size = New Size(135, 23)
        cboOrientacion.TabIndex = 3

        chkSubensamblajes.AutoSize = True
        chkSubensamblajes.Location = New Point(17, 57)
        chkSubensamblajes.Name = "chkSubensamblajes"
        chkSubensamblajes.Size = New Size(15, 14)
        chkSubensamblajes.TabIndex = 4
        chkSubensamblajes.UseVisualStyleBackColor = True

        chkGenerarPdf.AutoSize = True
        chkGenerarPdf.Location = New Point(17, 82)
        chkGenerarPdf.Name = "chkGenerarPdf"
        chkGenerarPdf.Size = New Size(15, 14)
        chkGenerarPdf.TabIndex = 5
        chkGenerarPdf.UseVisualStyleBackColor = True

        pnlQr.Anchor = CType(((AnchorStyles.Top Or AnchorStyles.Left) _
            Or AnchorStyles.Right), AnchorStyles)
        pnlQr.BackColor = Color.FromArgb(247, 249, 251)
        pnlQr.BorderStyle = BorderStyle.FixedSingle
        pnlQr.Controls.Add(chkQrEnPlano)
        pnlQr.Controls.Add(lblQrPosicion)
        pnlQr.Controls.Add(cboQrPosicion)
        pnlQr.Controls.Add(lblQrTam)
        pnlQr.Controls.Add(nudQrTam)
        pnlQr.Controls.Add(lblQrTamUnidad)
        pnlQr.Controls.Add(lblQrMargen)
        pnlQr.Controls.Add(nudQrMargen)
        pnlQr.Controls.Add(lblQrMargenUnidad)
        pnlQr.Controls.Add(lblQrX)
        pnlQr.Controls.Add(nudQrX)
        pnlQr.Controls.Add(lblQrY)
        pnlQr.Controls.Add(nudQrY)
        pnlQr.Controls.Add(lblQrCoordenadasUnidad)
        pnlQr.Location = New Point(25, 107)
        pnlQr.Name = "pnlQr"
        pnlQr.Size = New Size(558, 66)
        pnlQr.TabIndex = 6

        chkQrEnPlano.AutoSize = True
        chkQrEnPlano.Location = New Point(8, 9)
        chkQrEnPlano.Name = "chkQrEnPlano"
        chkQrEnPlano.Size = New Size(15, 14)
        chkQrEnPlano.TabIndex = 0
        chkQrEnPlano.UseVisualStyleBackColor = True

        lblQrPosicion.AutoSize = True
        lblQrPosicion.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        lblQrPosicion.Location = New Point(237, 10)
        lblQrPosicion.Name = "lblQrPosicion"
        lblQrPosicion.Size = New Size(0, 15)
        lblQrPosicion.TabIndex = 1

        cboQrPosicion.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        cboQrPosicion.DropDownStyle = ComboBoxStyle.DropDownList
        cboQrPosicion.FormattingEnabled = True
        cboQrPosicion.Location = New Point(308, 6)
        cboQrPosicion.Name = "cboQrPosicion"
        cboQrPosicion.Size = New Size(233, 23)
        cboQrPosicion.TabIndex = 2

        lblQrTam.AutoSize = True
        lblQrTam.Location = New Point(5, 40)
        lblQrTam.Name = "lblQrTam"
        lblQrTam.Size = New Size(0, 15)
        lblQrTam.TabIndex = 3

        nudQrTam.DecimalPlaces = 1
        nudQrTam.Location = New Point(58, 36)
        nudQrTam.Maximum = New Decimal(New Integer() {100, 0, 0, 0})
        nudQrTam.Minimum = New Decimal(New Integer() {5, 0, 0, 0})
        nudQrTam.Name = "nudQrTam"
        nudQrTam.Size = New Size(55, 23)
        nudQrTam.TabIndex = 4
        nudQrTam.TextAlign = HorizontalAlignment.Right
        nudQrTam.Value = New Decimal(New Integer() {20, 0, 0, 0})

        lblQrTamUnidad.AutoSize = True
        lblQrTamUnidad.Location = New Point(117, 40)
        lblQrTamUnidad.Name = "lblQrTamUnidad"
        lblQrTamUnidad.Size = New Size(27, 15)
        lblQrTamUnidad.TabIndex = 5
        lblQrTamUnidad.Text = "mm"

        lblQrMargen.AutoSize = True
        lblQrMargen.Location = New Point(147, 40)
        lblQrMargen.Name = "lblQrMargen"
        lblQrMargen.Size = New Size(0, 15)
        lblQrMargen.TabIndex = 6

        nudQrMargen.DecimalPlaces = 1
        nudQrMargen.Location = New Point(203, 36)
        nudQrMargen.Name = "nudQrMargen"
        nudQrMargen.Size = New Size(55, 23)
        nudQrMargen.TabIndex = 7
        nudQrMargen.TextAlign = HorizontalAlignment.Right
        nudQrMargen.Value = New Decimal(New Integer() {5, 0, 0, 0})

        lblQrMargenUnidad.AutoSize = True
        lblQrMargenUnidad.Location = New Point(262, 40)
        lblQrMargenUnidad.Name = "lblQrMargenUnidad"
        lblQrMargenUnidad.Size = New Size(27, 15)
        lblQrMargenUnidad.TabIndex = 8
        lblQrMargenUnidad.Text = "mm"

        lblQrX.AutoSize = True
        lblQrX.Location = New Point(296, 40)
        lblQrX.Name = "lblQrX"
        lblQrX.Size = New Size(15, 15)
        lblQrX.TabIndex = 9
        lblQrX.Text = "X"

        nudQrX.DecimalPlaces = 2
        nudQrX.Location = New Point(313, 36)
        nudQrX.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        nudQrX.Name = "nudQrX"
        nudQrX.Size = New Size(55, 23)
        nudQrX.TabIndex = 10
        nudQrX.TextAlign = HorizontalAlignment.Right

        lblQrY.AutoSize = True
        lblQrY.Location = New Point(376, 40)
        lblQrY.Name = "lblQrY"
        lblQrY.Size = New Size(14, 15)
        lblQrY.TabIndex = 11
        lblQrY.Text = "Y"

        nudQrY.DecimalPlaces = 2
        nudQrY.Location = New Point(393, 36)
        nudQrY.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        nudQrY.Name = "nudQrY"
        nudQrY.Size = New Size(55, 23)
        nudQrY.TabIndex = 12
        nudQrY.TextAlign = HorizontalAlignment.Right

        lblQrCoordenadasUnidad.AutoSize = True
        lblQrCoordenadasUnidad.Location = New Point(452, 40)
        lblQrCoordenadasUnidad.Name = "lblQrCoordenadasUnidad"
        lblQrCoordenadasUnidad.Size = New Size(27, 15)
        lblQrCoordenadasUnidad.TabIndex = 13
        lblQrCoordenadasUnidad.Text = "mm"

        ' ===== grpProgreso =====
        grpProgreso.Anchor = CType(((AnchorStyles.Top Or AnchorStyles.Left) _
            Or AnchorStyles.Right), AnchorStyles)
        grpProgreso.Controls.Add(barraProgreso)
        grpProgreso.Controls.Add(lblEstado)
        grpProgreso.Controls.Add(txtConsola)
        grpProgreso.Location = New Point(10, 320)
        grpProgreso.Name = "grpProgreso"
        grpProgreso.Padding = New Padding(10, 6, 10, 9)
        grpProgreso.Size = New Size(600, 108)
        grpProgreso.TabIndex = 3
        grpProgreso.TabStop = False

        barraProgreso.Anchor = CType(((AnchorStyles.Top Or AnchorStyles.Left) _
            Or AnchorStyles.Right), AnchorStyles)
        barraProgreso.Location = New Point(14, 21)
        barraProgreso.Name = "barraProgreso"
        barraProgreso.Size = New Size(383, 16)
        barraProgreso.Style = ProgressBarStyle.Continuous
        barraProgreso.TabIndex = 0

        lblEstado.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        lblEstado.AutoEllipsis = True
        lblEstado.Location = New Point(405, 20)
        lblEstado.Name = "lblEstado"
        lblEstado.Size = New Size(178, 18)
        lblEstado.TabIndex = 1
        lblEstado.TextAlign = ContentAlignment.MiddleRight

        txtConsola.Anchor = CType(((AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left) _
            Or AnchorStyles.Right), AnchorStyles)
        txtConsola.BackColor = Color.FromArgb(248, 249, 250)
        txtConsola.BorderStyle = BorderStyle.FixedSingle
        txtConsola.Font = New Font("Consolas", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
        txtConsola.Location = New Point(14, 43)
        txtConsola.Name = "txtConsola"
        txtConsola.ReadOnly = True
        txtConsola.ScrollBars = RichTextBoxScrollBars.Vertical
        txtConsola.Size = New Size(569, 55)
        txtConsola.TabIndex = 2
        txtConsola.Text = ""

        ' ===== grpResultado =====
        grpResultado.Anchor = CType(((AnchorStyles.Top Or AnchorStyles.Left) _
            Or AnchorStyles.Right), AnchorStyles)
        grpResultado.Controls.Add(picQr)
        grpResultado.Controls.Add(lblUrl)
        grpResultado.Controls.Add(btnCopiar)
        grpResultado.Controls.Add(btnAbrir)
        grpResultado.Location = New Point(10, 434)
        grpResultado.Name = "grpResultado"
        grpResultado.Padding = New Padding(10, 6, 10, 8)
        grpResultado.Size = New Size(600, 80)
        grpResultado.TabIndex = 4
        grpResultado.TabStop = False

        picQr.BackColor = Color.White
        picQr.BorderStyle = BorderStyle.FixedSingle
        picQr.Cursor = Cursors.Hand
        picQr.Location = New Point(12, 17)
        picQr.Name = "picQr"
        picQr.Size = New Size(54, 54)
        picQr.SizeMode = PictureBoxSizeMode.Zoom
        picQr.TabIndex = 0
        picQr.TabStop = False

        lblUrl.Anchor = CType(((AnchorStyles.Top Or AnchorStyles.Left) _
            Or AnchorStyles.Right), AnchorStyles)
        lblUrl.AutoEllipsis = True
        lblUrl.Cursor = Cursors.Hand
        lblUrl.Location = New Point(78, 17)
        lblUrl.Name = "lblUrl"
        lblUrl.Size = New Size(505, 20)
        lblUrl.TabIndex = 1
        lblUrl.TabStop = True
        lblUrl.TextAlign = ContentAlignment.MiddleLeft

        btnCopiar.FlatAppearance.BorderColor = Color.Silver
        btnCopiar.FlatStyle = FlatStyle.Flat
        btnCopiar.Location = New Point(78, 42)
        btnCopiar.Name = "btnCopiar"
        btnCopiar.Size = New Size(100, 26)
        btnCopiar.TabIndex = 2
        btnCopiar.UseVisualStyleBackColor = True

        btnAbrir.FlatAppearance.BorderColor = Color.Silver
        btnAbrir.FlatStyle = FlatStyle.Flat
        btnAbrir.Location = New Point(186, 42)
        btnAbrir.Name = "btnAbrir"
        btnAbrir.Size = New Size(100, 26)
        btnAbrir.TabIndex = 3
        btnAbrir.UseVisualStyleBackColor = True

        ' ===== botones inferiores =====
        btnTokenAr.FlatAppearance.BorderColor = Color.Silver
        btnTokenAr.FlatStyle = FlatStyle.Flat
        btnTokenAr.Location = New Point(10, 525)
        btnTokenAr.Name = "btnTokenAr"
        btnTokenAr.Size = New Size(130, 34)
        btnTokenAr.TabIndex = 5
        btnTokenAr.UseVisualStyleBackColor = True

        btnExportar.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        btnExportar.BackColor = Color.FromArgb(28, 119, 189)
        btnExportar.FlatAppearance.BorderSize = 0
        btnExportar.FlatStyle = FlatStyle.Flat
        btnExportar.Font = New Font("Segoe UI Semibold", 9F, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
        btnExportar.ForeColor = Color.White
        btnExportar.Location = New Point(388, 525)
        btnExportar.Name = "btnExportar"
        btnExportar.Size = New Size(112, 34)
        btnExportar.TabIndex = 6
        btnExportar.UseVisualStyleBackColor = False

        btnCerrar.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        btnCerrar.DialogResult = DialogResult.Cancel
        btnCerrar.FlatAppearance.BorderColor = Color.Silver
        btnCerrar.FlatStyle = FlatStyle.Flat
        btnCerrar.Location = New Point(508, 525)
        btnCerrar.Name = "btnCerrar"
        btnCerrar.Size = New Size(98, 34)
        btnCerrar.TabIndex = 7
        btnCerrar.UseVisualStyleBackColor = True

        ' ===== tooltips =====
        tt.AutoPopDelay = 9000
        tt.InitialDelay = 450
        tt.ReshowDelay = 100
        tt.ShowAlways = True

        ' ===== Formulario =====
        AcceptButton = btnExportar
        AutoScaleDimensions = New SizeF(7.0F, 15.0F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.White
        CancelButton = btnCerrar
        AutoScroll = True
        ClientSize = New Size(620, 575)
        Controls.Add(btnCerrar)
        Controls.Add(btnExportar)
        Controls.Add(btnTokenAr)
        Controls.Add(grpResultado)
        Controls.Add(grpProgreso)
        Controls.Add(grpOpciones)
        Controls.Add(grpModelo)
        Controls.Add(pnlCabecera)
        Font = New Font("Segoe UI", 9F, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
        FormBorderStyle = FormBorderStyle.Sizable
        MaximizeBox = True
        MinimumSize = New Size(600, 480)
        MinimizeBox = False
        Name = "F_ExportAR"
        StartPosition = FormStartPosition.CenterParent

        pnlCabecera.ResumeLayout(False)
        grpModelo.ResumeLayout(False)
        grpModelo.PerformLayout()
        grpOpciones.ResumeLayout(False)
        grpOpciones.PerformLayout()
        pnlQr.ResumeLayout(False)
        pnlQr.PerformLayout()
        CType(nudQrTam, ComponentModel.ISupportInitialize).EndInit()
        CType(nudQrMargen, ComponentModel.ISupportInitialize).EndInit()
        CType(nudQrX, ComponentModel.ISupportInitialize).EndInit()
        CType(nudQrY, ComponentModel.ISupportInitialize).EndInit()
        grpProgreso.ResumeLayout(False)
        grpResultado.ResumeLayout(False)
        CType(picQr, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

End Class
