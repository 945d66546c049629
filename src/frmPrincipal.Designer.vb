Namespace BELVIFEN
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPrincipal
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
            ' Without the window the turnstile connection is shut down: Receive returns 0 and
            ' EsperaDigital ends.
            Try
                If disposing AndAlso client IsNot Nothing Then client.Shutdown(System.Net.Sockets.SocketShutdown.Both)
            Catch ex As Exception
            End Try
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPrincipal))
        Me.lblMensagem = New System.Windows.Forms.Label()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ExecutarTarefaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ExcluirTarefaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.tmrRelogio = New System.Windows.Forms.Timer(Me.components)
        Me.lstTreinos = New System.Windows.Forms.ListBox()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.ToolStripButton2 = New System.Windows.Forms.ToolStripDropDownButton()
        Me.ToolStripMenuItem5 = New System.Windows.Forms.ToolStripMenuItem()
        Me.AcertarDataEHoraToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.LiberarParaADireitaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LiberarParaAEsquerdaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LiberarAmbosOsLadosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripSeparator()
        Me.BloquearAmbosOsLadosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem4 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuLogin = New System.Windows.Forms.ToolStripMenuItem()
        Me.AlterarRecadoFixoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ProgramadorToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ApagarDigitaisToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ApagarTodasAsFacesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Apagar500BiometriasMaisAntigasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExecutarComandosEspeciaisToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ApagarUmaBiometriaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem6 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuMostrarResultado = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripButton1 = New System.Windows.Forms.ToolStripSeparator()
        Me.tolLiberarCatraca = New System.Windows.Forms.ToolStripButton()
        Me.tolLiberarAluno = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripButton4 = New System.Windows.Forms.ToolStripSeparator()
        Me.tolConectarCatraca = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripButton3 = New System.Windows.Forms.ToolStripSeparator()
        Me.tolLocalCatraca = New System.Windows.Forms.ToolStripButton()
        Me.tolRelogio = New System.Windows.Forms.ToolStripButton()
        Me.tolVerificarTarefas = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripButton5 = New System.Windows.Forms.ToolStripButton()
        Me.tolTarefaAtual = New System.Windows.Forms.ToolStripButton()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Imagem = New System.Windows.Forms.PictureBox()
        Me.ContextMenuStrip1.SuspendLayout
        Me.ToolStrip1.SuspendLayout
        Me.SuspendLayout
        '
        'lblMensagem
        '
        Me.lblMensagem.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top  _
                    Or System.Windows.Forms.AnchorStyles.Bottom)  _
                    Or System.Windows.Forms.AnchorStyles.Left)  _
                    Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.lblMensagem.BackColor = System.Drawing.Color.Blue
        Me.lblMensagem.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblMensagem.Font = New System.Drawing.Font("Microsoft Sans Serif", 36!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lblMensagem.ForeColor = System.Drawing.Color.White
        Me.lblMensagem.Location = New System.Drawing.Point(0, 302)
        Me.lblMensagem.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblMensagem.Name = "lblMensagem"
        Me.lblMensagem.Size = New System.Drawing.Size(1029, 409)
        Me.lblMensagem.TabIndex = 1
        Me.lblMensagem.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExecutarTarefaToolStripMenuItem, Me.ToolStripMenuItem1, Me.ExcluirTarefaToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(153, 54)
        '
        'ExecutarTarefaToolStripMenuItem
        '
        Me.ExecutarTarefaToolStripMenuItem.Name = "ExecutarTarefaToolStripMenuItem"
        Me.ExecutarTarefaToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.ExecutarTarefaToolStripMenuItem.Text = "Executar tarefa"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(149, 6)
        '
        'ExcluirTarefaToolStripMenuItem
        '
        Me.ExcluirTarefaToolStripMenuItem.Name = "ExcluirTarefaToolStripMenuItem"
        Me.ExcluirTarefaToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.ExcluirTarefaToolStripMenuItem.Text = "Excluir tarefa"
        '
        'tmrRelogio
        '
        Me.tmrRelogio.Interval = 1000
        '
        'lstTreinos
        '
        Me.lstTreinos.BackColor = System.Drawing.Color.Red
        Me.lstTreinos.FormattingEnabled = true
        Me.lstTreinos.ItemHeight = 16
        Me.lstTreinos.Location = New System.Drawing.Point(842, 97)
        Me.lstTreinos.Name = "lstTreinos"
        Me.lstTreinos.Size = New System.Drawing.Size(72, 20)
        Me.lstTreinos.TabIndex = 254
        Me.lstTreinos.Visible = false
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripButton2, Me.ToolStripButton1, Me.tolLiberarCatraca, Me.tolLiberarAluno, Me.ToolStripButton4, Me.tolConectarCatraca, Me.ToolStripButton3, Me.tolLocalCatraca, Me.tolRelogio, Me.tolVerificarTarefas, Me.ToolStripButton5, Me.tolTarefaAtual})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(1029, 80)
        Me.ToolStrip1.TabIndex = 261
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'ToolStripButton2
        '
        Me.ToolStripButton2.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem5, Me.AcertarDataEHoraToolStripMenuItem, Me.ToolStripMenuItem2, Me.ToolStripMenuItem4, Me.mnuLogin, Me.AlterarRecadoFixoToolStripMenuItem, Me.ProgramadorToolStripMenuItem, Me.ExecutarComandosEspeciaisToolStripMenuItem, Me.ToolStripMenuItem6, Me.mnuMostrarResultado})
        Me.ToolStripButton2.Font = New System.Drawing.Font("Segoe UI", 9!, System.Drawing.FontStyle.Bold)
        Me.ToolStripButton2.Image = My.Resources.Resources.CONFIGURACAO
        Me.ToolStripButton2.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButton2.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton2.Name = "ToolStripButton2"
        Me.ToolStripButton2.Size = New System.Drawing.Size(99, 77)
        Me.ToolStripButton2.Text = "Configurações"
        Me.ToolStripButton2.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'ToolStripMenuItem5
        '
        Me.ToolStripMenuItem5.Name = "ToolStripMenuItem5"
        Me.ToolStripMenuItem5.Size = New System.Drawing.Size(351, 38)
        Me.ToolStripMenuItem5.Text = "Alterar nome da academia no display da catraca"
        '
        'AcertarDataEHoraToolStripMenuItem
        '
        Me.AcertarDataEHoraToolStripMenuItem.Image = My.Resources.Resources.relogio
        Me.AcertarDataEHoraToolStripMenuItem.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.AcertarDataEHoraToolStripMenuItem.Name = "AcertarDataEHoraToolStripMenuItem"
        Me.AcertarDataEHoraToolStripMenuItem.Size = New System.Drawing.Size(351, 38)
        Me.AcertarDataEHoraToolStripMenuItem.Text = "Sincronizar com a data e hora do computador"
        Me.AcertarDataEHoraToolStripMenuItem.ToolTipText = "Sincronizar data e hora da catraca com o computador"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LiberarParaADireitaToolStripMenuItem, Me.LiberarParaAEsquerdaToolStripMenuItem, Me.LiberarAmbosOsLadosToolStripMenuItem, Me.ToolStripMenuItem3, Me.BloquearAmbosOsLadosToolStripMenuItem})
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(351, 38)
        Me.ToolStripMenuItem2.Text = "Sentidos liberados da catraca"
        '
        'LiberarParaADireitaToolStripMenuItem
        '
        Me.LiberarParaADireitaToolStripMenuItem.Name = "LiberarParaADireitaToolStripMenuItem"
        Me.LiberarParaADireitaToolStripMenuItem.Size = New System.Drawing.Size(209, 22)
        Me.LiberarParaADireitaToolStripMenuItem.Text = "Liberar para entrar"
        '
        'LiberarParaAEsquerdaToolStripMenuItem
        '
        Me.LiberarParaAEsquerdaToolStripMenuItem.Name = "LiberarParaAEsquerdaToolStripMenuItem"
        Me.LiberarParaAEsquerdaToolStripMenuItem.Size = New System.Drawing.Size(209, 22)
        Me.LiberarParaAEsquerdaToolStripMenuItem.Text = "Liberar para sair"
        '
        'LiberarAmbosOsLadosToolStripMenuItem
        '
        Me.LiberarAmbosOsLadosToolStripMenuItem.Name = "LiberarAmbosOsLadosToolStripMenuItem"
        Me.LiberarAmbosOsLadosToolStripMenuItem.Size = New System.Drawing.Size(209, 22)
        Me.LiberarAmbosOsLadosToolStripMenuItem.Text = "Liberar ambos os lados"
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(206, 6)
        '
        'BloquearAmbosOsLadosToolStripMenuItem
        '
        Me.BloquearAmbosOsLadosToolStripMenuItem.Name = "BloquearAmbosOsLadosToolStripMenuItem"
        Me.BloquearAmbosOsLadosToolStripMenuItem.Size = New System.Drawing.Size(209, 22)
        Me.BloquearAmbosOsLadosToolStripMenuItem.Text = "Bloquear ambos os lados"
        '
        'ToolStripMenuItem4
        '
        Me.ToolStripMenuItem4.Name = "ToolStripMenuItem4"
        Me.ToolStripMenuItem4.Size = New System.Drawing.Size(348, 6)
        '
        'mnuLogin
        '
        Me.mnuLogin.Name = "mnuLogin"
        Me.mnuLogin.Size = New System.Drawing.Size(351, 38)
        Me.mnuLogin.Text = "Efetuar login para desbloquear acesso manual"
        '
        'AlterarRecadoFixoToolStripMenuItem
        '
        Me.AlterarRecadoFixoToolStripMenuItem.Name = "AlterarRecadoFixoToolStripMenuItem"
        Me.AlterarRecadoFixoToolStripMenuItem.Size = New System.Drawing.Size(351, 38)
        Me.AlterarRecadoFixoToolStripMenuItem.Text = "Alterar recado fixo"
        '
        'ProgramadorToolStripMenuItem
        '
        Me.ProgramadorToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ApagarDigitaisToolStripMenuItem, Me.ApagarTodasAsFacesToolStripMenuItem, Me.Apagar500BiometriasMaisAntigasToolStripMenuItem})
        Me.ProgramadorToolStripMenuItem.Name = "ProgramadorToolStripMenuItem"
        Me.ProgramadorToolStripMenuItem.Size = New System.Drawing.Size(351, 38)
        Me.ProgramadorToolStripMenuItem.Text = "Programador"
        '
        'ApagarDigitaisToolStripMenuItem
        '
        Me.ApagarDigitaisToolStripMenuItem.Name = "ApagarDigitaisToolStripMenuItem"
        Me.ApagarDigitaisToolStripMenuItem.Size = New System.Drawing.Size(269, 22)
        Me.ApagarDigitaisToolStripMenuItem.Text = "Apagar digitais"
        '
        'ApagarTodasAsFacesToolStripMenuItem
        '
        Me.ApagarTodasAsFacesToolStripMenuItem.Name = "ApagarTodasAsFacesToolStripMenuItem"
        Me.ApagarTodasAsFacesToolStripMenuItem.Size = New System.Drawing.Size(269, 22)
        Me.ApagarTodasAsFacesToolStripMenuItem.Text = "Apagar todas as faces"
        '
        'Apagar500BiometriasMaisAntigasToolStripMenuItem
        '
        Me.Apagar500BiometriasMaisAntigasToolStripMenuItem.Name = "Apagar500BiometriasMaisAntigasToolStripMenuItem"
        Me.Apagar500BiometriasMaisAntigasToolStripMenuItem.Size = New System.Drawing.Size(269, 22)
        Me.Apagar500BiometriasMaisAntigasToolStripMenuItem.Text = "Apagar 500 biometrias mais antigas"
        '
        'ExecutarComandosEspeciaisToolStripMenuItem
        '
        Me.ExecutarComandosEspeciaisToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ApagarUmaBiometriaToolStripMenuItem})
        Me.ExecutarComandosEspeciaisToolStripMenuItem.Name = "ExecutarComandosEspeciaisToolStripMenuItem"
        Me.ExecutarComandosEspeciaisToolStripMenuItem.Size = New System.Drawing.Size(351, 38)
        Me.ExecutarComandosEspeciaisToolStripMenuItem.Text = "Executar comandos especiais"
        '
        'ApagarUmaBiometriaToolStripMenuItem
        '
        Me.ApagarUmaBiometriaToolStripMenuItem.Name = "ApagarUmaBiometriaToolStripMenuItem"
        Me.ApagarUmaBiometriaToolStripMenuItem.Size = New System.Drawing.Size(197, 22)
        Me.ApagarUmaBiometriaToolStripMenuItem.Text = "Apagar uma biometria"
        '
        'ToolStripMenuItem6
        '
        Me.ToolStripMenuItem6.Name = "ToolStripMenuItem6"
        Me.ToolStripMenuItem6.Size = New System.Drawing.Size(348, 6)
        '
        'mnuMostrarResultado
        '
        Me.mnuMostrarResultado.CheckOnClick = true
        Me.mnuMostrarResultado.Name = "mnuMostrarResultado"
        Me.mnuMostrarResultado.Size = New System.Drawing.Size(351, 38)
        Me.mnuMostrarResultado.Text = "Mostrar resultado"
        '
        'ToolStripButton1
        '
        Me.ToolStripButton1.Name = "ToolStripButton1"
        Me.ToolStripButton1.Size = New System.Drawing.Size(6, 80)
        '
        'tolLiberarCatraca
        '
        Me.tolLiberarCatraca.Font = New System.Drawing.Font("Segoe UI", 9!, System.Drawing.FontStyle.Bold)
        Me.tolLiberarCatraca.Image = My.Resources.Resources.liberar_aluno
        Me.tolLiberarCatraca.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tolLiberarCatraca.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tolLiberarCatraca.Name = "tolLiberarCatraca"
        Me.tolLiberarCatraca.Size = New System.Drawing.Size(94, 77)
        Me.tolLiberarCatraca.Text = "Liberar Catraca"
        Me.tolLiberarCatraca.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'tolLiberarAluno
        '
        Me.tolLiberarAluno.Font = New System.Drawing.Font("Segoe UI", 9!, System.Drawing.FontStyle.Bold)
        Me.tolLiberarAluno.Image = My.Resources.Resources.liberar_aluno
        Me.tolLiberarAluno.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tolLiberarAluno.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tolLiberarAluno.Name = "tolLiberarAluno"
        Me.tolLiberarAluno.Size = New System.Drawing.Size(85, 77)
        Me.tolLiberarAluno.Text = "Liberar Aluno"
        Me.tolLiberarAluno.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.tolLiberarAluno.Visible = false
        '
        'ToolStripButton4
        '
        Me.ToolStripButton4.Name = "ToolStripButton4"
        Me.ToolStripButton4.Size = New System.Drawing.Size(6, 80)
        '
        'tolConectarCatraca
        '
        Me.tolConectarCatraca.BackColor = System.Drawing.Color.Red
        Me.tolConectarCatraca.Font = New System.Drawing.Font("Segoe UI", 9!, System.Drawing.FontStyle.Bold)
        Me.tolConectarCatraca.Image = My.Resources.Resources.conectar
        Me.tolConectarCatraca.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tolConectarCatraca.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tolConectarCatraca.Name = "tolConectarCatraca"
        Me.tolConectarCatraca.Size = New System.Drawing.Size(166, 77)
        Me.tolConectarCatraca.Text = "Tentar conectar novamente"
        Me.tolConectarCatraca.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.tolConectarCatraca.Visible = false
        '
        'ToolStripButton3
        '
        Me.ToolStripButton3.Name = "ToolStripButton3"
        Me.ToolStripButton3.Size = New System.Drawing.Size(6, 80)
        '
        'tolLocalCatraca
        '
        Me.tolLocalCatraca.BackColor = System.Drawing.Color.FromArgb(CType(CType(255,Byte),Integer), CType(CType(224,Byte),Integer), CType(CType(192,Byte),Integer))
        Me.tolLocalCatraca.Font = New System.Drawing.Font("Segoe UI", 9!, System.Drawing.FontStyle.Bold)
        Me.tolLocalCatraca.Image = My.Resources.Resources.departamento
        Me.tolLocalCatraca.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tolLocalCatraca.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tolLocalCatraca.Name = "tolLocalCatraca"
        Me.tolLocalCatraca.Size = New System.Drawing.Size(39, 77)
        Me.tolLocalCatraca.Text = "Local"
        Me.tolLocalCatraca.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tolLocalCatraca.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'tolRelogio
        '
        Me.tolRelogio.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.tolRelogio.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tolRelogio.Font = New System.Drawing.Font("Microsoft Sans Serif", 48!, System.Drawing.FontStyle.Bold)
        Me.tolRelogio.Image = CType(resources.GetObject("tolRelogio.Image"),System.Drawing.Image)
        Me.tolRelogio.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tolRelogio.Name = "tolRelogio"
        Me.tolRelogio.Size = New System.Drawing.Size(110, 77)
        Me.tolRelogio.Text = "30"
        '
        'tolVerificarTarefas
        '
        Me.tolVerificarTarefas.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.tolVerificarTarefas.Font = New System.Drawing.Font("Segoe UI", 9!, System.Drawing.FontStyle.Bold)
        Me.tolVerificarTarefas.Image = My.Resources.Resources.processos
        Me.tolVerificarTarefas.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tolVerificarTarefas.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tolVerificarTarefas.Name = "tolVerificarTarefas"
        Me.tolVerificarTarefas.Size = New System.Drawing.Size(100, 77)
        Me.tolVerificarTarefas.Text = "Verificar tarefas"
        Me.tolVerificarTarefas.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.tolVerificarTarefas.ToolTipText = "Click aqui para verificar se tem alguma função para a catraca executar"
        '
        'ToolStripButton5
        '
        Me.ToolStripButton5.Image = My.Resources.Resources.relogio
        Me.ToolStripButton5.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButton5.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton5.Name = "ToolStripButton5"
        Me.ToolStripButton5.Size = New System.Drawing.Size(70, 77)
        Me.ToolStripButton5.Text = "FACE"
        Me.ToolStripButton5.Visible = false
        '
        'tolTarefaAtual
        '
        Me.tolTarefaAtual.Font = New System.Drawing.Font("Segoe UI", 9!, System.Drawing.FontStyle.Bold)
        Me.tolTarefaAtual.Image = My.Resources.Resources.face_homem
        Me.tolTarefaAtual.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tolTarefaAtual.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tolTarefaAtual.Name = "tolTarefaAtual"
        Me.tolTarefaAtual.Size = New System.Drawing.Size(68, 77)
        Me.tolTarefaAtual.Visible = false
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(663, 158)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(186, 61)
        Me.Button1.TabIndex = 262
        Me.Button1.Text = "Button1"
        Me.Button1.UseVisualStyleBackColor = true
        Me.Button1.Visible = false
        '
        'Imagem
        '
        Me.Imagem.Location = New System.Drawing.Point(0, 83)
        Me.Imagem.Name = "Imagem"
        Me.Imagem.Size = New System.Drawing.Size(200, 216)
        Me.Imagem.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.Imagem.TabIndex = 263
        Me.Imagem.TabStop = false
        '
        'frmPrincipal
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8!, 16!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1029, 711)
        Me.Controls.Add(Me.Imagem)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.lstTreinos)
        Me.Controls.Add(Me.lblMensagem)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"),System.Drawing.Icon)
        Me.KeyPreview = true
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MinimumSize = New System.Drawing.Size(440, 619)
        Me.Name = "frmPrincipal"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Liberação catraca - Modelo Super Fácil e 8x"
        Me.ContextMenuStrip1.ResumeLayout(false)
        Me.ToolStrip1.ResumeLayout(false)
        Me.ToolStrip1.PerformLayout
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub
    Friend WithEvents lblMensagem As Label
    Friend WithEvents Imagem As PictureBox
    Friend WithEvents ContextMenuStrip1 As ContextMenuStrip
    Friend WithEvents ExecutarTarefaToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As ToolStripSeparator
    Friend WithEvents ExcluirTarefaToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents tmrRelogio As Timer
    Friend WithEvents lstTreinos As ListBox
    Friend WithEvents ToolStrip1 As ToolStrip
    Friend WithEvents ToolStripButton2 As ToolStripDropDownButton
    Friend WithEvents AcertarDataEHoraToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As ToolStripMenuItem
    Friend WithEvents LiberarParaADireitaToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents LiberarParaAEsquerdaToolStripMenuItem As ToolStripMenuItem
End Class
End Namespace
