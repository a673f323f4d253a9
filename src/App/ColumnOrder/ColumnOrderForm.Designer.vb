Imports System.Windows.Forms

Namespace App.ColumnOrder
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ColumnOrderForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents LstColumns As System.Windows.Forms.ListBox
    Friend WithEvents TimerMouse As System.Windows.Forms.Timer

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
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.LstColumns = New System.Windows.Forms.ListBox
        Me.TimerMouse = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'LstColumns
        '
        Me.LstColumns.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LstColumns.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LstColumns.FormattingEnabled = True
        Me.LstColumns.Location = New System.Drawing.Point(0, 0)
        Me.LstColumns.Name = ""
        Me.LstColumns.Size = New System.Drawing.Size(154, 145)
        Me.LstColumns.TabIndex = 0
        '
        'ColumnOrderForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(154, 146)
        Me.ControlBox = False
        Me.Controls.Add(Me.LstColumns)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = StringDecoder.Decode("ZgByAG0AUwB3AGEAcABDAG8AbAB1AG0AbgBzAA==")
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
