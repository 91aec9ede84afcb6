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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.SondaChanges = New System.IO.FileSystemWatcher()
        Me.Kill = New System.Windows.Forms.Timer(Me.components)
        Me.KeepAlive = New System.Windows.Forms.Timer(Me.components)
        Me.RebootMe = New System.Windows.Forms.Timer(Me.components)
        Me.LogMeInRestart = New System.Windows.Forms.Timer(Me.components)
        Me.SendBytesRecived = New System.Windows.Forms.Timer(Me.components)
        Me.Button2 = New System.Windows.Forms.Button()
        Me.OnlySondaChange = New System.IO.FileSystemWatcher()
        Me.KillSonda = New System.Windows.Forms.Timer(Me.components)
        Me.ProbeDownloadChange = New System.IO.FileSystemWatcher()
        CType(Me.SondaChanges, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.OnlySondaChange, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ProbeDownloadChange, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "bMonitor Qos: KillALot"
        Me.NotifyIcon1.Visible = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(177, 0)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(180, 53)
        Me.Button1.TabIndex = 0
        Me.Button1.Text = "Close"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 60000
        '
        'Timer2
        '
        Me.Timer2.Enabled = True
        Me.Timer2.Interval = 3000
        '
        'SondaChanges
        '
        Me.SondaChanges.EnableRaisingEvents = True
        Me.SondaChanges.IncludeSubdirectories = True
        Me.SondaChanges.NotifyFilter = System.IO.NotifyFilters.LastWrite
        Me.SondaChanges.Path = "C:\sonda"
        Me.SondaChanges.SynchronizingObject = Me
        '
        'Kill
        '
        Me.Kill.Interval = 300000
        '
        'KeepAlive
        '
        Me.KeepAlive.Interval = 300000
        '
        'RebootMe
        '
        Me.RebootMe.Interval = 1000
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(-2, 0)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(180, 53)
        Me.Button2.TabIndex = 1
        Me.Button2.Text = "Start KillALot Service"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'OnlySondaChange
        '
        Me.OnlySondaChange.EnableRaisingEvents = True
        Me.OnlySondaChange.Filter = "*.log"
        Me.OnlySondaChange.IncludeSubdirectories = True
        Me.OnlySondaChange.NotifyFilter = System.IO.NotifyFilters.LastWrite
        Me.OnlySondaChange.Path = "C:\sonda\LogSonda"
        Me.OnlySondaChange.SynchronizingObject = Me
        '
        'KillSonda
        '
        Me.KillSonda.Interval = 300000
        '
        'ProbeDownloadChange
        '
        Me.ProbeDownloadChange.EnableRaisingEvents = True
        Me.ProbeDownloadChange.Filter = "*.log"
        Me.ProbeDownloadChange.IncludeSubdirectories = True
        Me.ProbeDownloadChange.NotifyFilter = System.IO.NotifyFilters.LastWrite
        Me.ProbeDownloadChange.Path = "C:\sonda\wg"
        Me.ProbeDownloadChange.SynchronizingObject = Me
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(357, 53)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Kill A Lot"
        CType(Me.SondaChanges, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.OnlySondaChange, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ProbeDownloadChange, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents SondaChanges As System.IO.FileSystemWatcher
    Friend WithEvents Kill As System.Windows.Forms.Timer
    Friend WithEvents KeepAlive As System.Windows.Forms.Timer
    Friend WithEvents RebootMe As System.Windows.Forms.Timer
    Friend WithEvents LogMeInRestart As System.Windows.Forms.Timer
    Friend WithEvents SendBytesRecived As System.Windows.Forms.Timer
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents OnlySondaChange As System.IO.FileSystemWatcher
    Friend WithEvents KillSonda As System.Windows.Forms.Timer
    Friend WithEvents ProbeDownloadChange As System.IO.FileSystemWatcher

End Class
