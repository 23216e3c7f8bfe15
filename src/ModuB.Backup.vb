' Backup and startup helpers for a module shared by several callers. MainPro runs a protection
' file check under a named process lock. Backup reads the source path from CTV.DAT and copies it
' to a folder chosen by caller mode; it falls back to a save dialog that cannot be cancelled until
' a copy or LZH archive succeeds. Code_Key and Lenstr turn codes and lengths into names and
' truncated text. Data_Update_A walks table S000 through the shared connection and recordset slot
' 1.
Option Strict Off
Option Explicit On

Partial Module ModuB

	
	''' <summary>
	''' Tries up to five times to take the "Protectfile" lock, about a second apart, and runs
	''' Protect.File_Check while holding it. If every attempt fails, the user decides whether to
	''' quit the process or force the lock open and check anyway. Returns the check result or the
	''' forced-path result.
	''' </summary>
	Function MainPro(ByRef Protect As SkProtection.SkProtection_GI) As Integer
		
		Dim intAct As Integer
		Dim i As Integer
		Dim sngTim As Single
		Dim strVup As String
		
		
		' Starts as True (-1) so the prompt condition below depends only on whether all attempts
		' failed.
		intAct = True
		
		For i = 0 To 4
			
			' Once the lock is taken, the loop ends whether or not the unlock succeeds, so i stays
			' below 5.
			If Process_Lock("Protectfile") Then
				
				intAct = Protect.File_Check(strVup)
				If Process_UnLock("Protectfile", "") Then
					
					Exit For
					
				End If
				Exit For
				
			Else
				
				' Busy-waits until Timer has moved at least one second, sleeping a second per pass
				' between lock attempts.
				sngTim = Timer
				Do While Timer - sngTim < 1
					Call Sleep(1000)
				Loop 
				
			End If
			
		Next 
		
		' The loop leaves i at 5 only when none of the five lock attempts succeeded.
		If intAct And i = 5 Then
			Beep()
			' Yes ends the whole process at once. No releases the lock with the "Download"
			' argument and then runs the file check without holding it.
			intAct = MsgBox("「積算システム ダウンロード・メンテナンス」アプリケーションがタスクトレイに常駐している場合は、しばらく経ってから起動してください。" & vbCr & vbCr & "常駐していない場合は、いいえを選択して起動してください。", MsgBoxStyle.YesNo, "確認")
			Select Case intAct
				Case MsgBoxResult.Yes
					Call System.Environment.Exit(0)
				Case MsgBoxResult.No
					Call Process_UnLock("Protectfile", "Download")
					intAct = Protect.File_Check(strVup)
				Case Else
					Call Program_Check("予期しない select 文です。[ctvmodu.bas] 6 (mainpro) act = " & intAct)
			End Select
		End If
		
		MainPro = intAct
	End Function
	
	''' <summary>
	''' Returns True when Dir finds a match for FileName. A nonzero Err or a caught exception leaves
	''' the default False.
	''' </summary>
	Function FileExist(ByVal FileName As String) As Boolean
		
		Try
			
			FileExist = (Dir(FileName) <> "")
			If (Err.Number <> 0) Then
				FileExist = False
			End If
			
		Catch e As Exception
		End Try
		
	End Function
	
	
	''' <summary>
	''' Returns the value from SkProtection.DH for index 1 or 2. Any other index is reported through
	''' Program_Check and returns 0.
	''' </summary>
	Function GetProtectionConstant(ByVal Ind As Integer) As Integer
		
		Select Case Ind
			Case 1
				GetProtectionConstant = CLng(SkProtection.SkProtection.DH(9, &HFF, "C5  FF08BE  FF08BD  FF08C6  FF08C5  FF08"))
			Case 2
				GetProtectionConstant = CLng(SkProtection.SkProtection.DH(9, &HFF, "BD  FF08C3  FF08BE  FF08C0  FF08"))
			Case Else
				Call Program_Check("予期しない select 文です。[ctvmodu.bas] 8 (n100hpp) ind = " & Ind)
		End Select
	End Function
	
	
	''' <summary>
	''' Backs up strSor and may rewrite intMode. Mode 0 is the update path, -1 is the interactive
	''' maintenance path, and 1 is the main system. Modes 0 and 1 switch to -1 when the folder
	''' cannot be made or lacks space, so the dialog path then runs.
	''' </summary>
	Sub Backup(ByVal frm As Object, ByVal M000 As Integer, ByRef M001 As Integer, ByVal strSor As String, ByRef intMode As Integer, Optional ByVal strMode As String = Nothing)
		
		Dim strTxt As String
		Dim intFre As Integer
		Dim intAct As Integer
		Dim strFnm As String
		Dim strDir As String
		
		' When CTV.DAT exists, its first three values are read and discarded, and the fourth and
		' fifth replace strSor and strFnm.
		strTxt = App_Path & "CTV.DAT"
		
		
		If FileExist(strTxt) Then
			
			intFre = FreeFile
			FileOpen(intFre, strTxt, OpenMode.Input)
			
			Input(intFre, intAct)
			Input(intFre, intAct)
			Input(intFre, intAct)
			Input(intFre, strSor)
			Input(intFre, strFnm)
			
			FileClose(intFre)
			
		End If
		
		
		
		' The file name is taken again from the actual source path, so a name read from CTV.DAT is
		' kept only when the source is missing.
		strTxt = strSor
		
		
		If FileExist(strTxt) Then
			
			strFnm = Dir(strTxt)
			
		End If
		
		
		
		' Each mode reads its default folder from the registry. Mode 1 also makes a new subfolder
		' per run, named with a 14-digit timestamp.
		Select Case intMode
			Case 0
				'アップデートから呼ばれた場合
				
				strDir = GetSetting("CT" & SystemId, "Mainte.Shosai", "SysUpd.BackDir", String.Empty)
				
			Case -1
				'通常のメンテナンスから呼ばれた場合
				
				strDir = GetSetting("CT" & SystemId, "Mainte", "Data.BackDir", String.Empty)
				
			Case 1
				'メインシステムから呼ばれた場合
				
				strDir = GetSetting("CT" & SystemId, "Mainte", "Data.BackDir", String.Empty)
				If Len(strDir) = 0 Then
					
					strDir = Left(Act_Path, Len(Act_Path) - 4) & "backup"
					
				End If
				
				
				If strDir.EndsWith("\") Then
					strDir = Left(strDir, Len(strDir) - 1)
				End If
				
				strDir = strDir & "\" & Now.ToString("yyyyMMddHHmmss")
			Case Else
				Call Program_Check("予期しない select 文です。[ctvmodu.bas] 13 (backup) intmode  = " & intMode)
		End Select
		
		
		' Fallback example: an Act_Path of "C:\App\bin\" loses its last four characters and
		' becomes "C:\App\backup".
		If Len(strDir) = 0 Then
			
			strDir = Left(Act_Path, Len(Act_Path) - 4) & "backup"
			
		End If
		
		
		' When the folder is missing, a True result from Make_Directory is treated as failure and
		' switches to the dialog path.
		If Dir(strDir, FileAttribute.Directory) = "" Then
			
			If Make_Directory(strDir) Then
				
				Beep()
				MessageBox.Show("ﾊﾞｯｸｱｯﾌﾟ先が不正です、ﾊﾞｯｸｱｯﾌﾟ先を指定してください。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
				intMode = True
				
			End If
			
		End If
		
		
		
		' Modes 0 and 1 copy with overwrite allowed, but only when the free space exceeds the
		' source size. Otherwise they fall into the dialog path below.
		Select Case intMode
			Case -1
				'通常のメンテナンスから呼ばれた場合
				
				
			Case 0, 1
				'アップデートから呼ばれた場合
				'メインシステムから呼ばれた場合
				
				If DiskFreeSpace(strDir) > FileLen(strSor) Then
					
					' Only a copy that was made is logged; CopyFile reports a failure itself.
					If CopyFile(strSor, strDir & "\" & strFnm, True) Then
						Call AddLog(0, M000, M001, strSor, strDir & "\" & strFnm, "", 0, "バージョンアップのためファイルをバックアップしました。", "")
					End If
				Else
					
					Beep()
					MessageBox.Show("ﾊﾞｯｸｱｯﾌﾟ先のﾃﾞｨｽｸの空き容量が足りません、ﾊﾞｯｸｱｯﾌﾟ先を指定してください。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Information)
					intMode = True
					
				End If
				
			Case Else
				Call Program_Check("予期しない select 文です。[ctvmodu.bas] 14 (backup) intmode = " & intMode)
		End Select
		
		
		Select Case intMode
			Case -1 '通常のメンテナンスから呼ばれた場合
				
				intAct = False
				
				' Repeats until a backup succeeds or the user declines to overwrite. A dialog
				' cancel only shows a warning and reopens the dialog.
				Do While intAct = False
					
					
					With UpgradeForm.DefInstance._SaveFileDialog_0
						
						.Title = "ﾌｧｲﾙのﾊﾞｯｸｱｯﾌﾟ"
						.DefaultExt = "MDB"
						.FileName = strFnm
						
						.Filter = "データ ファイル (*.mdb)|*.mdb|テキスト ファイル (*.txt)|*.txt|圧縮 ファイル (*.lzh)|*.lzh"
						
						' The .mdc filter is offered only when strMode is "data", but the
						' extension check below accepts .mdc in every mode.
						Select Case strMode
							Case "data"
								.Filter = .Filter & "|データ ファイル (*.mdc)|*.mdc"
						End Select
						
						
						.InitialDirectory = strDir
						
						If .ShowDialog() = DialogResult.OK Then
							
							strFnm = .FileName
							
							If Len(strFnm) Then
								
								Dim strExt As String
								
								strExt = LCase(Right(strFnm, 4))
								
								Select Case strExt
									Case ".mdb", ".txt", ".lzh", ".mdc"
										
										' A chosen extension equal to the source's is accepted. A
										' different .mdb, .txt or .mdc is rejected, and a
										' different .lzh means the source will be archived.
										Select Case LCase(Right(strSor, 4))
											Case LCase(Right(strFnm, 4))
												intAct = True
												
											Case Else
												
												Select Case LCase(Right(strFnm, 4))
													Case ".mdb", ".txt", ".mdc"
														
														Beep()
														MessageBox.Show("違う型のﾌｧｲﾙでﾊﾞｯｸｱｯﾌﾟできません。" & vbCr & vbCr & "指定できるﾌｧｲﾙの種類はAccess(MDB) Text(TXT) 圧縮(LZH) ﾌｧｲﾙです。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
														intAct = False
													Case ".lzh"
														
														Beep()
														MessageBox.Show("ﾌｧｲﾙを圧縮してﾊﾞｯｸｱｯﾌﾟします。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Information)
														intAct = True
													Case Else
														Call Program_Check("予期しない select 文です。[ctvmodu.bas] 15 (backup) lcase$(right$(strtxt, 4)) = " & LCase(Right(strFnm, 4)))
												End Select
										End Select
										
										If intAct Then
											
											intAct = False
											
											' The chosen file's folder, as the dialog gives it, is
											' remembered as the next default.
											strDir = System.IO.Path.GetDirectoryName(.FileName)
											' GetDirectoryName keeps the backslash for a drive
											' root, so "C:\x.mdb" gives "C:\", which is trimmed to
											' "C:".
											If Mid(strDir, Len(strDir), 1) = "\" Then
												strDir = Left(strDir, Len(strDir) - 1)
											End If
											
											
											If DiskFreeSpace(strDir) > FileLen(strSor) Then
												
												' The overwrite prompt defaults to No. Yes deletes
												' the old file before copying, and No leaves the
												' loop with no backup made.
												If FileExist(strFnm) Then
													
													Beep()
													intAct = MsgBox("既にﾌｧｲﾙが存在します。上書きしますか。" & vbCr & vbCr & "注意 上書きする場合前回のﾊﾞｯｸｱｯﾌﾟより復旧できなくなります。よろしいですか。", MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, "確認")
													If intAct = MsgBoxResult.Yes Then
														Call DeleteFile(strFnm)
													End If
													
												Else
													
													intAct = MsgBoxResult.Yes
													
												End If
												
												
												' intAct now holds a MsgBoxResult value; after the
												' copy or archive below it holds True or False
												' again.
												Select Case intAct
													Case MsgBoxResult.No 'キャンセル
														Exit Do
														
													Case MsgBoxResult.Yes 'はい
														
														Select Case LCase(Right(strSor, 4))
															Case LCase(Right(strFnm, 4))
																If CopyFile(strSor, strFnm, False) Then
																	intAct = True
																Else
																	
																	Beep()
																	MessageBox.Show("ﾊﾞｯｸｱｯﾌﾟできませんでした。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Information)
																	intAct = False
																	
																End If
																
															Case Else
																
																Select Case LCase(Right(strFnm, 4))
																	Case ".mdb", ".txt", ".mdc"
																		
																		If CopyFile(strSor, strFnm, False) Then
																			
																			intAct = True
																			Exit Select
																			
																		Else
																			
																			Beep()
																			MessageBox.Show("ﾊﾞｯｸｱｯﾌﾟできませんでした。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Information)
																			intAct = False
																			
																		End If
																		
																	Case ".lzh"
																		
																		Dim intRes As Integer
																		Dim strOut As String
																		
																		
																		' The form's window handle is passed to Unlha, with
																		' an "A" command line that names the archive first
																		' and then the source.
																		intRes = frm.Handle
																		
																		'圧縮
																		
																		strTxt = "A " & """" & strFnm & """" & " " & """" & strSor & """"
																		
																		strOut = ""
																		' Unlha returning 0 is treated as success; any other
																		' value shows a failure message and the dialog
																		' reopens.
																		If Unlha(intRes, strTxt, strOut, 0) = 0 Then
																			intAct = True
																			Exit Select
																		Else
																			
																			Beep()
																			MessageBox.Show("ﾊﾞｯｸｱｯﾌﾟできませんでした。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Information)
																			intAct = False
																			
																		End If
																		
																	Case Else
																		Call Program_Check("予期しない select 文です。[ctvmodu.bas] 16 (backup) lcase$(right$(strtxt, 4)) = " & LCase(Right(strFnm, 4)))
																End Select
														End Select
														
														' Only a successful backup is logged. Its folder is
														' then saved as the maintenance default Data.BackDir
														' for the next run.
														If intAct = True Then
															
															Call AddLog(0, M000, M001, strSor, strFnm, "", 0, "バージョンアップのためファイルをバックアップしました。", "")
															
															Call SaveSetting("CT" & SystemId, "Mainte", "Data.BackDir", strDir)
															Exit Do
															
														End If
														
													Case Else
														Call Program_Check("予期しない select 文です。[ctvmodu.bas] 17 (backup) act = " & intAct)
														
												End Select
											Else
												Beep()
												MessageBox.Show("ﾊﾞｯｸｱｯﾌﾟ先のﾃﾞｨｽｸの空き容量が足りません、ﾊﾞｯｸｱｯﾌﾟ先を指定してください。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Information)
											End If
										End If
										
									Case Else
										
										Select Case strMode
											Case "data"
												Beep()
												MessageBox.Show("このﾌｧｲﾙは指定できません。" & vbCr & vbCr & "指定できるﾌｧｲﾙの種類はAccess(MDB) Text(TXT)  圧縮(LZH) Access(MDC) ﾌｧｲﾙです。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
											Case Else
												Beep()
												MessageBox.Show("このﾌｧｲﾙは指定できません。" & vbCr & vbCr & "指定できるﾌｧｲﾙの種類はAccess(MDB) Text(TXT)  圧縮(LZH) ﾌｧｲﾙです。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
										End Select
								End Select
								
							Else
								
								Select Case strMode
									Case "data"
										Beep()
										MessageBox.Show("ﾌｧｲﾙが指定されていません。" & vbCr & vbCr & "指定できるﾌｧｲﾙの種類はAccess(MDB) Text(TXT) 圧縮(LZH) Access(MDC) ﾌｧｲﾙです。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
									Case Else
										Beep()
										MessageBox.Show("ﾌｧｲﾙが指定されていません。" & vbCr & vbCr & "指定できるﾌｧｲﾙの種類はAccess(MDB) Text(TXT) 圧縮(LZH) ﾌｧｲﾙです。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
								End Select
							End If
							
						Else
							
							Beep()
							MessageBox.Show("中止できません。必ずﾊﾞｯｸｱｯﾌﾟをしてください。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
							
						End If
						
					End With
					
				Loop 
				
			Case 0, 1 'アップデートから呼ばれた場合 'メインシステムから呼ばれた場合
				
				
			Case Else
				Call Program_Check("予期しない select 文です。[ctvmodu.bas] 18 (backup) intmode = " & intMode)
				
		End Select
	End Sub
	
	
	''' <summary>
	''' Maps a code string to a name. The first two characters give the data kind, and code 30 is a
	''' fixed name. For other kinds, the rest of the string must be 1 or 2, which wraps the kind as
	''' "書出_kind_標準" or "書出_kind_ﾕｰｻﾞｰ". Example: "0102" gives kind 1 with the ﾕｰｻﾞｰ suffix. A
	''' non-numeric part makes CInt throw.
	''' </summary>
	Function Code_Key(ByVal strTxt As String) As String
		
		If CInt(Left(strTxt, 2)) = 30 Then
			
			Code_Key = "設計書"
			
		Else
			
			Select Case CInt(Left(strTxt, 2))
				Case 1
					Code_Key = "基礎単価"
				Case 2
					Code_Key = "損料単価"
				Case 3
					Code_Key = "機械運転単価表"
				Case 4
					Code_Key = "機械運転ﾊﾟﾀｰﾝ"
				Case 5
				' Codes 5 and 13, and any code not listed, assign no name, so the middle part of
				' the result is empty.
				Case 6
					Code_Key = "単価表"
				Case 7
					Code_Key = "経費区分"
				Case 8
					Code_Key = "階層条件"
				Case 9
					Code_Key = "ﾌﾛｰ図"
				Case 10
					Code_Key = "出力帳票"
				Case 11
					Code_Key = "出力帳票ﾊﾟﾀｰﾝ"
				Case 12
					Code_Key = "内訳表"
				Case 13
				Case 14
					Code_Key = "単価ﾊﾟﾀｰﾝ"
				Case 33
					Code_Key = "学習情報"
				Case 40
					Code_Key = "名称情報"
			End Select
			
			Select Case CInt(Mid(strTxt, 3))
				Case 1
					Code_Key = "書出_" & Code_Key & "_標準"
				Case 2
					Code_Key = "書出_" & Code_Key & "_ﾕｰｻﾞｰ"
				Case Else
					Call Program_Check("予期しない select 文です。[ctvmodu.bas] 19 (code_key) cint(mid$(strtxt, 3)) = " & CInt(Mid(strTxt, 3)))
			End Select
			
		End If
		
	End Function
	
	
	''' <summary>
	''' Truncates strTxt to at most intLen characters. lngErc is set to True when anything is cut
	''' and is never reset, so a value passed in as True stays True. Example: "ABCDE" with intLen 3
	''' gives "ABC".
	''' </summary>
	Function Lenstr(ByVal strTxt As String, ByVal intLen As Integer, ByRef lngErc As Integer, ByVal intDsp As Integer, ByRef strMsg As String) As String
		
		Dim strRet As String
		
		strRet = strTxt
		
		Do While Len(strRet) > intLen
			
			strRet = Left(strRet, Len(strRet) - 1)
			
			lngErc = True
		Loop 
		
		Lenstr = strRet
		
		' The bitwise And shows the message only when both lngErc and intDsp are nonzero. strMsg
		' is passed by reference and keeps the appended text.
		If (lngErc And intDsp) Then
			
			strMsg = strMsg & "は " & intLen & "桁を超えています。"
			
			Beep()
			MsgBox(strMsg, MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxHelp, "確認")
			
		End If
	End Function
	
	
	
	''' <summary>
	''' Opens CTsys.mdb in connection slot 1 and reads S000 in Key00 order. Each row whose A000 is
	''' "T000" is passed to Data_Update_A_Sub with a path, name and kind. Slot 1 is closed and
	''' cleared afterwards, so callers must not expect it to stay open.
	''' </summary>
	Sub Data_Update_A(ByVal frm As Object, ByRef M000 As Integer, ByRef M001 As Integer)
		
		Dim strBdr As String
		Dim strPth As String
		Dim strA000 As String
		
		Dim strBsh As String
		Dim strNam As String
		
		
		
		strBdr = ""
		strPth = ""
		strA000 = ""
		
		strBsh = ""
		strNam = ""
		
		
		Try
			
			strPth = Act_Path & "CTsys.mdb"
			
			OleDbConnections(1) = OpenDatabase(1, 0, strPth, False, False, ";PWD=" & "YOUR_DB_PASSWORD" & ";")
			
			Recordsets(1) = OpenRecordset(1, 1, "S000")
			
			
			Recordset_Index(1, 0) = "Key00"
			
			MoveFirst_Recordset(1)
			Do While Recordset_EOF(1) = False
				
				strA000 = Recordset_Field_Value(1, "A000", False)
				
				
				If strA000 = "T000" Then
					
					' In "data" mode the path and key come from module fields, and an empty strKey
					' falls back to "設計書". Otherwise the path and name come from the row's A011
					' and A012 fields.
					If strKub = "data" Then
						
						'バックアップ先のデータベース
						
						strPth = strDat
						
						If Len(strKey) Then
							
							strBsh = strKey
							
						Else
							
							strBsh = "設計書"
							
						End If
						
						strNam = strA000
						
					Else
						
						'初期設定読み込み元データベース
						
						strPth = SNull(1, "A011")
						
						strBsh = "設計書"
						
						strNam = SNull(1, "A012")
						
					End If
					
					
					Call Data_Update_A_Sub(frm, strPth, strNam, strBsh, strBdr, M000, M001)
					
				End If
				
				
				MoveNext_Recordset(1)
			Loop 
			
			
			Call Close_Recordset(1)
			Recordsets(1) = Nothing
			
			Call Close_Database(1)
			OleDbConnections(1) = Nothing
			
		Catch ex As Exception
			' On any failure, slot 1 is closed and the error is logged with flag 1. M000 is set to
			' -1 so the caller can detect the failure.
			Call Close_Recordset(1) : Call Close_Database(1)
			
			Call AddLog(0, M000, M001, strPth, strNam, "", 1, "", ex.Message)
			
			M000 = -1
			
		End Try
		
	End Sub
End Module
