<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_RUTAS
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(F_RUTAS))
        Me.GroupBox_Rutas_a_Excluir = New System.Windows.Forms.GroupBox()
        Me.B_añadir_list2 = New System.Windows.Forms.Button()
        Me.t_ruta_excluir = New System.Windows.Forms.TextBox()
        Me.L_ruta = New System.Windows.Forms.Label()
        Me.B_eliminar_list2 = New System.Windows.Forms.Button()
        Me.ListBox2 = New System.Windows.Forms.ListBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.GroupBox_Rutas_a_Excluir.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox_Rutas_a_Excluir
        '
        Me.GroupBox_Rutas_a_Excluir.Controls.Add(Me.B_añadir_list2)
        Me.GroupBox_Rutas_a_Excluir.Controls.Add(Me.t_ruta_excluir)
        Me.GroupBox_Rutas_a_Excluir.Controls.Add(Me.L_ruta)
        Me.GroupBox_Rutas_a_Excluir.Controls.Add(Me.B_eliminar_list2)
        Me.GroupBox_Rutas_a_Excluir.Controls.Add(Me.ListBox2)
        Me.GroupBox_Rutas_a_Excluir.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox_Rutas_a_Excluir.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox_Rutas_a_Excluir.Margin = New System.Windows.Forms.Padding(4)
        Me.GroupBox_Rutas_a_Excluir.Name = "GroupBox_Rutas_a_Excluir"
        Me.GroupBox_Rutas_a_Excluir.Padding = New System.Windows.Forms.Padding(4)
        Me.GroupBox_Rutas_a_Excluir.Size = New System.Drawing.Size(657, 239)
        Me.GroupBox_Rutas_a_Excluir.TabIndex = 243
        Me.GroupBox_Rutas_a_Excluir.TabStop = False
        Me.GroupBox_Rutas_a_Excluir.Text = "Rutas a excluir"
        '
        'B_añadir_list2
        '
        Me.B_añadir_list2.BackColor = System.Drawing.Color.White
        Me.B_añadir_list2.BackgroundImage = CType(resources.GetObject("B_añadir_list2.BackgroundImage"), System.Drawing.Image)
        Me.B_añadir_list2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.B_añadir_list2.Font = New System.Drawing.Font("Calibri", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.B_añadir_list2.Location = New System.Drawing.Point(550, 26)
        Me.B_añadir_list2.Margin = New System.Windows.Forms.Padding(4)
        Me.B_añadir_list2.Name = "B_añadir_list2"
        Me.B_añadir_list2.Size = New System.Drawing.Size(32, 32)
        Me.B_añadir_list2.TabIndex = 248
        Me.B_añadir_list2.UseVisualStyleBackColor = False
        '
        't_ruta_excluir
        '
        Me.t_ruta_excluir.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.t_ruta_excluir.Location = New System.Drawing.Point(83, 26)
        Me.t_ruta_excluir.Margin = New System.Windows.Forms.Padding(4)
        Me.t_ruta_excluir.Name = "t_ruta_excluir"
        Me.t_ruta_excluir.Size = New System.Drawing.Size(459, 25)
        Me.t_ruta_excluir.TabIndex = 250
        '
        'L_ruta
        '
        Me.L_ruta.AutoSize = True
        Me.L_ruta.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.L_ruta.Location = New System.Drawing.Point(8, 28)
        Me.L_ruta.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.L_ruta.Name = "L_ruta"
        Me.L_ruta.Size = New System.Drawing.Size(37, 17)
        Me.L_ruta.TabIndex = 237
        Me.L_ruta.Text = "Ruta:"
        '
        'B_eliminar_list2
        '
        Me.B_eliminar_list2.BackColor = System.Drawing.Color.White
        Me.B_eliminar_list2.BackgroundImage = CType(resources.GetObject("B_eliminar_list2.BackgroundImage"), System.Drawing.Image)
        Me.B_eliminar_list2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.B_eliminar_list2.Font = New System.Drawing.Font("Calibri", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.B_eliminar_list2.Location = New System.Drawing.Point(550, 68)
        Me.B_eliminar_list2.Margin = New System.Windows.Forms.Padding(4)
        Me.B_eliminar_list2.Name = "B_eliminar_list2"
        Me.B_eliminar_list2.Size = New System.Drawing.Size(32, 32)
        Me.B_eliminar_list2.TabIndex = 247
        Me.B_eliminar_list2.UseVisualStyleBackColor = False
        '
        'ListBox2
        '
        Me.ListBox2.FormattingEnabled = True
        Me.ListBox2.ItemHeight = 17
        Me.ListBox2.Location = New System.Drawing.Point(83, 70)
        Me.ListBox2.Margin = New System.Windows.Forms.Padding(2)
        Me.ListBox2.Name = "ListBox2"
        Me.ListBox2.Size = New System.Drawing.Size(459, 140)
        Me.ListBox2.TabIndex = 244
        '
        'F_RUTAS
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(657, 239)
        Me.Controls.Add(Me.GroupBox_Rutas_a_Excluir)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximumSize = New System.Drawing.Size(673, 278)
        Me.MinimumSize = New System.Drawing.Size(673, 278)
        Me.Name = "F_RUTAS"
        Me.Text = "Rutas a exluir"
        Me.GroupBox_Rutas_a_Excluir.ResumeLayout(False)
        Me.GroupBox_Rutas_a_Excluir.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox_Rutas_a_Excluir As GroupBox
    Friend WithEvents B_añadir_list2 As Button
    Friend WithEvents t_ruta_excluir As TextBox
    Friend WithEvents L_ruta As Label
    Friend WithEvents B_eliminar_list2 As Button
    Friend WithEvents ListBox2 As ListBox
    Friend WithEvents ToolTip1 As ToolTip
End Class
