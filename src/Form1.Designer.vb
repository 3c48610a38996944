<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Me.Quelle = New System.Windows.Forms.Label()
        Me.Ziel = New System.Windows.Forms.Label()
        Me.Datentyp = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'Quelle
        '
        Me.Quelle.AutoSize = True
        Me.Quelle.Location = New System.Drawing.Point(12, 9)
        Me.Quelle.Name = "Quelle"
        Me.Quelle.Size = New System.Drawing.Size(39, 13)
        Me.Quelle.TabIndex = 0
        Me.Quelle.Text = "Quelle"
        '
        'Ziel
        '
        Me.Ziel.AutoSize = True
        Me.Ziel.Location = New System.Drawing.Point(12, 31)
        Me.Ziel.Name = "Ziel"
        Me.Ziel.Size = New System.Drawing.Size(24, 13)
        Me.Ziel.TabIndex = 1
        Me.Ziel.Text = "Ziel"
        '
        'Datentyp
        '
        Me.Datentyp.AutoSize = True
        Me.Datentyp.Location = New System.Drawing.Point(12, 53)
        Me.Datentyp.Name = "Datentyp"
        Me.Datentyp.Size = New System.Drawing.Size(50, 13)
        Me.Datentyp.TabIndex = 2
        Me.Datentyp.Text = "Datentyp"
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(12, 78)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(440, 23)
        Me.ProgressBar1.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 108)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(64, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Fortschritt"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(464, 131)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.Datentyp)
        Me.Controls.Add(Me.Ziel)
        Me.Controls.Add(Me.Quelle)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "Form1"
        Me.Text = "Migration"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Quelle As System.Windows.Forms.Label
    Friend WithEvents Ziel As System.Windows.Forms.Label
    Friend WithEvents Datentyp As System.Windows.Forms.Label
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents Label1 As System.Windows.Forms.Label
End Class
