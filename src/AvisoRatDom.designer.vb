<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AvisoRatDom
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
        Me.lblTitulo = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.lblContribuyente = New System.Windows.Forms.Label
        Me.rbCertificado = New System.Windows.Forms.RadioButton
        Me.rbReferencia = New System.Windows.Forms.RadioButton
        Me.btnIrSede = New System.Windows.Forms.Button
        Me.btnCancelar = New System.Windows.Forms.Button
        Me.lblPreproduccion = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'lblTitulo
        '
        Me.lblTitulo.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitulo.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblTitulo.Location = New System.Drawing.Point(1, 9)
        Me.lblTitulo.Name = "lblTitulo"
        Me.lblTitulo.Size = New System.Drawing.Size(800, 29)
        Me.lblTitulo.TabIndex = 0
        Me.lblTitulo.Text = "DOMICILIO FISCAL NO RATIFICADO"
        Me.lblTitulo.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.Label2.Location = New System.Drawing.Point(1, 38)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(800, 29)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "El contribuyente no ha ratificado su domicilio. Puede hacerlo en la Sede de la Agencia Tributaria"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblContribuyente
        '
        Me.lblContribuyente.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblContribuyente.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblContribuyente.Location = New System.Drawing.Point(12, 75)
        Me.lblContribuyente.Name = "lblContribuyente"
        Me.lblContribuyente.Size = New System.Drawing.Size(789, 26)
        Me.lblContribuyente.TabIndex = 2
        Me.lblContribuyente.Text = "NIF - Contribuyente"
        Me.lblContribuyente.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'rbCertificado
        '
        Me.rbCertificado.AutoSize = True
        Me.rbCertificado.Checked = True
        Me.rbCertificado.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rbCertificado.Location = New System.Drawing.Point(135, 115)
        Me.rbCertificado.Name = "rbCertificado"
        Me.rbCertificado.Size = New System.Drawing.Size(250, 20)
        Me.rbCertificado.TabIndex = 3
        Me.rbCertificado.TabStop = True
        Me.rbCertificado.Text = "Acceso con certificado electrónico"
        '
        'rbReferencia
        '
        Me.rbReferencia.AutoSize = True
        Me.rbReferencia.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rbReferencia.Location = New System.Drawing.Point(135, 140)
        Me.rbReferencia.Name = "rbReferencia"
        Me.rbReferencia.Size = New System.Drawing.Size(250, 20)
        Me.rbReferencia.TabIndex = 4
        Me.rbReferencia.Text = "Acceso con número de referencia"
        '
        'btnIrSede
        '
        Me.btnIrSede.BackColor = System.Drawing.Color.CornflowerBlue
        Me.btnIrSede.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnIrSede.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnIrSede.ForeColor = System.Drawing.Color.White
        Me.btnIrSede.Location = New System.Drawing.Point(12, 174)
        Me.btnIrSede.Name = "btnIrSede"
        Me.btnIrSede.Size = New System.Drawing.Size(117, 25)
        Me.btnIrSede.TabIndex = 5
        Me.btnIrSede.Text = "Ratificar"
        Me.btnIrSede.UseVisualStyleBackColor = False
        '
        'btnCancelar
        '
        Me.btnCancelar.BackColor = System.Drawing.Color.CornflowerBlue
        Me.btnCancelar.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancelar.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancelar.ForeColor = System.Drawing.Color.White
        Me.btnCancelar.Location = New System.Drawing.Point(707, 174)
        Me.btnCancelar.Name = "btnCancelar"
        Me.btnCancelar.Size = New System.Drawing.Size(83, 25)
        Me.btnCancelar.TabIndex = 6
        Me.btnCancelar.Text = "Cancelar"
        Me.btnCancelar.UseVisualStyleBackColor = False
        '
        'lblPreproduccion
        '
        Me.lblPreproduccion.AutoSize = True
        Me.lblPreproduccion.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPreproduccion.ForeColor = System.Drawing.Color.Red
        Me.lblPreproduccion.Location = New System.Drawing.Point(373, 173)
        Me.lblPreproduccion.Name = "lblPreproduccion"
        Me.lblPreproduccion.Size = New System.Drawing.Size(178, 22)
        Me.lblPreproduccion.TabIndex = 7
        Me.lblPreproduccion.Text = "PREPRODUCCIÓN"
        Me.lblPreproduccion.Visible = False
        '
        'AvisoRatDom
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.CancelButton = Me.btnCancelar
        Me.ClientSize = New System.Drawing.Size(802, 217)
        Me.Controls.Add(Me.lblPreproduccion)
        Me.Controls.Add(Me.btnCancelar)
        Me.Controls.Add(Me.btnIrSede)
        Me.Controls.Add(Me.rbReferencia)
        Me.Controls.Add(Me.rbCertificado)
        Me.Controls.Add(Me.lblContribuyente)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lblTitulo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AvisoRatDom"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Ratificación de Domicilio"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblTitulo As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblContribuyente As System.Windows.Forms.Label
    Friend WithEvents rbCertificado As System.Windows.Forms.RadioButton
    Friend WithEvents rbReferencia As System.Windows.Forms.RadioButton
    Friend WithEvents btnIrSede As System.Windows.Forms.Button
    Friend WithEvents btnCancelar As System.Windows.Forms.Button
    Friend WithEvents lblPreproduccion As System.Windows.Forms.Label
End Class
