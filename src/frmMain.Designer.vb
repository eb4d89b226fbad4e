<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.cmdStart = New System.Windows.Forms.Button
        Me.lstEvents = New System.Windows.Forms.ListView
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader, System.Windows.Forms.ColumnHeader)
        Me.ilt_Icons = New System.Windows.Forms.ImageList(Me.components)
        Me.SuspendLayout()
        '
        'cmdStart
        '
        Me.cmdStart.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdStart.Location = New System.Drawing.Point(12, 476)
        Me.cmdStart.Name = "cmdStart"
        Me.cmdStart.Size = New System.Drawing.Size(560, 25)
        Me.cmdStart.TabIndex = 0
        Me.cmdStart.Text = "Aktion starten"
        Me.cmdStart.UseVisualStyleBackColor = True
        '
        'lstEvents
        '
        Me.lstEvents.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstEvents.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1})
        Me.lstEvents.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lstEvents.Location = New System.Drawing.Point(12, 12)
        Me.lstEvents.MultiSelect = False
        Me.lstEvents.Name = "lstEvents"
        Me.lstEvents.ShowGroups = False
        Me.lstEvents.Size = New System.Drawing.Size(560, 458)
        Me.lstEvents.SmallImageList = Me.ilt_Icons
        Me.lstEvents.TabIndex = 2
        Me.lstEvents.UseCompatibleStateImageBehavior = False
        Me.lstEvents.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Width = 385
        '
        'ilt_Icons
        '
        Me.ilt_Icons.ImageStream = CType(resources.GetObject("ilt_Icons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ilt_Icons.TransparentColor = System.Drawing.Color.Transparent
        Me.ilt_Icons.Images.SetKeyName(0, "error.png")
        Me.ilt_Icons.Images.SetKeyName(1, "ok.png")
        Me.ilt_Icons.Images.SetKeyName(2, "info.png")
        Me.ilt_Icons.Images.SetKeyName(3, "warning.png")
        Me.ilt_Icons.Images.SetKeyName(4, "gear.png")
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(584, 511)
        Me.Controls.Add(Me.lstEvents)
        Me.Controls.Add(Me.cmdStart)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "MultiBaseCS Datenbank-Setup"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmdStart As System.Windows.Forms.Button
    Friend WithEvents lstEvents As System.Windows.Forms.ListView
    Friend WithEvents ilt_Icons As System.Windows.Forms.ImageList
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader

End Class
