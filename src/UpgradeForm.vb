''' <summary>
''' Keeps one lazily created shared instance of the form, reached through DefInstance. On load it
''' appends the executable's file version to the title, and when the program was started with the
''' argument U it moves the window down by its own height.
''' </summary>
Public Class UpgradeForm

  Private Shared m_vb6FormDefInstance As UpgradeForm
  Private Shared m_InitializingDefInstance As Boolean
  Private _disposed As Boolean = False

  Public Shared Property DefInstance() As UpgradeForm
    Get
      ' A disposed form cannot be shown again, so a closed instance is replaced with a new one
      ' instead of being returned.
      If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
        ' The flag is True only while the constructor runs inside this getter.
        m_InitializingDefInstance = True
        m_vb6FormDefInstance = New UpgradeForm()
        m_InitializingDefInstance = False
      End If
      DefInstance = m_vb6FormDefInstance
    End Get
    Set(ByVal Value As UpgradeForm)
      ' Setting Nothing makes the next Get build a fresh form.
      m_vb6FormDefInstance = Value
    End Set
  End Property

  '=========================================================
  'フォームロード
  '=========================================================
  Private Sub Form_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)

    'タイトルにバージョン表示
    Me.Text = Me.Text & " " & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileMajorPart & "." & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileMinorPart & "." & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileBuildPart

    '動作時画面位置の決定
    If Command() = "U" Then
      ' For example, Top 100 and Height 200 give a new Top of 333.
      Me.Top = Me.Top + Me.Height + 33
    End If

  End Sub

  '=========================================================
  'フォームクリア時の処理
  '=========================================================
  Private Sub Form_QueryUnload(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

  End Sub

End Class
