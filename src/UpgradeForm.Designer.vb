<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UpgradeForm
  Inherits System.Windows.Forms.Form
#Region "Windows フォーム デザイナによって生成されたコード "
  <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
    MyBase.New()
    'この呼び出しは Windows フォーム デザイナで必要です。
    InitializeComponent()
    If m_vb6FormDefInstance Is Nothing Then
      If m_InitializingDefInstance Then
        m_vb6FormDefInstance = Me
      Else
        Try
          If System.Reflection.Assembly.GetExecutingAssembly.EntryPoint.DeclaringType Is Me.GetType Then
            m_vb6FormDefInstance = Me
          End If

        Catch
        End Try
      End If
    End If
    If Not Me.DesignMode Then
      Form_Load(Nothing, Nothing)
    End If
  End Sub

  'フォームは独自の後処理をオーバーライドします。
  <System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
    If Not _disposed Then
      If Disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
      _disposed = True
      MyBase.Dispose(Disposing)
    End If
  End Sub
  'Windows フォーム デザイナで必要です。
  Private components As System.ComponentModel.IContainer
  Public WithEvents ProgressBar As System.Windows.Forms.ProgressBar
  Public WithEvents _Label_1 As System.Windows.Forms.Label
  Public WithEvents _Label_0 As System.Windows.Forms.Label
	'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
	'Windows フォーム デザイナを使用して変更できます。  コード エディタを使って変更しないでください。
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ProgressBar = New System.Windows.Forms.ProgressBar()
        Me._Label_1 = New System.Windows.Forms.Label()
        Me._Label_0 = New System.Windows.Forms.Label()
        Me._SaveFileDialog_0 = New System.Windows.Forms.SaveFileDialog()
        Me.SuspendLayout()
        '
        'ProgressBar
        '
        Me.ProgressBar.Location = New System.Drawing.Point(0, 88)
        Me.ProgressBar.Name = "ProgressBar"
        Me.ProgressBar.Size = New System.Drawing.Size(369, 25)
        Me.ProgressBar.TabIndex = 0
        '
        '_Label_1
        '
        Me._Label_1.BackColor = System.Drawing.SystemColors.Control
        Me._Label_1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me._Label_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._Label_1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me._Label_1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._Label_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._Label_1.Location = New System.Drawing.Point(0, 28)
        Me._Label_1.Name = "_Label_1"
        Me._Label_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._Label_1.Size = New System.Drawing.Size(369, 57)
        Me._Label_1.TabIndex = 2
        '
        '_Label_0
        '
        Me._Label_0.BackColor = System.Drawing.SystemColors.Control
        Me._Label_0.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me._Label_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._Label_0.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me._Label_0.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._Label_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me._Label_0.Location = New System.Drawing.Point(0, -5)
        Me._Label_0.Name = "_Label_0"
        Me._Label_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._Label_0.Size = New System.Drawing.Size(369, 33)
        Me._Label_0.TabIndex = 1
        Me._Label_0.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'UpgradeForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(366, 114)
        Me.ControlBox = False
        Me.Controls.Add(Me.ProgressBar)
        Me.Controls.Add(Me._Label_1)
        Me.Controls.Add(Me._Label_0)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "UpgradeForm"
        Me.Text = "データベースのバージョンアップ"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents _SaveFileDialog_0 As System.Windows.Forms.SaveFileDialog
#End Region
End Class
