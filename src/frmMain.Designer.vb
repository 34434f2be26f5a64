<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.btnGameStart = New System.Windows.Forms.Button()
        Me.tmDropTimer = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'btnGameStart
        '
        Me.btnGameStart.Location = New System.Drawing.Point(12, 12)
        Me.btnGameStart.Name = "btnGameStart"
        Me.btnGameStart.Size = New System.Drawing.Size(92, 23)
        Me.btnGameStart.TabIndex = 3
        Me.btnGameStart.Text = "ゲームスタート"
        Me.btnGameStart.UseVisualStyleBackColor = True
        '
        'tmDropTimer
        '
        Me.tmDropTimer.Interval = 1000
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(265, 534)
        Me.Controls.Add(Me.btnGameStart)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.Text = "Tetris"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnGameStart As System.Windows.Forms.Button
    Friend WithEvents tmDropTimer As System.Windows.Forms.Timer

End Class
