<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EmfBox
Inherits System.Windows.Forms.UserControl

    'UserControlはコンポーネント クラスをオーバーライドして
    'コンポーネントの一覧をクリーンアップします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
        If pFSBitmap IsNot Nothing Then pFSBitmap.Dispose()
    End Sub

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    '注意: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.picPath = New System.Windows.Forms.PictureBox
        CType(Me.picPath, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'picPath
        '
        Me.picPath.Location = New System.Drawing.Point(19, 19)
        Me.picPath.Name = "picPath"
        Me.picPath.Size = New System.Drawing.Size(65, 66)
        Me.picPath.TabIndex = 0
        Me.picPath.TabStop = False
        Me.picPath.Visible = False
        '
        'EmfBox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Controls.Add(Me.picPath)
        Me.Name = "EmfBox"
        Me.Size = New System.Drawing.Size(146, 146)
        Me.ResizeRedraw = True
        CType(Me.picPath, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picPath As System.Windows.Forms.PictureBox

End Class
