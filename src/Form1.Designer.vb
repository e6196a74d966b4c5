<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Me.picImagem = New System.Windows.Forms.PictureBox()
        Me.btnSalvarImagem = New System.Windows.Forms.Button()
        Me.btnObterImagem = New System.Windows.Forms.Button()
        Me.btnRecuperarImagem = New System.Windows.Forms.Button()
        CType(Me.picImagem, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'picImagem
        '
        Me.picImagem.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.picImagem.Location = New System.Drawing.Point(42, 34)
        Me.picImagem.Name = "picImagem"
        Me.picImagem.Size = New System.Drawing.Size(341, 285)
        Me.picImagem.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picImagem.TabIndex = 0
        Me.picImagem.TabStop = False
        '
        'btnSalvarImagem
        '
        Me.btnSalvarImagem.Location = New System.Drawing.Point(42, 325)
        Me.btnSalvarImagem.Name = "btnSalvarImagem"
        Me.btnSalvarImagem.Size = New System.Drawing.Size(109, 32)
        Me.btnSalvarImagem.TabIndex = 1
        Me.btnSalvarImagem.Text = "Salvar Imagem"
        Me.btnSalvarImagem.UseVisualStyleBackColor = True
        '
        'btnObterImagem
        '
        Me.btnObterImagem.Location = New System.Drawing.Point(157, 325)
        Me.btnObterImagem.Name = "btnObterImagem"
        Me.btnObterImagem.Size = New System.Drawing.Size(109, 32)
        Me.btnObterImagem.TabIndex = 2
        Me.btnObterImagem.Text = "Escolher Imagem"
        Me.btnObterImagem.UseVisualStyleBackColor = True
        '
        'btnRecuperarImagem
        '
        Me.btnRecuperarImagem.Location = New System.Drawing.Point(272, 325)
        Me.btnRecuperarImagem.Name = "btnRecuperarImagem"
        Me.btnRecuperarImagem.Size = New System.Drawing.Size(111, 32)
        Me.btnRecuperarImagem.TabIndex = 3
        Me.btnRecuperarImagem.Text = "Recuperar Imagem"
        Me.btnRecuperarImagem.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.ClientSize = New System.Drawing.Size(415, 378)
        Me.Controls.Add(Me.btnRecuperarImagem)
        Me.Controls.Add(Me.btnObterImagem)
        Me.Controls.Add(Me.btnSalvarImagem)
        Me.Controls.Add(Me.picImagem)
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Imagens"
        CType(Me.picImagem, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picImagem As System.Windows.Forms.PictureBox
    Friend WithEvents btnSalvarImagem As System.Windows.Forms.Button
    Friend WithEvents btnObterImagem As System.Windows.Forms.Button
    Friend WithEvents btnRecuperarImagem As System.Windows.Forms.Button

End Class
