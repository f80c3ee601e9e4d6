<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
	Protected Sub InitializeComponent()
      Me.components = New System.ComponentModel.Container
      Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
      Me.UiPivot = New System.Windows.Forms.TabControl
      Me.UiLogPage = New System.Windows.Forms.TabPage
      Me.UiLog = New System.Windows.Forms.TextBox
      Me.UiPendingPage = New System.Windows.Forms.TabPage
      Me.UiOutstanding = New System.Windows.Forms.ListView
      Me.ColumnHeader6 = New System.Windows.Forms.ColumnHeader
      Me.ColumnHeader7 = New System.Windows.Forms.ColumnHeader
      Me.ColumnHeader8 = New System.Windows.Forms.ColumnHeader
      Me.ColumnHeader9 = New System.Windows.Forms.ColumnHeader
      Me.ColumnHeader10 = New System.Windows.Forms.ColumnHeader
      Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
      Me.UiProcessingPage = New System.Windows.Forms.TabPage
      Me.UiInProcess = New System.Windows.Forms.ListView
      Me.ColumnHeader11 = New System.Windows.Forms.ColumnHeader
      Me.ColumnHeader12 = New System.Windows.Forms.ColumnHeader
      Me.ColumnHeader13 = New System.Windows.Forms.ColumnHeader
      Me.ColumnHeader14 = New System.Windows.Forms.ColumnHeader
      Me.ColumnHeader15 = New System.Windows.Forms.ColumnHeader
      Me.UiErrorPage = New System.Windows.Forms.TabPage
      Me.UiErrors = New System.Windows.Forms.ListView
      Me.ColumnHeader16 = New System.Windows.Forms.ColumnHeader
      Me.ColumnHeader17 = New System.Windows.Forms.ColumnHeader
      Me.ColumnHeader18 = New System.Windows.Forms.ColumnHeader
      Me.ColumnHeader19 = New System.Windows.Forms.ColumnHeader
      Me.ColumnHeader20 = New System.Windows.Forms.ColumnHeader
      Me.UiInformationPage = New System.Windows.Forms.TabPage
      Me.UiInformation = New System.Windows.Forms.TextBox
      Me.ToolStrip1 = New System.Windows.Forms.ToolStrip
      Me.UiStart = New System.Windows.Forms.ToolStripButton
      Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
      Me.UiStop = New System.Windows.Forms.ToolStripButton
      Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
      Me.UiResend = New System.Windows.Forms.ToolStripButton
      Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator
      Me.UiRecovery = New System.Windows.Forms.ToolStripButton
      Me.UiPendingFileSystemWatcher = New System.IO.FileSystemWatcher
      Me.UiProcessingFileSystemWatcher = New System.IO.FileSystemWatcher
      Me.UiErrorFileSystemWatcher = New System.IO.FileSystemWatcher
      Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
      Me.UIPendingBKZWatcher = New System.IO.FileSystemWatcher
      Me.UiPivot.SuspendLayout()
      Me.UiLogPage.SuspendLayout()
      Me.UiPendingPage.SuspendLayout()
      Me.UiProcessingPage.SuspendLayout()
      Me.UiErrorPage.SuspendLayout()
      Me.UiInformationPage.SuspendLayout()
      Me.ToolStrip1.SuspendLayout()
      CType(Me.UiPendingFileSystemWatcher, System.ComponentModel.ISupportInitialize).BeginInit()
      CType(Me.UiProcessingFileSystemWatcher, System.ComponentModel.ISupportInitialize).BeginInit()
      CType(Me.UiErrorFileSystemWatcher, System.ComponentModel.ISupportInitialize).BeginInit()
      CType(Me.UIPendingBKZWatcher, System.ComponentModel.ISupportInitialize).BeginInit()
      Me.SuspendLayout()
      '
      'UiPivot
      '
      Me.UiPivot.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                  Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.UiPivot.Controls.Add(Me.UiLogPage)
      Me.UiPivot.Controls.Add(Me.UiPendingPage)
      Me.UiPivot.Controls.Add(Me.UiProcessingPage)
      Me.UiPivot.Controls.Add(Me.UiErrorPage)
      Me.UiPivot.Controls.Add(Me.UiInformationPage)
      Me.UiPivot.Location = New System.Drawing.Point(0, 25)
      Me.UiPivot.Margin = New System.Windows.Forms.Padding(48, 22, 48, 22)
      Me.UiPivot.Name = "UiPivot"
      Me.UiPivot.SelectedIndex = 0
      Me.UiPivot.Size = New System.Drawing.Size(609, 429)
      Me.UiPivot.TabIndex = 0
      '
      'UiLogPage
      '
      Me.UiLogPage.Controls.Add(Me.UiLog)
      Me.UiLogPage.Location = New System.Drawing.Point(4, 22)
      Me.UiLogPage.Margin = New System.Windows.Forms.Padding(48, 22, 48, 22)
      Me.UiLogPage.Name = "UiLogPage"
      Me.UiLogPage.Padding = New System.Windows.Forms.Padding(48, 22, 48, 22)
      Me.UiLogPage.Size = New System.Drawing.Size(601, 403)
      Me.UiLogPage.TabIndex = 0
      Me.UiLogPage.Text = "Log"
      Me.UiLogPage.UseVisualStyleBackColor = True
      '
      'UiLog
      '
      Me.UiLog.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                  Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.UiLog.BackColor = System.Drawing.SystemColors.Control
      Me.UiLog.Location = New System.Drawing.Point(0, 0)
      Me.UiLog.Margin = New System.Windows.Forms.Padding(48, 22, 48, 22)
      Me.UiLog.Multiline = True
      Me.UiLog.Name = "UiLog"
      Me.UiLog.Size = New System.Drawing.Size(601, 359)
      Me.UiLog.TabIndex = 0
      '
      'UiPendingPage
      '
      Me.UiPendingPage.Controls.Add(Me.UiOutstanding)
      Me.UiPendingPage.Location = New System.Drawing.Point(4, 22)
      Me.UiPendingPage.Margin = New System.Windows.Forms.Padding(48, 22, 48, 22)
      Me.UiPendingPage.Name = "UiPendingPage"
      Me.UiPendingPage.Padding = New System.Windows.Forms.Padding(48, 22, 48, 22)
      Me.UiPendingPage.Size = New System.Drawing.Size(601, 403)
      Me.UiPendingPage.TabIndex = 1
      Me.UiPendingPage.Text = "Pendientes"
      Me.UiPendingPage.UseVisualStyleBackColor = True
      '
      'UiOutstanding
      '
      Me.UiOutstanding.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                  Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.UiOutstanding.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader6, Me.ColumnHeader7, Me.ColumnHeader8, Me.ColumnHeader9, Me.ColumnHeader10})
      Me.UiOutstanding.LargeImageList = Me.ImageList1
      Me.UiOutstanding.Location = New System.Drawing.Point(0, 0)
      Me.UiOutstanding.Margin = New System.Windows.Forms.Padding(48, 22, 48, 22)
      Me.UiOutstanding.Name = "UiOutstanding"
      Me.UiOutstanding.Size = New System.Drawing.Size(601, 410)
      Me.UiOutstanding.SmallImageList = Me.ImageList1
      Me.UiOutstanding.TabIndex = 1
      Me.UiOutstanding.UseCompatibleStateImageBehavior = False
      Me.UiOutstanding.View = System.Windows.Forms.View.Details
      '
      'ColumnHeader6
      '
      Me.ColumnHeader6.Text = "Nombre"
      Me.ColumnHeader6.Width = 160
      '
      'ColumnHeader7
      '
      Me.ColumnHeader7.Text = "Tamaño"
      Me.ColumnHeader7.Width = 100
      '
      'ColumnHeader8
      '
      Me.ColumnHeader8.Text = "Fecha de Creación"
      Me.ColumnHeader8.Width = 150
      '
      'ColumnHeader9
      '
      Me.ColumnHeader9.Text = "Fecha Modificación"
      Me.ColumnHeader9.Width = 150
      '
      'ColumnHeader10
      '
      Me.ColumnHeader10.Text = "Ultimo Acceso"
      Me.ColumnHeader10.Width = 150
      '
      'ImageList1
      '
      Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
      Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
      Me.ImageList1.Images.SetKeyName(0, "Doc-Add.ico")
      Me.ImageList1.Images.SetKeyName(1, "Doc-Error.ico")
      Me.ImageList1.Images.SetKeyName(2, "Doc-Next.ico")
      '
      'UiProcessingPage
      '
      Me.UiProcessingPage.Controls.Add(Me.UiInProcess)
      Me.UiProcessingPage.Location = New System.Drawing.Point(4, 22)
      Me.UiProcessingPage.Margin = New System.Windows.Forms.Padding(48, 22, 48, 22)
      Me.UiProcessingPage.Name = "UiProcessingPage"
      Me.UiProcessingPage.Padding = New System.Windows.Forms.Padding(48, 22, 48, 22)
      Me.UiProcessingPage.Size = New System.Drawing.Size(601, 403)
      Me.UiProcessingPage.TabIndex = 2
      Me.UiProcessingPage.Text = "Procesando"
      Me.UiProcessingPage.UseVisualStyleBackColor = True
      '
      'UiInProcess
      '
      Me.UiInProcess.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                  Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.UiInProcess.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader11, Me.ColumnHeader12, Me.ColumnHeader13, Me.ColumnHeader14, Me.ColumnHeader15})
      Me.UiInProcess.Location = New System.Drawing.Point(0, 0)
      Me.UiInProcess.Margin = New System.Windows.Forms.Padding(48, 22, 48, 22)
      Me.UiInProcess.Name = "UiInProcess"
      Me.UiInProcess.Size = New System.Drawing.Size(605, 410)
      Me.UiInProcess.SmallImageList = Me.ImageList1
      Me.UiInProcess.TabIndex = 1
      Me.UiInProcess.UseCompatibleStateImageBehavior = False
      Me.UiInProcess.View = System.Windows.Forms.View.Details
      '
      'ColumnHeader11
      '
      Me.ColumnHeader11.Text = "Nombre"
      Me.ColumnHeader11.Width = 160
      '
      'ColumnHeader12
      '
      Me.ColumnHeader12.Text = "Tamaño"
      Me.ColumnHeader12.Width = 100
      '
      'ColumnHeader13
      '
      Me.ColumnHeader13.Text = "Fecha de Creación"
      Me.ColumnHeader13.Width = 150
      '
      'ColumnHeader14
      '
      Me.ColumnHeader14.Text = "Fecha Modificación"
      Me.ColumnHeader14.Width = 150
      '
      'ColumnHeader15
      '
      Me.ColumnHeader15.Text = "Ultimo Acceso"
      Me.ColumnHeader15.Width = 150
      '
      'UiErrorPage
      '
      Me.UiErrorPage.Controls.Add(Me.UiErrors)
      Me.UiErrorPage.Location = New System.Drawing.Point(4, 22)
      Me.UiErrorPage.Margin = New System.Windows.Forms.Padding(48, 22, 48, 22)
      Me.UiErrorPage.Name = "UiErrorPage"
      Me.UiErrorPage.Padding = New System.Windows.Forms.Padding(48, 22, 48, 22)
      Me.UiErrorPage.Size = New System.Drawing.Size(601, 403)
      Me.UiErrorPage.TabIndex = 3
      Me.UiErrorPage.Text = "Errados"
      Me.UiErrorPage.UseVisualStyleBackColor = True
      '
      'UiErrors
      '
      Me.UiErrors.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                  Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.UiErrors.CheckBoxes = True
      Me.UiErrors.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader16, Me.ColumnHeader17, Me.ColumnHeader18, Me.ColumnHeader19, Me.ColumnHeader20})
      Me.UiErrors.Location = New System.Drawing.Point(0, 0)
      Me.UiErrors.Margin = New System.Windows.Forms.Padding(48, 22, 48, 22)
      Me.UiErrors.Name = "UiErrors"
      Me.UiErrors.Size = New System.Drawing.Size(605, 410)
      Me.UiErrors.SmallImageList = Me.ImageList1
      Me.UiErrors.TabIndex = 1
      Me.UiErrors.UseCompatibleStateImageBehavior = False
      Me.UiErrors.View = System.Windows.Forms.View.Details
      '
      'ColumnHeader16
      '
      Me.ColumnHeader16.Text = "Nombre"
      Me.ColumnHeader16.Width = 160
      '
      'ColumnHeader17
      '
      Me.ColumnHeader17.Text = "Tamaño"
      Me.ColumnHeader17.Width = 100
      '
      'ColumnHeader18
      '
      Me.ColumnHeader18.Text = "Fecha de Creación"
      Me.ColumnHeader18.Width = 150
      '
      'ColumnHeader19
      '
      Me.ColumnHeader19.Text = "Fecha Modificación"
      Me.ColumnHeader19.Width = 150
      '
      'ColumnHeader20
      '
      Me.ColumnHeader20.Text = "Ultimo Acceso"
      Me.ColumnHeader20.Width = 150
      '
      'UiInformationPage
      '
      Me.UiInformationPage.Controls.Add(Me.UiInformation)
      Me.UiInformationPage.Location = New System.Drawing.Point(4, 22)
      Me.UiInformationPage.Margin = New System.Windows.Forms.Padding(48, 22, 48, 22)
      Me.UiInformationPage.Name = "UiInformationPage"
      Me.UiInformationPage.Padding = New System.Windows.Forms.Padding(48, 22, 48, 22)
      Me.UiInformationPage.Size = New System.Drawing.Size(601, 403)
      Me.UiInformationPage.TabIndex = 4
      Me.UiInformationPage.Text = "Informacion"
      Me.UiInformationPage.UseVisualStyleBackColor = True
      '
      'UiInformation
      '
      Me.UiInformation.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                  Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.UiInformation.Location = New System.Drawing.Point(0, 0)
      Me.UiInformation.Margin = New System.Windows.Forms.Padding(48, 22, 48, 22)
      Me.UiInformation.Multiline = True
      Me.UiInformation.Name = "UiInformation"
      Me.UiInformation.ReadOnly = True
      Me.UiInformation.Size = New System.Drawing.Size(605, 410)
      Me.UiInformation.TabIndex = 0
      '
      'ToolStrip1
      '
      Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.UiStart, Me.ToolStripSeparator1, Me.UiStop, Me.ToolStripSeparator2, Me.UiResend, Me.ToolStripSeparator3, Me.UiRecovery})
      Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
      Me.ToolStrip1.Name = "ToolStrip1"
      Me.ToolStrip1.Padding = New System.Windows.Forms.Padding(0, 0, 16, 0)
      Me.ToolStrip1.Size = New System.Drawing.Size(609, 25)
      Me.ToolStrip1.TabIndex = 1
      Me.ToolStrip1.Text = "Iniciar"
      '
      'UiStart
      '
      Me.UiStart.Image = Global.wa_bo_sender.My.Resources.Resources.Play
      Me.UiStart.ImageTransparentColor = System.Drawing.Color.Magenta
      Me.UiStart.Name = "UiStart"
      Me.UiStart.Size = New System.Drawing.Size(59, 22)
      Me.UiStart.Text = "Iniciar"
      '
      'ToolStripSeparator1
      '
      Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
      Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
      '
      'UiStop
      '
      Me.UiStop.Image = Global.wa_bo_sender.My.Resources.Resources._Stop
      Me.UiStop.ImageTransparentColor = System.Drawing.Color.Magenta
      Me.UiStop.Name = "UiStop"
      Me.UiStop.Size = New System.Drawing.Size(68, 22)
      Me.UiStop.Text = "Detener"
      '
      'ToolStripSeparator2
      '
      Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
      Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 25)
      '
      'UiResend
      '
      Me.UiResend.Image = Global.wa_bo_sender.My.Resources.Resources.Add
      Me.UiResend.ImageTransparentColor = System.Drawing.Color.Magenta
      Me.UiResend.Name = "UiResend"
      Me.UiResend.Size = New System.Drawing.Size(72, 22)
      Me.UiResend.Text = "Reenviar"
      '
      'ToolStripSeparator3
      '
      Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
      Me.ToolStripSeparator3.Size = New System.Drawing.Size(6, 25)
      '
      'UiRecovery
      '
      Me.UiRecovery.Enabled = False
      Me.UiRecovery.Image = Global.wa_bo_sender.My.Resources.Resources.Backup_Green_Button
      Me.UiRecovery.ImageTransparentColor = System.Drawing.Color.Magenta
      Me.UiRecovery.Name = "UiRecovery"
      Me.UiRecovery.Size = New System.Drawing.Size(80, 22)
      Me.UiRecovery.Text = "Recuperar"
      '
      'UiPendingFileSystemWatcher
      '
      Me.UiPendingFileSystemWatcher.EnableRaisingEvents = True
      Me.UiPendingFileSystemWatcher.Filter = "*.zip"
      Me.UiPendingFileSystemWatcher.SynchronizingObject = Me
      '
      'UiProcessingFileSystemWatcher
      '
      Me.UiProcessingFileSystemWatcher.EnableRaisingEvents = True
      Me.UiProcessingFileSystemWatcher.Filter = "*.zip"
      Me.UiProcessingFileSystemWatcher.SynchronizingObject = Me
      '
      'UiErrorFileSystemWatcher
      '
      Me.UiErrorFileSystemWatcher.EnableRaisingEvents = True
      Me.UiErrorFileSystemWatcher.Filter = "*.zip"
      Me.UiErrorFileSystemWatcher.SynchronizingObject = Me
      '
      'Timer1
      '
      Me.Timer1.Enabled = True
      Me.Timer1.Interval = 1000
      '
      'UIPendingBKZWatcher
      '
      Me.UIPendingBKZWatcher.EnableRaisingEvents = True
      Me.UIPendingBKZWatcher.Filter = "*.bkz"
      Me.UIPendingBKZWatcher.SynchronizingObject = Me
      '
      'Form1
      '
      Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
      Me.ClientSize = New System.Drawing.Size(609, 453)
      Me.Controls.Add(Me.ToolStrip1)
      Me.Controls.Add(Me.UiPivot)
      Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
      Me.Margin = New System.Windows.Forms.Padding(48, 22, 48, 22)
      Me.Name = "Form1"
      Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
      Me.Text = "Cytenor Data Sender 2.0.2.7"
      Me.UiPivot.ResumeLayout(False)
      Me.UiLogPage.ResumeLayout(False)
      Me.UiLogPage.PerformLayout()
      Me.UiPendingPage.ResumeLayout(False)
      Me.UiProcessingPage.ResumeLayout(False)
      Me.UiErrorPage.ResumeLayout(False)
      Me.UiInformationPage.ResumeLayout(False)
      Me.UiInformationPage.PerformLayout()
      Me.ToolStrip1.ResumeLayout(False)
      Me.ToolStrip1.PerformLayout()
      CType(Me.UiPendingFileSystemWatcher, System.ComponentModel.ISupportInitialize).EndInit()
      CType(Me.UiProcessingFileSystemWatcher, System.ComponentModel.ISupportInitialize).EndInit()
      CType(Me.UiErrorFileSystemWatcher, System.ComponentModel.ISupportInitialize).EndInit()
      CType(Me.UIPendingBKZWatcher, System.ComponentModel.ISupportInitialize).EndInit()
      Me.ResumeLayout(False)
      Me.PerformLayout()

   End Sub
	Protected WithEvents ColumnHeader10 As System.Windows.Forms.ColumnHeader
	Protected WithEvents ColumnHeader11 As System.Windows.Forms.ColumnHeader
	Protected WithEvents ColumnHeader12 As System.Windows.Forms.ColumnHeader
	Protected WithEvents ColumnHeader13 As System.Windows.Forms.ColumnHeader
	Protected WithEvents ColumnHeader14 As System.Windows.Forms.ColumnHeader
	Protected WithEvents ColumnHeader15 As System.Windows.Forms.ColumnHeader
	Protected WithEvents ColumnHeader16 As System.Windows.Forms.ColumnHeader
	Protected WithEvents ColumnHeader17 As System.Windows.Forms.ColumnHeader
	Protected WithEvents ColumnHeader18 As System.Windows.Forms.ColumnHeader
	Protected WithEvents ColumnHeader19 As System.Windows.Forms.ColumnHeader
	Protected WithEvents ColumnHeader20 As System.Windows.Forms.ColumnHeader
	Protected WithEvents ColumnHeader6 As System.Windows.Forms.ColumnHeader
	Protected WithEvents ColumnHeader7 As System.Windows.Forms.ColumnHeader
	Protected WithEvents ColumnHeader8 As System.Windows.Forms.ColumnHeader
	Protected WithEvents ColumnHeader9 As System.Windows.Forms.ColumnHeader
   Protected WithEvents UiErrorFileSystemWatcher As System.IO.FileSystemWatcher
   Protected WithEvents UiPendingFileSystemWatcher As System.IO.FileSystemWatcher
   Protected WithEvents UiProcessingFileSystemWatcher As System.IO.FileSystemWatcher
   Protected WithEvents ImageList1 As System.Windows.Forms.ImageList
   Protected WithEvents UiErrors As System.Windows.Forms.ListView
   Protected WithEvents UiOutstanding As System.Windows.Forms.ListView
   Protected WithEvents UiInProcess As System.Windows.Forms.ListView
   Protected WithEvents UiPivot As System.Windows.Forms.TabControl
   Protected WithEvents Timer1 As System.Windows.Forms.Timer
   Protected WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
   Protected WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
   Protected WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
   Protected WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
   Protected WithEvents UiErrorPage As System.Windows.Forms.TabPage
   Protected WithEvents UiInformationPage As System.Windows.Forms.TabPage
   Protected WithEvents UiLogPage As System.Windows.Forms.TabPage
   Protected WithEvents UiPendingPage As System.Windows.Forms.TabPage
   Protected WithEvents UiProcessingPage As System.Windows.Forms.TabPage
   Protected WithEvents UiRecovery As System.Windows.Forms.ToolStripButton
   Protected WithEvents UiResend As System.Windows.Forms.ToolStripButton
   Protected WithEvents UiStart As System.Windows.Forms.ToolStripButton
   Protected WithEvents UiStop As System.Windows.Forms.ToolStripButton
   Protected WithEvents UiInformation As System.Windows.Forms.TextBox
   Protected WithEvents UiLog As System.Windows.Forms.TextBox
   Protected WithEvents UIPendingBKZWatcher As System.IO.FileSystemWatcher
End Class
